Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.Plugin

''' <summary>
''' Sign-in form. The password field is two text boxes at the same spot (14, 86). The shadow box
''' shows the watermark, and the real box masks input with '*' and has no watermark.
''' </summary>
Public Class Login


#Region "Initialize"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
    End Sub

    ''' <summary>
    ''' Login load event handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Login_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            'add handlers
            AddHandlers()
            'set template color
            SetTemplateColor()
            'change captions
            ChangeLanguage()
            ' Runs after ChangeLanguage, so the title is moved only after its localized text is
            ' set.
            ShowBackArrow()
            'enter last username
            Dim username = DeskActions.GetFromRegistry(RegistryKeyword.USERNAME, String.Empty)
            ' An empty or missing stored name leaves the watermark in place.
            If Not String.IsNullOrEmpty(username) Then
                stxtUsername.TBox.Text = username
                stxtUsername.ChangeForeColor()
            End If
            'move caret to password
            stxtPassw.Visible = True
            stxtShadowPassw.Visible = False
            Me.ActiveControl = stxtPassw.TBox
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handle back arrow according to arg value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowBackArrow()
        Try
            ' The back arrow stays only when IS_ENABLED_INTERNAL_TICKETING_SYSTEM is set.
            ' Otherwise the title moves left to the arrow's X (12) and takes its space.
            If IS_ENABLED_INTERNAL_TICKETING_SYSTEM Then Return
            picBack.Visible = False
            'set title starting location
            lblTitle.Location = New Point(picBack.Location.X, lblTitle.Location.Y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' change captions according to language
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChangeLanguage()

        ' With zero languages the early return keeps the designer captions.
        Try
            'form captions
            '----------------------------------------
            If DeskModule.PLUGIN_HOST.LanguageCount = 0 Then Return
            lblLogin.Text = ChangeLanguageForText("Sign in")
            lblTitle.Text = String.Format("{0} {1}", ChangeLanguageForText("Desk"), ChangeLanguageForText("Sign In"))
            stxtUsername.WaterMarkText = ChangeLanguageForText("User Name")
            ' These watermarks also name the fields in the missing-field message built by IsValid.
            stxtShadowPassw.WaterMarkText = ChangeLanguageForText("Password")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#End Region

#Region "Template Color"
    Private Sub SetTemplateColor()
        ' Suspend and Resume sit outside the Try so layout resumes even if a theme value throws.
        Me.SuspendLayout()
        Try
            Dim bgColor = Template.LEFT_BG_COLOR
            Me.BackColor = bgColor
            lblTitle.ForeColor = Template.HEADER_FORE_COLOR3
            lblLogin.BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR

            pnlSigninTop.BackColor = bgColor

            stxtUsername.SetThemeColor()
            stxtPassw.SetThemeColor()
            stxtShadowPassw.SetThemeColor()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub
#End Region

#Region "Handlers"
    ''' <summary>
    ''' Every AddHandler in AddHandlers needs a matching RemoveHandler here. A handler left out
    ''' stays attached after the form closes.
    ''' </summary>
    Private Sub frmLogin_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            'remove handlers
            RemoveHandlers()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AddHandlers()

        ' Enter signs in from any of the three boxes, and Ctrl shortcuts work in each.
        AddHandler stxtUsername.TBox.KeyDown, AddressOf ServerConnect_KeyDown
        ' Focusing the shadow box swaps in the real password box. LostFocus swaps back only when
        ' nothing was typed.
        AddHandler stxtShadowPassw.TBox.GotFocus, AddressOf txtShadowPassw_GotFocus
        AddHandler stxtPassw.TBox.LostFocus, AddressOf txtPassword_LostFocus
        AddHandler stxtShadowPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
        AddHandler stxtPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
    End Sub
    Private Sub RemoveHandlers()
        RemoveHandler stxtShadowPassw.TBox.GotFocus, AddressOf txtShadowPassw_GotFocus
        RemoveHandler stxtPassw.TBox.LostFocus, AddressOf txtPassword_LostFocus
        RemoveHandler stxtUsername.TBox.KeyDown, AddressOf ServerConnect_KeyDown
        RemoveHandler stxtShadowPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
        RemoveHandler stxtPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
    End Sub
#End Region


    ''' <summary>
    ''' Handler for server connection key down event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ServerConnect_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            ' Shortcuts are checked before Enter. Ctrl+Enter is not a shortcut, so it still signs
            ' in.
            ShortCutkeys(e)
            If e.KeyCode = Keys.Enter Then
                'login
                lblLogin_Click(Nothing, Nothing)
                ' Stops the Enter key press from reaching the text box.
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Login"
    ''' <summary>
    ''' Login click event handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblLogin_Click(sender As System.Object, e As System.EventArgs) Handles lblLogin.Click
        Try

            If Not IsValid() Then Return
            ' Controls are disabled before Connect so a second sign-in cannot start. They stay
            ' disabled until EnableControls(True) is called. With no status given, the previous
            ' status text stays.
            EnableControls(False)
            'set user as manually logged on
            DCLIENT.IsManualLogin = True

            'save DCLIENT
            DCLIENT.Username = stxtUsername.TBox.Text
            ' The password is read from the real box, never the shadow box.
            DCLIENT.Password = stxtPassw.TBox.Text
            'save login username to registry
            DeskActions.SaveToRegistry(RegistryKeyword.USERNAME, DCLIENT.Username)
            ' The user name is saved before Connect, so it is remembered even if the connection
            ' fails.
            DCLIENT.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Validate sign in form
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsValid() As Boolean
        'validate sign in details
        Dim valid = True
        Try

            'check required field(s)
            Dim errMsg As New System.Text.StringBuilder
            ' A user name equal to the watermark text counts as missing.
            If String.IsNullOrEmpty(stxtUsername.TBox.Text) OrElse stxtUsername.TBox.Text = stxtUsername.WaterMarkText Then
                valid = False
                errMsg.AppendFormat("{0}, ", stxtUsername.WaterMarkText)
            End If
            If String.IsNullOrEmpty(stxtPassw.TBox.Text) Then
                valid = False
                errMsg.AppendFormat("{0}, ", stxtShadowPassw.WaterMarkText)
            End If
            If errMsg.Length > 0 Then
                '----------------------------------------
                'required field(s) not inserted
                '----------------------------------------
                errMsg.Remove(errMsg.Length - 2, 2)
                ' The field count comes from commas. For example, "User Name, Password" has two
                ' parts, so it ends with " are required!", while "Password" alone ends with " is
                ' required!". A localized caption that contains a comma also counts as two.
                If errMsg.ToString.Split(New Char() {","c}).Length > 1 Then
                    errMsg.Append(" are required!")
                Else
                    errMsg.Append(" is required!")
                End If
                ChangeAlertStatus(errMsg.ToString)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return valid
    End Function

#End Region

#Region "Status Change"
    ''' <summary>
    ''' Replace status message with appropriate texts
    ''' </summary>
    ''' <param name="status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReplaceStatus(status As String) As String

        ' Only "connectionrefused", in any letter case, is translated. Any other status is shown
        ' as given.
        If Not String.IsNullOrEmpty(status) AndAlso status.ToLower.Equals("connectionrefused") Then
            status = ChangeLanguageForText("Connection to Server has failed")
        End If
        Return status

    End Function

    ''' <summary>
    ''' Change status with appropriate arguments
    ''' </summary>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Sub ChangeStatus(status As String)
        ChangeStatus(status, Template.STATUS_COLOR)
    End Sub

    ''' <summary>
    ''' Change alert message status
    ''' </summary>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Sub ChangeAlertStatus(status As String)
        ChangeStatus(status, Template.ALERT_COLOR)
    End Sub
    ''' <summary>
    ''' Change status over the existing status with a specific forecolor
    ''' </summary>
    ''' <param name="status"></param>
    ''' <param name="clr"></param>
    ''' <remarks></remarks>
    Public Sub ChangeStatus(status As String, clr As Color)
        Try
            ' An empty status leaves the label and its colour unchanged.
            If String.IsNullOrEmpty(status) Then Return
            lblStatus.Text = ReplaceStatus(status)
            lblStatus.ForeColor = clr
            Console.WriteLine(lblStatus.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Control(s) Handler"
    ''' <summary>
    ''' Enable or disable control(s)
    ''' </summary>
    ''' <param name="isEnable"></param>
    ''' <param name="status"></param>
    ''' <param name="isAlertColor"></param>
    ''' <remarks></remarks>
    Public Sub EnableControls(isEnable As Boolean, Optional status As String = "", Optional isAlertColor As Boolean = False)
        stxtUsername.TBox.Enabled = isEnable
        stxtPassw.TBox.Enabled = isEnable
        stxtShadowPassw.TBox.Enabled = isEnable
        lblLogin.Enabled = isEnable

        If isAlertColor Then
            ' The alert path here uses fixed red, not Template.ALERT_COLOR.
            ChangeStatus(status, Color.Red)
        Else
            ChangeStatus(status)
        End If
    End Sub

    ''' <summary>
    ''' Show the password textbox in place of the shadow password textbox
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtShadowPassw_GotFocus(sender As Object, e As EventArgs)
        stxtPassw.Visible = True
        stxtShadowPassw.Visible = False
    End Sub
    ''' <summary>
    ''' Change shadowpasswords.visible to true, and passwords.visible to false if passwords.tbox.text is null or empty string
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtPassword_LostFocus(sender As Object, e As EventArgs)
        ' Typed text keeps the masked box visible.
        If String.IsNullOrEmpty(stxtPassw.TBox.Text) Then
            stxtPassw.Visible = False
            stxtShadowPassw.Visible = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Handler for theme change event
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnThemeChange()

        ' SetTemplateColor suspends layout as well. The nested Suspend and Resume calls are
        ' balanced.
        Me.SuspendLayout()
        Try
            SetTemplateColor()
        Catch ex As Exception
            LogData(ex)
        End Try

        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Handler for shortcut key events
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ShortCutkeys(e As KeyEventArgs)
        Try
            ' Ctrl without Alt, so Ctrl+Alt (AltGr) typing is not taken as a shortcut.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        'show user list
                        DeskModule.PLUGIN_HOST.ShowUserList()
                        e.SuppressKeyPress = True
                    Case Keys.I
                        'show plugin information
                        DeskModule.PLUGIN_HOST.ShowPluginInformation()
                        e.SuppressKeyPress = True
                    Case Keys.S
                        'show setting
                        DeskModule.PLUGIN_HOST.ShowSettings()
                        e.SuppressKeyPress = True
                    Case Keys.M
                        'show mail
                        DeskModule.PLUGIN_HOST.ChangeMailListTab()
                        e.SuppressKeyPress = True
                    Case Keys.R
                        'show reminder
                        DeskModule.PLUGIN_HOST.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                    Case Keys.P
                        'show report
                        DeskModule.PLUGIN_HOST.ChangeReportListTab()
                        e.SuppressKeyPress = True
                    Case Keys.D
                        'show desk
                        DeskModule.PLUGIN_HOST.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.E
                        'show drive
                        DeskModule.PLUGIN_HOST.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                    Case Keys.W
                        'show wall
                        DeskModule.PLUGIN_HOST.ChangeWallListTab()
                        e.SuppressKeyPress = True
                    Case Keys.T
                        'show to do
                        DeskModule.PLUGIN_HOST.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.N
                        'show notes
                        DeskModule.PLUGIN_HOST.ChangeNotesListTab()
                        e.SuppressKeyPress = True
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for back arrow click event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub picBack_Click(sender As System.Object, e As System.EventArgs) Handles picBack.Click
        Try
            DCLIENT.RaiseShowList()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Form-level key handling runs only the shortcuts. Enter does not sign in from here.
    ''' </summary>
    Private Sub Login_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        Try
            ShortCutkeys(e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
