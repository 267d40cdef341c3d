' Shows one reminder popup in one of three forms: a message from another user, a personal
' reminder, or a log off, shut down or reboot prompt with a countdown. The reminder constructor
' registers the form in ReminderDisplayCollection under the reminder key, and closing the form
' removes it again. The first mouse down, move or close reports the reminder as seen. After that
' the stored id is cleared, so later events send nothing. For the system types, the countdown
' reaching zero or a Yes click runs the Windows Shutdown command, and No or Escape only closes the
' form.
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Reminders.ModRemind

Public Class frmReminderDisplay
    Public MSender As String

    Public Property MessageID() As String
        Get
            Return _messageID
        End Get
        Set(ByVal value As String)
            _messageID = value
        End Set
    End Property

    Dim _mCount As Integer
    Dim _messageID As String
    Dim _reminderKey As String

    ''' <summary>
    ''' Builds the user-message view from the sender, the message text and a time string. This path
    ''' never sets _messageID, so SendReminderSeenMessage exits at once for such a form. The form is
    ''' not added to ReminderDisplayCollection here.
    ''' </summary>
    Public Sub New(ByVal ssender As String, ByVal mdetails As String, ByVal ltime As String)
        InitializeComponent()
        MSender = ssender
        mdetails = mdetails
        pnlRmdMe.Visible = False
        pnlUser.Visible = False
        pnlShutdown.Visible = False
        btnYes.Visible = False
        btnNo.Visible = False
        lblRmdMeTime.Text = ToSystemDateTimeFormat(ToDateTime(ltime))
        '---------Display message sender----------
        pnlUser.Visible = True
        pnlUser.BringToFront()
        lblRmdTime.Visible = True
        lblRmdMeTime.Visible = True
        lblUser.Text = ChangeLanguageForText("From") & " : " & MSender & "."
        ToolTipReminder.SetToolTip(lblUser, mdetails)
        '-----------------set message ---------------
        txtReminduser.Text = mdetails
    End Sub

    ''' <summary>
    ''' Builds the reminder or system-action view. pType picks the panel. For the Reminder type,
    ''' pItmx must not be Nothing, because its Title and Details are read with no check.
    ''' </summary>
    Public Sub New(ByVal pType As Integer, Optional ByVal pItmx As Reminder = Nothing, Optional ByVal ltime As String = "")
        InitializeComponent()
        pnlRmdMe.Visible = False
        pnlUser.Visible = False
        pnlShutdown.Visible = False
        btnYes.Visible = False
        btnNo.Visible = False

        If pItmx IsNot Nothing Then _messageID = pItmx.Key

        ' The key is copied before any event can clear _messageID, so FormClosed can still find
        ' the registered entry.
        _reminderKey = _messageID
        ReminderDisplayCollection.Add(_messageID, Me)

        lblRmdMeTime.Text = ToSystemDateTimeFormat(ToDateTime(ltime))
        Select Case pType
            Case ModRemind.ReminderType.Reminder
                pnlRmdMe.Visible = True
                lblRmdTime.Visible = True
                lblRmdMeTime.Visible = True
                lblRmdMe.Text = pItmx.Title
                txtmeDetails.Text = pItmx.Details
            Case ModRemind.ReminderType.LogOffComputer, ModRemind.ReminderType.ShutdownComputer, ModRemind.ReminderType.RebootComputer
                pnlShutdown.Visible = True
                lblRes.Visible = True
                lblTime.Visible = True
                ' The action type rides on the Yes button's Tag so that DoShutProcess can choose
                ' the command switch later.
                btnYes.Tag = pType
                btnYes.Visible = True
                btnNo.Visible = True
                If pType = ModRemind.ReminderType.LogOffComputer Then 'LOgoff
                    lblimgReboot.Image = My.Resources.LogOff
                    lblRes.Text = ChangeLanguageForText("Do you want to Log off?")
                    lblShutDown.Text = ChangeLanguageForText("Log off Computer")
                ElseIf pType = ModRemind.ReminderType.ShutdownComputer Then 'shut down
                    lblimgReboot.Image = My.Resources.Shut1
                    lblRes.Text = ChangeLanguageForText("Do you want to shut down?")
                    lblShutDown.Text = ChangeLanguageForText("Shut down Computer")
                Else 'Reboot
                    lblimgReboot.Image = My.Resources.RebootAlter
                    lblRes.Text = ChangeLanguageForText("Do you want to Reboot?")
                    lblShutDown.Text = ChangeLanguageForText("Reboot Computer")
                End If
                ' Starts the countdown. Its starting value of 10 is set in the Load handler, not
                ' here.
                tmrDelay.Enabled = True
                Me.Location = GetCenterLocation(Me)
        End Select
    End Sub

    ''' <summary>
    ''' Centres the form in the working area of the screen that contains its current location. The
    ''' taskbar is excluded, and the offsets handle screens that do not start at 0,0.
    ''' </summary>
    Private Function GetCenterLocation(ByVal frm As Form) As Point
        frm.StartPosition = FormStartPosition.Manual
        Dim currentScreen As Screen = Screen.FromPoint(frm.Location)
        ' Example: a working area 1920 wide at Left 0 and a form 401 wide gives 1519/2 = 759.5.
        ' CInt rounds this to the even 760.
        Dim x As Integer = CInt((currentScreen.WorkingArea.Width - frm.Width) / 2 + currentScreen.WorkingArea.Left)
        Dim y As Integer = CInt((currentScreen.WorkingArea.Height - frm.Height) / 2 + currentScreen.WorkingArea.Top)
        Return New Point(x, y)
    End Function

#Region "----------------Form event------------------"
    ''' <summary>
    ''' Stops the countdown before unregistering and sending the seen message, so no tick can start
    ''' a shutdown while the form is closing.
    ''' </summary>
    Private Sub frmReminderDisplay_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            tmrDelay.Enabled = False
            ' Remove uses the key saved at registration, because SendReminderSeenMessage clears _messageID.
            ReminderDisplayCollection.Remove(_reminderKey)
            SendReminderSeenMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As Keys) As Boolean
        Try
            ' ProcessCmdKey sees Escape before the focused control does, so Escape closes the form
            ' wherever the focus is. The key still goes on to the base handling.
            If keyData = Keys.Escape Then
                CloseReminderDisplay()
            End If

            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    Private Sub frmReminderDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _mCount = 10
        ActiveControl = pnlRmdMe
    End Sub

    Private Sub tmrDelay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDelay.Tick
        Try
            _mCount -= 1
            ' Example: from 10, the first tick shows 9 seconds remaining. The tenth tick reaches
            ' 0, shows the finishing text and runs the action once.
            lblTime.Text = CStr(IIf(_mCount <= 0, "Shutdowning...", CStr(_mCount) & " Second(s) remaining..."))
            If _mCount <= 0 Then
                ' The timer is turned off first, so a later tick cannot start the command a second
                ' time.
                tmrDelay.Enabled = False
                DoShutProcess()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DoShutProcess()
        tmrDelay.Enabled = False
        ' Both buttons are disabled, so Yes or No cannot start a second command or close the form
        ' once the action is under way.
        btnYes.Enabled = False
        btnNo.Enabled = False
        lblRes.Visible = False
        ' A Tag of "4" sends /l and "5" sends /s. Any other value, including an unset one, falls
        ' through to /r.
        If btnYes.Tag = "4" Then 'Log off
            lblTime.Text = ChangeLanguageForText("Logging off") & "..."
            StartShutdown("/l")
        ElseIf btnYes.Tag = "5" Then 'shut down
            lblTime.Text = ChangeLanguageForText("Shutting down") & "..."
            StartShutdown("/s")
        Else
            lblTime.Text = ChangeLanguageForText("Rebooting") & "..."
            StartShutdown("/r")
        End If
    End Sub

    ' The switches are Windows ones; on any other system the command is not run, so a run here
    ' cannot log off, shut down or restart the machine.
    Private Sub StartShutdown(ByVal switch As String)
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub
        System.Diagnostics.Process.Start("Shutdown", switch)
    End Sub

    Private Sub btnYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnYes.Click
        tmrDelay.Enabled = False
        DoShutProcess()
    End Sub

    ''' <summary>
    ''' Declines the action without running any command. Close still raises FormClosed, which
    ''' unregisters the form and reports it as seen.
    ''' </summary>
    Private Sub btnNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNo.Click
        tmrDelay.Enabled = False
        Close()
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Sends the seen notice at most once per form. Clearing _messageID after a successful send
    ''' makes every later call exit at the empty check. If the send throws, the id is kept, so a
    ''' later event tries again.
    ''' </summary>
    Private Sub SendReminderSeenMessage()
        Try
            If String.IsNullOrEmpty(_messageID) Then Exit Sub
            ReminderActions.SendReminderSeenMessage(_messageID)
            _messageID = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Controls_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _
                                   txtmeDetails.MouseDown, lblUser.MouseDown, pnlUser.MouseDown, pnlShutdown.MouseDown,
                                   lblRes.MouseDown, lblTime.MouseDown, Panel1.MouseDown, lblRmdMeTime.MouseDown,
                                   pnlRmdMe.MouseDown, lblRmdMe.MouseDown, lblRmdTime.MouseDown,
                                   txtReminduser.MouseDown, Me.MouseDown
        Try
            SendReminderSeenMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmReminderDisplay_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Try
            ' Setting Location in the constructor raises LocationChanged before the window exists.
            ' This guard keeps that move from counting as the user seeing the reminder.
            If Not Me.Created Then Exit Sub
            SendReminderSeenMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the Escape paths. The timer is turned off before Close, so a pending tick cannot
    ''' start a shutdown as the form goes away.
    ''' </summary>
    Private Sub CloseReminderDisplay()
        Try
            tmrDelay.Enabled = False
            Close()
            Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtUsrDetails_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles txtUsrDetails.KeyDown, _
        txtmeDetails.KeyDown, _
        txtReminduser.KeyDown, Me.KeyDown
        ' The form and its text boxes pass Escape here as well, so it closes the display like the
        ' ProcessCmdKey path.
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then
            CloseReminderDisplay()
        End If
    End Sub
End Class
