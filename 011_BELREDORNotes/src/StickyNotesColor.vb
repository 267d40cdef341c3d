' A popup colour picker for a StickyNotes form, with six label swatches painted as small rounded
' rectangles. Clicking a swatch recolours the owning note's top bar, body panels and web page,
' then hands the colour name to the note. On load it asks DWM for rounded window corners. If that
' fails, it clips the form to a rounded region, which is rebuilt on every resize. The picker
' closes itself on Deactivate or LostFocus, and a New Note label opens a fresh frmAddNote.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports BELREDOR.Common

Public Class StickyNotesColor

    ''' <summary>
    ''' The note whose panels, page and stored colour the swatch clicks change. It is set once in
    ''' the constructor and used by ChangeStickyNotesColor.
    ''' </summary>
    Private _frmsticky As StickyNotes
    Public Sub New(ByVal frm As StickyNotes)
        ' This call is required by the designer.
        InitializeComponent()
        _frmsticky = frm
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        ' Only the area outside each swatch's rounded path shows this background, because
        ' DrawSwatch fills the inside.
        Dim myLabels() As Label = {lblyellow, lblgreen, lblblue, lblpink, lblvoilet, lblwhite}
        For Each label As Label In myLabels
            label.BackColor = Color.WhiteSmoke
        Next
    End Sub
#Region "ROUNDED CORNERS COLORS LABEL"


    ''' <summary>
    ''' Builds a closed path of four corner arcs joined by straight sides. It fills the path with
    ''' the swatch colour and then strokes it with a one-pixel border.
    ''' </summary>
    Private Shared Sub DrawSwatch(g As Graphics, rect As Rectangle, ByVal fillColor As Color, ByVal borderColor As Color)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim r As Rectangle = rect
        ' Shrinking by one keeps the border's right and bottom edges inside the client area, so a
        ' 20x20 label gets a path spanning 0 to 19.
        r.Width -= 1
        r.Height -= 1
        Using path As New GraphicsPath()
            ' Each arc has a 6-pixel bounding box (radius 3), swept through 90 degrees starting at
            ' the top-left corner and moving clockwise.
            path.AddArc(r.X, r.Y, 6, 6, 180, 90)
            path.AddArc(r.Right - 6, r.Y, 6, 6, 270, 90)
            path.AddArc(r.Right - 6, r.Bottom - 6, 6, 6, 0, 90)
            path.AddArc(r.X, r.Bottom - 6, 6, 6, 90, 90)
            path.CloseAllFigures()

            Using fillBrush As New SolidBrush(fillColor)
                g.FillPath(fillBrush, path)
            End Using

            Using borderPen As New Pen(borderColor)
                g.DrawPath(borderPen, path)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This value is used as the arc's bounding-box size, so the form's corner radius is 4 pixels.
    ''' </summary>
    Private Const CornerRadius As Integer = 8
    ''' <summary>
    ''' Set only when DWM accepted the round-corner request. While it is True, ApplyRoundedRegion
    ''' does nothing.
    ''' </summary>
    Private _dwmRoundedActive As Boolean = False
    Private Const DWMWA_WINDOW_CORNER_PREFERENCE As Integer = 33
    Private Const DWMWCP_ROUND As Integer = 2

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    Private Sub TryEnableDwmRoundedCorners()
        Try
            ' Reading Handle would otherwise force the handle to be created, so the call waits
            ' until a window exists.
            If Not IsHandleCreated Then Exit Sub
            Dim attributeValue As Integer = DWMWCP_ROUND
            ' The last argument is the byte size of the Integer passed by reference, and a result
            ' of 0 means success.
            Dim result As Integer = DwmSetWindowAttribute(Handle, DWMWA_WINDOW_CORNER_PREFERENCE, attributeValue, 4)
            If result = 0 Then
                _dwmRoundedActive = True
                ' A clipping region would cut into the DWM-drawn corners, so any existing region
                ' is dropped.
                If Region IsNot Nothing Then
                    Region.Dispose()
                    Region = Nothing
                End If
            End If
        Catch ex As Exception
            ' A missing dwmapi.dll or a failed call is logged, and the flag stays False so the
            ' region fallback is used.
            LogData(ex)
        End Try
    End Sub

    Private Sub ApplyRoundedRegion()
        Try
            If _dwmRoundedActive Then Exit Sub
            ' A minimized or zero-size client area would give a degenerate path, so the region is
            ' left unchanged.
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub
            Dim r As Rectangle = New Rectangle(0, 0, ClientSize.Width, ClientSize.Height)

            Using path As New GraphicsPath()
                path.AddArc(r.X, r.Y, CornerRadius, CornerRadius, 180, 90)
                ' For example, with ClientSize 200x150, the top-right arc box starts at x=192 and
                ' the bottom-right one at (192,142).
                path.AddArc(r.Right - CornerRadius, r.Y, CornerRadius, CornerRadius, 270, 90)
                path.AddArc(r.Right - CornerRadius, r.Bottom - CornerRadius, CornerRadius, CornerRadius, 0, 90)
                path.AddArc(r.X, r.Bottom - CornerRadius, CornerRadius, CornerRadius, 90, 90)
                path.CloseAllFigures()
                ' The old region is disposed here before the new one replaces it.
                If Region IsNot Nothing Then
                    Region.Dispose()
                End If

                Me.Region = New Region(path)
            End Using

            Me.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' DWM is tried first so that ApplyRoundedRegion can skip itself when native rounding took
    ''' effect.
    ''' </summary>
    Private Sub StickyNotesColor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TryEnableDwmRoundedCorners()
        ApplyRoundedRegion()
    End Sub

    ''' <summary>
    ''' The region is built in fixed pixels, so it must be rebuilt whenever the size changes or the
    ''' corners would sit in the wrong place.
    ''' </summary>
    Private Sub StickyNotesColor_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ApplyRoundedRegion()
    End Sub
#End Region

    ''' <summary>
    ''' Both Deactivate and LostFocus call this, so the picker goes away as soon as the user clicks
    ''' elsewhere.
    ''' </summary>
    Public Sub CloseStickyNotesColor()
        Try
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub StickyNotesColor_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        CloseStickyNotesColor()
    End Sub

    Private Sub lblwhite_Paint(sender As Object, e As PaintEventArgs) Handles lblwhite.Paint
        ' Each swatch's fill equals the body colour its click applies. For the other five labels
        ' the border equals the top-bar colour, while this label is painted orange.
        DrawSwatch(e.Graphics, lblwhite.ClientRectangle, Color.FromArgb(255, 174, 25), ColorTranslator.FromHtml("#E2E2E2"))
    End Sub
    Private Sub lblvoilet_Paint(sender As Object, e As PaintEventArgs) Handles lblvoilet.Paint
        DrawSwatch(e.Graphics, lblvoilet.ClientRectangle, Color.FromArgb(207, 188, 220), ColorTranslator.FromHtml("#C8B5D8"))
    End Sub
    Private Sub lblpink_Paint(sender As Object, e As PaintEventArgs) Handles lblpink.Paint
        DrawSwatch(e.Graphics, lblpink.ClientRectangle, Color.FromArgb(244, 192, 203), ColorTranslator.FromHtml("#EAB4C2"))
    End Sub
    Private Sub lblblue_Paint(sender As Object, e As PaintEventArgs) Handles lblblue.Paint
        DrawSwatch(e.Graphics, lblblue.ClientRectangle, Color.FromArgb(175, 224, 236), ColorTranslator.FromHtml("#A4D9E0"))
    End Sub
    Private Sub lblgreen_Paint(sender As Object, e As PaintEventArgs) Handles lblgreen.Paint
        DrawSwatch(e.Graphics, lblgreen.ClientRectangle, Color.FromArgb(196, 226, 184), ColorTranslator.FromHtml("#B7DBA5"))
    End Sub
    Private Sub lblyellow_Paint(sender As Object, e As PaintEventArgs) Handles lblyellow.Paint
        DrawSwatch(e.Graphics, lblyellow.ClientRectangle, Color.FromArgb(250, 246, 189), ColorTranslator.FromHtml("#F3EDB1"))
    End Sub


    Private Sub StickyNotesColor_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        CloseStickyNotesColor()
    End Sub

    Private Sub lblwhite_Click(sender As Object, e As EventArgs) Handles lblwhite.Click
        Try
            ' Despite the label's name, this applies the orange pair and passes "orange".
            ChangeStickyNotesColor(ColorTranslator.FromHtml("#FFA500"), Color.FromArgb(255, 174, 25), "orange")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblgreen_Click(sender As Object, e As EventArgs) Handles lblgreen.Click
        Try
            ChangeStickyNotesColor(ColorTranslator.FromHtml("#B7DBA5"), Color.FromArgb(196, 226, 184), "green")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblyellow_Click(sender As Object, e As EventArgs) Handles lblyellow.Click
        Try
            ChangeStickyNotesColor(ColorTranslator.FromHtml("#F3EDB1"), Color.FromArgb(250, 246, 189), "yellow")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblpink_Click(sender As Object, e As EventArgs) Handles lblpink.Click
        Try
            ChangeStickyNotesColor(ColorTranslator.FromHtml("#EAB4C2"), Color.FromArgb(244, 192, 203), "pink")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' bgcolor1 goes to the top bar and lock label, and bgcolor2 goes to the page body, panels and
    ''' form background. Errors are caught and logged here, so callers' own Try blocks seldom see
    ''' them.
    ''' </summary>
    Private Sub ChangeStickyNotesColor(ByVal bgcolor1 As Color, ByVal bgcolor2 As Color, ByVal clrname As String)
        Try
            _frmsticky.pnltop.BackColor = bgcolor1
            _frmsticky.lblLock.BackColor = bgcolor1
            ' The page's changebodycolor script receives the body colour as HTML text; for
            ' example, FromArgb(250,246,189) becomes "#FAF6BD". If this call throws, the top bar
            ' is already recoloured but the panels below keep their old colour.
            _frmsticky.webNote.Document.InvokeScript("changebodycolor", New String() {ColorTranslator.ToHtml(bgcolor2)})
            _frmsticky.pnlcenter.BackColor = bgcolor2
            _frmsticky.pnlSearch.BackColor = bgcolor2
            ' Forces the search panel to repaint with its new background.
            _frmsticky.pnlSearch.Invalidate()
            _frmsticky.BackColor = bgcolor2
            ' The colour name is passed exactly as each caller spells it, "voilet" included.
            _frmsticky.SetStickyColor(clrname)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblvoilet_Click(sender As Object, e As EventArgs) Handles lblvoilet.Click
        Try
            ChangeStickyNotesColor(ColorTranslator.FromHtml("#C8B5D8"), Color.FromArgb(207, 188, 220), "voilet")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblblue_Click(sender As Object, e As EventArgs) Handles lblblue.Click
        Try
            ChangeStickyNotesColor(ColorTranslator.FromHtml("#A4D9E0"), Color.FromArgb(175, 224, 236), "blue")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblnewnote_Click(sender As Object, e As EventArgs) Handles lblNewNote.Click
        Try
            ' Each click creates a new note form and calls ClickStickyNotes and LoadWebbrowser, in
            ' that order, before showing it.
            Dim frmnote As New frmAddNote
            frmnote.ClickStickyNotes()
            frmnote.LoadWebbrowser()
            frmnote.Show()
            frmnote.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the label keeps its designer text.
            If PLUGIN_HOST.LanguageCount = 0 Then
                Exit Sub
            End If
            lblNewNote.Text = ChangeLanguageForText("New Note") & "..."
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblnewnote_Paint(sender As Object, e As PaintEventArgs) Handles lblNewNote.Paint
        Using MyPen As New Pen(Color.Gray, 1)
            ' Draws a one-pixel gray line across the label's top edge, from x=0 to its full width.
            e.Graphics.DrawLine(MyPen, 0, 0, lblNewNote.Width, 0)
        End Using
    End Sub
End Class
