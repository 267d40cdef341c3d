' Lets the user cut a rectangle out of one monitor. Snip captures that monitor at physical
' resolution, using GetMonitorScale for the scale and GetScreenOffsetX for the position, and shows
' the capture stretched over a borderless maximized form. Dragging with the left button builds the
' selection and OnPaint shades everything outside it. Releasing the button crops the matching
' physical region into Image and closes the dialog with OK; Escape closes it with Cancel. The
' shared xscale1 and yscale1 carry the scale from Snip to OnMouseUp, so Snip must set them before
' the form is shown.
Imports System.Runtime.InteropServices, System.ComponentModel, System.IO, System.Text
Imports BELREDOR.Common
Public Class ScreenClipper : Inherits Form
    ''' <summary>
    ''' Physical-resolution capture that OnMouseUp crops from; Snip disposes it once ShowDialog
    ''' returns, so every crop happens while the dialog is open.
    ''' </summary>
    Dim _bmpp As Bitmap
    Private _parentScreen As Screen
    ''' <summary>
    ''' GetDeviceCaps indices for the desktop's resolution in physical pixels.
    ''' </summary>
    Private Const DESKTOPVERTRES As Integer = 117
    Private Const DESKTOPHORZRES As Integer = 118
    Public Structure MonitorScale
        Public ScaleX As Double
        Public ScaleY As Double
    End Structure
    ''' <summary>
    ''' Shared, so the values from the latest Snip apply to every instance; they map logical
    ''' selection coordinates onto the capture.
    ''' </summary>
    Private Shared xscale1 As Double
    Private Shared yscale1 As Double
    <DllImport("gdi32.dll")>
    Private Shared Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' Stretch layout fits the physical-size capture to the logical-size form, so mouse coordinates
    ''' on the form are logical.
    ''' </summary>
    Public Sub New(ByVal screenShot As Image, ByVal parentScreen As Screen)
        InitializeComponent()
        _parentScreen = parentScreen
        _bmpp = screenShot
        Me.BackgroundImage = screenShot
        Me.ShowInTaskbar = False
        Me.BackgroundImageLayout = ImageLayout.Stretch
        Me.FormBorderStyle = FormBorderStyle.None
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

    Private m_Image As Image

    Public Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As Image)
            m_Image = value
        End Set
    End Property

    ''' <summary>
    ''' Selection in form coordinates, kept with non-negative width and height by OnMouseMove.
    ''' </summary>
    Private rcSelect As New Rectangle
    Private pntStart As Point
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Try
            If e.Button <> Windows.Forms.MouseButtons.Left Then
                Return
            End If
            pntStart = e.Location
            rcSelect = New Rectangle(e.Location, New Size(0, 0))
            Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        Try
            If e.Button <> Windows.Forms.MouseButtons.Left Then
                Return
            End If
            ' Normalizes a drag in any direction, e.g. start (100,50) and cursor (40,80) give x1
            ' 40, y1 50, x2 100, y2 80, so the rectangle is (40,50,60,30).
            Dim x1 As Integer = Math.Min(e.X, pntStart.X)
            Dim y1 As Integer = Math.Min(e.Y, pntStart.Y)
            Dim x2 As Integer = Math.Max(e.X, pntStart.X)
            Dim y2 As Integer = Math.Max(e.Y, pntStart.Y)
            rcSelect = New Rectangle(x1, y1, x2 - x1, y2 - y1)
            Invalidate()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Try
            ' A click without a drag leaves a zero size, so nothing is cropped and the dialog
            ' stays open.
            If rcSelect.Width <= 0 OrElse rcSelect.Height <= 0 Then
                Return
            End If

            Dim newRect As New Rectangle
            ' With scale 1.5 the selection (40,50,60,30) becomes (60,75,90,45) in capture pixels;
            ' each Double product is rounded to Integer.
            newRect.X = rcSelect.X * xscale1
            newRect.Y = rcSelect.Y * yscale1
            newRect.Width = rcSelect.Width * xscale1
            newRect.Height = rcSelect.Height * yscale1
            ' Sized by the logical selection, so DrawImage scales the physical region down, e.g.
            ' 90x45 into 60x30.
            Me.Image = New Bitmap(rcSelect.Width, rcSelect.Height)

            Using g As Graphics = Graphics.FromImage(Me.Image)
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.CompositingQuality = Drawing2D.CompositingQuality.Default
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
                g.DrawImage(_bmpp, New Rectangle(0, 0, Image.Width, Image.Height), newRect, GraphicsUnit.Pixel)

            End Using
            ' Closes the modal form, which lets Snip return Image.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Try
            ' The left and right bands span the full height and the top and bottom bands only span
            ' x1 to x2, so no area is shaded twice and the selection stays clear. Before the first
            ' press the selection is (0,0,0,0), so the right band covers the whole form.
            Using br As Brush = New SolidBrush(Color.FromArgb(120, Color.White))
                Dim x1 As Integer = rcSelect.X
                Dim x2 As Integer = rcSelect.X + rcSelect.Width
                Dim y1 As Integer = rcSelect.Y
                Dim y2 As Integer = rcSelect.Y + rcSelect.Height
                e.Graphics.FillRectangle(br, New Rectangle(0, 0, x1, Me.Height))
                e.Graphics.FillRectangle(br, New Rectangle(x2, 0, Me.Width - x2, Me.Height))
                e.Graphics.FillRectangle(br, New Rectangle(x1, 0, x2 - x1, y1))
                e.Graphics.FillRectangle(br, New Rectangle(x1, y2, x2 - x1, Me.Height - y2))
            End Using
            Using pen As Pen = New Pen(Color.Red, 3)
                e.Graphics.DrawRectangle(pen, rcSelect)
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Try
            ' Escape only sets the result; the key still goes to the base handling.
            If keyData = Keys.Escape Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' Physical desktop resolution over the primary screen's bounds, e.g. 3840 / 2560 gives 1.5; the
    ''' device context is the whole screen's, whose resolution is the primary screen's, so each screen
    ''' is given the primary's scale.
    ''' </summary>
    Public Shared Function GetMonitorScale(ByVal screen As Screen) As MonitorScale
        Try
            Dim scale As New MonitorScale
            Using d As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Dim desktop As IntPtr = d.GetHdc()
                Try
                    scale.ScaleX = GetDeviceCaps(desktop, DESKTOPHORZRES) / Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                    scale.ScaleY = GetDeviceCaps(desktop, DESKTOPVERTRES) / Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                Finally
                    ' The handle must be released before the Graphics is disposed, also when gdi32 fails.
                    d.ReleaseHdc(desktop)
                End Try
            End Using
            Return scale
        Catch ex As Exception
            Func.LogData(ex)
            ' gdi32 is Windows-only: without it the screen is taken at its logical size.
            Return New MonitorScale With {.ScaleX = 1, .ScaleY = 1}
        End Try
    End Function
    ''' <summary>
    ''' Sums the physical widths of all screens whose left edge lies left of the given screen, e.g.
    ''' two 2560-wide screens at scale 1.5 give 7680. The Double is rounded to Integer on return.
    ''' </summary>
    Private Shared Function GetScreenOffsetX(ByVal currScreen As Screen) As Integer
        Try
            Dim pos As Double = 0
            Dim leftX As Integer = currScreen.Bounds.Left
            For Each scrn In Screen.AllScreens
                If scrn.Bounds.Left < leftX Then
                    Dim scale As ScreenClipper.MonitorScale = ScreenClipper.GetMonitorScale(scrn)
                    pos += scrn.Bounds.Width * scale.ScaleX
                End If
            Next
            Return pos
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Shared Function Snip(ByVal parentScreen As Screen) As Image
        Try
            Dim rect As Rectangle = Screen.PrimaryScreen.Bounds
            rect = parentScreen.Bounds
            Dim xScale As Double = 1
            Dim yScale As Double = 1

            ' x is read before rect is scaled, so it stays logical unless the offset replaces it.
            Dim x As Integer = rect.X
            ' The primary screen's left edge is 0, so the screens left of it are not counted.
            Dim offset = ScreenClipper.GetScreenOffsetX(parentScreen) - ScreenClipper.GetScreenOffsetX(Screen.PrimaryScreen)
            ' Right of the primary the physical distance from it is used, e.g. a 2560-wide primary
            ' at 1.5 gives 3840. For a screen left of the primary the offset is negative and the
            ' logical X is kept.
            If offset > 0 Then
                x = offset
            End If
            Dim scale As MonitorScale = ScreenClipper.GetMonitorScale(parentScreen)
            xScale = scale.ScaleX
            yScale = scale.ScaleY
            ' A 2560x1440 screen at 1.5 becomes 3840x2160; the scaled Y is the source row for
            ' CopyFromScreen.
            rect.X *= xScale
            rect.Y *= yScale
            rect.Width *= xScale
            rect.Height *= yScale
            ' Must precede ShowDialog, because OnMouseUp reads these values.
            xscale1 = xScale
            yscale1 = yScale
            Using bmp As New Bitmap(rect.Width, rect.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CopyFromScreen(x, rect.Location.Y, 0, 0, bmp.Size)
                End Using
                ' Only OK returns the bitmap built in OnMouseUp; Cancel returns Nothing.
                Using clip As New ScreenClipper(bmp, parentScreen)
                    If clip.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        Return clip.Image
                    End If
                End Using
            End Using
            Return Nothing
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    Private Sub ScreenClipper_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Location picks the monitor before the form is maximized, and maximizing fills that
        ' monitor.
        Me.Location = _parentScreen.Bounds.Location
        Me.Width = _parentScreen.Bounds.Width
        Me.Height = _parentScreen.Bounds.Height
        Me.WindowState = FormWindowState.Maximized
    End Sub
End Class
