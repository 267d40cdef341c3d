' Shows a small borderless settings window with one checkbox for popping up new mail, themed,
' translated and clipped to rounded corners. Load copies the shared ISMAILPOPUP flag into the
' checkbox and subscribes to theme changes. Every exit (close label, Escape, focus loss,
' deactivation) goes through CloseMe, which writes the checkbox back to ISMAILPOPUP, saves it as
' the ismailpopup setting, unsubscribes and disposes the form.
Imports BELREDOR.Common
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class MailSettings

    ''' <summary>
    ''' Edge length of the square box each corner arc is drawn in, so each rounded corner spans 10
    ''' pixels along both sides.
    ''' </summary>
    Private Const CORNER_RADIUS As Integer = 10

    ''' <summary>
    ''' Set by the first CloseMe call so the Deactivate and LostFocus events raised by Close itself
    ''' do not save and close again; cleared only if closing throws.
    ''' </summary>
    Private isClosing As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Traces the outline clockwise from the top-left corner, with AddArc joining consecutive arcs
    ''' by straight edges. For a 300 x 200 form and inset 0, width is 299 and height 199, so the
    ''' top-right arc box starts at x = 289.
    ''' </summary>
    Private Function GetRoundedPath(ByVal inset As Integer) As GraphicsPath
        Dim radius As Integer = CORNER_RADIUS
        Dim x As Integer = inset
        Dim y As Integer = inset
        Dim width As Integer = Me.Width - inset * 2 - 1
        Dim height As Integer = Me.Height - inset * 2 - 1
        Dim path = New GraphicsPath()
        path.AddArc(x, y, radius, radius, 180, 90)
        path.AddArc(x + width - radius, y, radius, radius, 270, 90)
        path.AddArc(x + width - radius, y + height - radius, radius, radius, 0, 90)
        path.AddArc(x, y + height - radius, radius, radius, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Private Sub ApplyRoundedCorners()
        Try
            If Me.Width <= 0 OrElse Me.Height <= 0 Then
                Return
            End If

            Using path = GetRoundedPath(0)
                Me.Region = New Region(path)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub MailSettings_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' The region is fixed to the size it was built for, so it is rebuilt after each resize and
        ' the form repainted.
        Me.ApplyRoundedCorners()
        Me.Invalidate()
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        CloseMe()
    End Sub

    Private Sub SetTemplateColor()
        Try
            ' Only the dark theme changes anything; returning before SuspendLayout keeps the
            ' suspend and resume calls paired.
            If Template.IS_DARK_THEME = False Then Return
            Me.SuspendLayout()
            Me.BackColor = Template.CONTROL_BG_COLOR
            Me.pnlTop.BackColor = Template.CONTROL_BG_COLOR
            PanelEx1.BackColor = Template.BACKGROUND_COLOR
            lblGeneralTitle.ForeColor = Template.FORE_COLOR
            chkPopup.ForeColor = Template.FORE_COLOR
            Me.lblUserProfile.Image = My.Resources.mail_unsel3
            Me.lblClose.Image = My.Resources.close_dark
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Outside the Try so layout resumes even when setting a color throws.
        Me.ResumeLayout()
    End Sub

    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount = 0 Then Return
            chkPopup.Text = ChangeLanguageForText("Popup New Mail Window")
            lblGeneralTitle.Text = ChangeLanguageForText("Mail Settings")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        If isClosing Then Return
        isClosing = True
        Try
            Dim lstSettings As New List(Of OMDB.DTO.Settings)
            If chkPopup.CheckState = CheckState.Checked Then
                ISMAILPOPUP = True
            Else
                ISMAILPOPUP = False
            End If

            lstSettings.Add(New OMDB.DTO.Settings With {.Type = "ismailpopup", .Value = CStr(ISMAILPOPUP)})

            If lstSettings.Count > 0 Then DBHelper.OMDB.SaveSettings(lstSettings)

            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            isClosing = False
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking anywhere outside the window saves and closes it.
    ''' </summary>
    Private Sub MailSettings_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LostFocus, Me.Deactivate
        Me.CloseMe()
    End Sub

    Private Sub MailSettings_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    Me.CloseMe()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub MailSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ' Lets the form see Escape even while the checkbox has focus.
            Me.KeyPreview = True
            If ISMAILPOPUP Then
                chkPopup.CheckState = CheckState.Checked
            Else
                chkPopup.CheckState = CheckState.Unchecked
            End If
            Me.SetTemplateColor()
            Me.ChangeLanguage()
            Me.ApplyRoundedCorners()
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblClose_MouseHover(sender As Object, e As EventArgs) Handles lblClose.MouseHover
        lblClose.Image = My.Resources.closegc1
    End Sub

    Private Sub lblClose_MouseLeave(sender As Object, e As EventArgs) Handles lblClose.MouseLeave
        lblClose.Image = Func.GetResourceImage(My.Resources.closegc, My.Resources.close_dark)
    End Sub
End Class
