' Freezes the screen under the cursor into a full-screen picture and lets the user drag out a
' region on it. It then saves that region as a PNG and hands the file to an image editor. Load
' captures the screen into _img2 and shows it as the background. MouseDown records the drag start,
' and each MouseMove draws a dashed rectangle on a fresh copy of _img2 and stores the region in
' boundsRect. MouseUp or a double click saves the region and opens the editor. The constructor
' writes its styling values into shared MiscGraphics settings before any of this runs.
Imports System.Drawing.Drawing2D
Public Class GrabScreen
    Private _startPos As Point
    Private _img2 As Bitmap
    Private _sc As New ScreenCapture
    ''' <summary>
    ''' Set once a drag has drawn at least one rectangle; MouseDown only pumps pending messages when
    ''' it is True.
    ''' </summary>
    Private _regionDrawn As Boolean = False
    Property regionDrawn As Boolean
        Get
            Return _regionDrawn
        End Get
        Set(ByVal value As Boolean)
            _regionDrawn = value
        End Set
    End Property

    ''' <summary>
    ''' Selected region in form coordinates, always with non-negative width and height as built by
    ''' MouseMove.
    ''' </summary>
    Private _boundsRect As Rectangle
    Property boundsRect As Rectangle
        Get
            Return _boundsRect
        End Get
        Set(ByVal value As Rectangle)
            _boundsRect = value
        End Set
    End Property

    Public Shadows Event CloseWindow(ByVal gs As GrabScreen)
    Private _filepath As String
    ''' <summary>
    ''' The style values go into shared MiscGraphics fields, so they affect every later drawing that
    ''' reads them, not only this form.
    ''' </summary>
    Public Sub New(ByVal filepath As String, ByVal linewidth As String, ByVal forecolor As String, _
            ByVal fillcolor As String, ByVal textcolor As String, ByVal fontname As String, ByVal fontsize As String, _
            ByVal fontbold As Boolean, ByVal fontitalic As Boolean, ByVal fontunderline As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        _filepath = filepath

        ' An empty fill colour leaves the previous shared fill in place, while the other values
        ' are applied unconditionally; a non-numeric line width makes CInt throw.
        If Not fillcolor.Equals("") Then MiscGraphics.m_CurrentFillColor = System.Drawing.ColorTranslator.FromHtml(fillcolor)
        MiscGraphics.m_CurrentForeColor = System.Drawing.ColorTranslator.FromHtml(forecolor)
        MiscGraphics.m_CurrentLineWidth = CInt(linewidth)
        MiscGraphics.FONT_BOLD = fontbold
        MiscGraphics.FONT_ITALIC = fontitalic
        MiscGraphics.FONT_UNDERLINE = fontunderline
        MiscGraphics.FONT_NAME = fontname
        MiscGraphics.FONT_SIZE = fontsize


    End Sub

    Private Sub GrabScreen_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' _img2 is the one image kept for the form's lifetime; overlay copies are disposed as they
        ' are replaced.
        If _img2 IsNot Nothing Then _img2.Dispose()
        Func.FlushMemory()
    End Sub


    Private Sub GrabScreen_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape abandons the grab without saving anything; listeners receive the form itself
        ' through CloseWindow.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
            Me.Dispose()
            RaiseEvent CloseWindow(Me)
        End If
    End Sub

    Private Sub GrabScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try


            ' The primary screen, or else the screen under the cursor (or the nearest one).
            If Screen.PrimaryScreen.Bounds.Contains(Cursor.Position) Then
                ' The primary screen wins when it holds the cursor; otherwise the screen
                ' containing or nearest to the cursor is used.
                Me.Bounds = Screen.PrimaryScreen.Bounds
            Else
                Me.Bounds = Screen.FromPoint(Cursor.Position).Bounds
            End If

            ' The bitmap matches the chosen screen, and copying from that screen's desktop
            ' top-left into (0,0) makes bitmap pixel (x,y) line up with form point (x,y).
            _img2 = New Bitmap(Me.Bounds.Width, Me.Bounds.Height)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(_img2)
                g.CopyFromScreen(New Point(Me.Bounds.Left, Me.Bounds.Top), New Point(0, 0), Me.Size)

                ' The user drags over this still capture rather than the live desktop.
                Me.BackgroundImage = _img2

            End Using

            ' Double buffering limits flicker while the background image is replaced on every
            ' mouse move.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        End Try
    End Sub

    Private Sub GrabScreen_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Try
            If regionDrawn = True Then
                Application.DoEvents()
            End If
            _startPos = e.Location
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        End Try
    End Sub

    Private Sub GrabScreen_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            ' Nothing for a Point is (0,0), so a drag counts as active only while _startPos
            ' differs from the origin; MouseUp resets it to that value to end the drag.
            If _startPos <> Nothing Then
                ' Each move draws on a fresh clone of the clean capture, so only the current
                ' rectangle shows and earlier ones don't pile up.
                Dim bmp As Bitmap = DirectCast(Me._img2.Clone(), Bitmap)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                        Dim blackBrush As New SolidBrush(Color.Black)
                        Dim blackPen As New Pen(blackBrush)
                        blackPen.Width = 1.0F
                        blackPen.DashStyle = Drawing2D.DashStyle.Dash

                        ' The four branches normalise the drag so the rectangle starts at its
                        ' top-left corner. Example: start (100,50) and pointer (40,80) take the
                        ' second branch, giving X 40, Y 50, width 60, height 30. If the pointer
                        ' shares the start's X or Y, no branch matches and boundsRect keeps its
                        ' previous value.
                        If e.X > _startPos.X And e.Y > _startPos.Y Then
                            g.DrawRectangle(blackPen, New Rectangle(_startPos.X, _startPos.Y, (e.X - _startPos.X), (e.Y - _startPos.Y)))
                            boundsRect = New Rectangle(_startPos.X, _startPos.Y, (e.X - _startPos.X), (e.Y - _startPos.Y))
                        ElseIf e.X < _startPos.X And e.Y > _startPos.Y Then
                            g.DrawRectangle(blackPen, New Rectangle(e.X, _startPos.Y, (_startPos.X - e.X), (e.Y - _startPos.Y)))
                            boundsRect = New Rectangle(e.X, _startPos.Y, (_startPos.X - e.X), (e.Y - _startPos.Y))
                        ElseIf e.X > _startPos.X And e.Y < _startPos.Y Then
                            g.DrawRectangle(blackPen, New Rectangle(_startPos.X, e.Y, (e.X - _startPos.X), (_startPos.Y - e.Y)))
                            boundsRect = New Rectangle(_startPos.X, e.Y, (e.X - _startPos.X), (_startPos.Y - e.Y))
                        ElseIf e.X < _startPos.X And e.Y < _startPos.Y Then
                            g.DrawRectangle(blackPen, New Rectangle(e.X, e.Y, (_startPos.X - e.X), (_startPos.Y - e.Y)))
                            boundsRect = New Rectangle(e.X, e.Y, (_startPos.X - e.X), (_startPos.Y - e.Y))
                        End If
                        ' The outgoing overlay is disposed only when it is not _img2, which must
                        ' survive as the source for the next clone.
                        Dim oldImg As Image = Me.BackgroundImage
                        Me.BackgroundImage = bmp
                        If oldImg IsNot Nothing AndAlso oldImg IsNot _img2 Then oldImg.Dispose()
                        blackPen.Dispose()
                        blackBrush.Dispose()
                        g.Dispose()
                        pt = New Point(e.X, e.Y)
                        Me.Invalidate()
                        Application.DoEvents()
                        regionDrawn = True
                    End Using
            End If
        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        Finally
        End Try
    End Sub
    Dim pt As Point
    Dim fileName As String = ""

    Private Sub GrabScreen_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Try

                ' Resetting to the origin stops MouseMove from drawing before the region is saved.
                _startPos = Nothing
                OpenImageEditor()

                ' Removes the last dashed overlay, leaving _img2 for FormClosed to dispose.
                Dim lastImg As Image = Me.BackgroundImage
                Me.BackgroundImage = Nothing
                If lastImg IsNot Nothing AndAlso lastImg IsNot _img2 Then lastImg.Dispose()

        Catch ex As Exception
            DebugLog.Write(ex.StackTrace)
        End Try
    End Sub

    Private Sub GrabScreen_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        ' A double click saves whatever boundsRect the last drag left.
        OpenImageEditor()
    End Sub
    Private Sub OpenImageEditor()
        Try
            ' Replacing '/' and ':' keeps the culture-formatted timestamp usable as a file name,
            ' so a time such as 10:05:07 becomes 10.05.07.
            fileName = _filepath & "\" & Replace(Now.ToString.Replace("/", "-"), ":", ".") & ".png"
            ' boundsRect is relative to the form, so the form's left and top are passed along with
            ' it.
            Using clip As Image = _sc.CaptureDeskTopRectangle(boundsRect, Me.Left, Me.Top)
                clip.Save(fileName, Imaging.ImageFormat.Png)
            End Using
            ' The form is hidden first, and BeginInvoke defers LoadImage until the current mouse
            ' handler has returned.
            Me.Hide()
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 frmImageEditor.LoadImage(_filepath, fileName)

                                             End Sub))
        Catch ex As Exception
            ' On failure the form is still hidden and the error text is shown to the user.
            DebugLog.Write(ex.StackTrace)
            Me.Hide()
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each GrabScreen creates its own editor, which receives the folder and the path of the saved
    ''' PNG.
    ''' </summary>
    Public frmImageEditor As New ImageEditor
    Dim openimage As Boolean = False



End Class
