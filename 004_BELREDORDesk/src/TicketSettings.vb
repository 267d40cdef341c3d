''' <summary>
''' A popup form for ticket settings. It chooses which tickets open automatically when a message
''' arrives, whether idle ticket windows close themselves and after how many minutes, and whether
''' email replies use Improve Reply. It also holds an availability status menu and a sign-out or
''' login link. Load fills the dropdowns with defaults, then overlays the values saved through
''' TicketConfigHelper, reflects the DCLIENT status, applies theme and language, and installs
''' blockers that keep locked dropdowns shut. Closing on deactivation, lost focus, Escape, the close
''' label or the sign-out link all go through CloseMe, which saves the controls first and then
''' unsubscribes the theme event that Load subscribed.
''' </summary>
Public Class TicketSettings

    ''' <summary>
    ''' Subclasses the window of a Roundedcombobox's inner ComboBox and drops the messages that
    ''' would open it while the owner's ComboBoxEnabled is False. The combo then stays visible but
    ''' cannot be dropped down by mouse, F4 or Down/Alt+Down.
    ''' </summary>
    Private Class LockedDropdownBlocker
        Inherits NativeWindow

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONDBLCLK As Integer = &H203
        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const VK_F4 As Integer = &H73
        Private Const VK_DOWN As Integer = &H28

        ''' <summary>
        ''' Exposed so AttachLockedDropdownBlocker can tell whether this inner ComboBox already has
        ''' a blocker.
        ''' </summary>
        Public ReadOnly Target As Control

        Private ReadOnly _owner As Common.Roundedcombobox

        Public Sub New(owner As Common.Roundedcombobox)
            _owner = owner
            Target = owner.CBox

            ' If the handle already exists, attach now. Otherwise the HandleCreated handler
            ' attaches once the window is made.
            If Target.IsHandleCreated Then
                AssignHandle(Target.Handle)
            End If

            ' A recreated handle is a new window, so it is reattached on each creation and
            ' released on each destruction to avoid holding a dead handle.
            AddHandler Target.HandleCreated, AddressOf OnHandleCreated
            AddHandler Target.HandleDestroyed, AddressOf OnHandleDestroyed
        End Sub

        Private Sub OnHandleCreated(sender As Object, e As EventArgs)
            If Target IsNot Nothing AndAlso Target.IsHandleCreated Then
                AssignHandle(Target.Handle)
            End If
        End Sub

        Private Sub OnHandleDestroyed(sender As Object, e As EventArgs)
            ReleaseHandle()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' Returning without calling the base WndProc discards the message. All other messages,
            ' including other keys, mouse moves and painting, pass through unchanged.
            If _owner IsNot Nothing AndAlso Not _owner.ComboBoxEnabled AndAlso
               (m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK OrElse
                ((m.Msg = WM_KEYDOWN OrElse m.Msg = WM_SYSKEYDOWN) AndAlso
                 (m.WParam.ToInt32() = VK_F4 OrElse m.WParam.ToInt32() = VK_DOWN))) Then
                Return
            End If

            MyBase.WndProc(m)
        End Sub
    End Class

    ''' <summary>
    ''' One blocker per inner ComboBox. The list keeps them referenced for the form's lifetime.
    ''' </summary>
    Private ReadOnly _lockedDropdownBlockers As New List(Of LockedDropdownBlocker)

    Public Sub New()
        InitializeComponent()

        DoubleBuffered = True
        Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

        ' Height is fixed in code after the designer's InitializeComponent values.
        cboTicketNotification.Height = 24
        cboAutoCloseTime.Height = 24
    End Sub

    ''' <summary>
    ''' Order matters here. The item lists must exist before LoadSettings selects saved values.
    ''' SetSignoutLinkText follows ChangeLanguage, which always writes "Signout". Layout runs after
    ''' translated text has changed the checkbox width.
    ''' </summary>
    Private Sub TicketSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            AddHandler Common.Template.OnThemeChange, AddressOf OnThemeChange
            ' Prefixes the designer title with the user's name. ChangeLanguage replaces this with
            ' a translated title when languages exist.
            lblGeneralTitle.Text = String.Format("{0} - {1}", ModCommon.DCLIENT.DisplayName, lblGeneralTitle.Text)
            lblUserProfile.Image = Common.Modcommon.CropToCircle(ModCommon.GetUserPhoto(ModCommon.DCLIENT.UserID, ModCommon.DCLIENT.DisplayName), 12)
            ' KeyPreview lets Escape reach TicketSettings_KeyDown even while a child control has
            ' focus.
            KeyPreview = True

            LoadTicketCloseTime()
            LoadTicketNotification()
            LoadSettings()
            ChangeAppearStatus()
            SetTemplateColor()
            ChangeLanguage()
            SetSignoutLinkText()
            LayoutAutoCloseRow()
            AttachLockedDropdownBlocker(cboTicketNotification)
            AttachLockedDropdownBlocker(cboAutoCloseTime)
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chains the auto-close row from the autosized checkbox. Then it widens the notification combo
    ''' so both combos share a right edge, for example a notification Left of 20 and an auto-close
    ''' Right of 300 give a width of 280.
    ''' </summary>
    Private Sub LayoutAutoCloseRow()
        Try
            chkAutoClose.AutoSize = True
            ' Forces layout so chkAutoClose.Right reflects its autosized width before positions
            ' are computed from it.
            chkAutoClose.PerformLayout()
            PerformLayout()

            cboAutoCloseTime.Left = chkAutoClose.Right + 2
            lblIdlemin.Left = cboAutoCloseTime.Right + 2

            Dim widthAtRight As Integer = cboAutoCloseTime.Right - cboTicketNotification.Left
            ' A non-positive width, where the auto-close combo ends left of the notification
            ' combo, is ignored.
            If widthAtRight > 0 Then
                cboTicketNotification.Width = widthAtRight
            End If

            ' The Improve Reply checkbox is aligned with the auto-close checkbox and placed 14
            ' pixels below it.
            chkImproveReply.AutoSize = True
            chkImproveReply.Left = chkAutoClose.Left
            chkImproveReply.Top = chkAutoClose.Bottom + 14
            chkImproveReply.PerformLayout()
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only switches the link to login mode when no token is stored. Otherwise the text left by the
    ''' designer or ChangeLanguage stays.
    ''' </summary>
    Private Sub SetSignoutLinkText()
        Try
            ' Update link text based on authentication state
            If String.IsNullOrEmpty(DeskActions.GetFromRegistry(RegistryKeyword.TOKEN, String.Empty)) Then
                lnkSignout.Text = ModCommon.ChangeLanguageForText("Login as Operator")
            End If
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, designer texts and the title built in Load remain
            ' untranslated.
            If DeskModule.PLUGIN_HOST.LanguageCount = 0 Then
                Exit Sub
            End If

            lnkSignout.Text = ModCommon.ChangeLanguageForText("Signout")
            lblGeneralTitle.Text = String.Format("{0} - {1}", ModCommon.DCLIENT.DisplayName, ModCommon.ChangeLanguageForText("Ticket Settings"))
            Label1.Text = ModCommon.ChangeLanguageForText("Auto Open Ticket on receiving message for")
            chkAutoClose.Text = ModCommon.ChangeLanguageForText("Auto Close the ticket window, If inactive for")
            chkImproveReply.Text = ModCommon.ChangeLanguageForText("Use Improve Reply for Email Reply")
            lblIdlemin.Text = ModCommon.ChangeLanguageForText("minutes")
            tsmAvailable.Text = ModCommon.ChangeLanguageForText("Available")
            tsmNotAvailable.Text = ModCommon.ChangeLanguageForText("Not Available")
            tsmAppearOfflineAlways.Text = ModCommon.ChangeLanguageForText("Appear Offline Always")
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ResumeLayout sits outside the Try, so layout resumes even when a colour step fails and is
    ''' logged.
    ''' </summary>
    Private Sub SetTemplateColor()
        Try
            SuspendLayout()

            Dim isDark As Boolean = Common.Template.IS_DARK_THEME

            BackColor = Common.Template.CONTROL_BG_COLOR
            ' The dark theme reuses the control colour for the top panel. The light theme uses a
            ' fixed pale shade.
            pnlTop.BackColor = If(isDark, Common.Template.CONTROL_BG_COLOR, Common.Modcommon.ToColor("#F8FAFC"))

            pnlMain.BackColor = Common.Template.BACKGROUND_COLOR

            ' BOTTOM PANEL
            pnlBottom.BackColor = If(isDark, Common.Template.CONTROL_BG_COLOR, Common.Modcommon.ToColor("#F8F9FA"))


            ' Labels copy their panel's colour so they blend into it rather than using the form
            ' background.
            lblGeneralTitle.BackColor = pnlTop.BackColor
            lblGeneralTitle.ForeColor = Common.Template.FORE_COLOR
            lblUserProfile.BackColor = pnlTop.BackColor
            lblClose.BackColor = pnlTop.BackColor

            Label1.BackColor = Common.Template.BACKGROUND_COLOR
            Label1.ForeColor = Common.Template.FORE_COLOR

            chkAutoClose.BackColor = Common.Template.BACKGROUND_COLOR
            chkAutoClose.ForeColor = Common.Template.FORE_COLOR

            chkImproveReply.BackColor = Common.Template.BACKGROUND_COLOR
            chkImproveReply.ForeColor = Common.Template.FORE_COLOR

            lblIdlemin.ForeColor = Common.Template.FORE_COLOR
            lblIdlemin.BackColor = Common.Template.BACKGROUND_COLOR

            lblStatusImg.BackColor = pnlBottom.BackColor
            lnkStatus.BackColor = pnlBottom.BackColor
            lnkStatus.LinkColor = Common.Template.FORE_COLOR
            ' Setting ActiveLinkColor equal to LinkColor keeps the link from changing colour while
            ' it is clicked.
            lnkStatus.ActiveLinkColor = lnkStatus.LinkColor

            lnkSignout.BackColor = pnlBottom.BackColor
            lnkSignout.LinkColor = Common.Template.ROW_GROUP_FORE_COLOR
            lnkSignout.ActiveLinkColor = Common.Template.ROW_GROUP_FORE_COLOR

            ThemeCombo(cboTicketNotification, isDark)
            ThemeCombo(cboAutoCloseTime, isDark)

            SetCloseImage()
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Only the dark theme gets custom drawing, and the light theme returns before touching the
    ''' combo. Each handler is removed before it is added, so repeated theme changes never attach it
    ''' twice.
    ''' </summary>
    Private Sub ThemeCombo(cbo As Common.Roundedcombobox, isDark As Boolean)
        Try
            If Not isDark Then Return
            If cbo Is Nothing OrElse cbo.CBox Is Nothing Then Return

            ' Hook into the existing inner RoundedPanel so it repaints its border
            Dim innerPanel As Common.RoundedPanel = Nothing
            ' The first child control is expected to be the RoundedPanel. TryCast yields Nothing
            ' for anything else, and then the border hook is skipped.
            If cbo.Controls.Count > 0 Then
                innerPanel = TryCast(cbo.Controls(0), Common.RoundedPanel)
            End If
            If innerPanel IsNot Nothing Then
                RemoveHandler innerPanel.Paint, AddressOf DarkPnl_AfterPaint
                AddHandler innerPanel.Paint, AddressOf DarkPnl_AfterPaint
            End If

            ' OwnerDrawFixed makes the ComboBox raise DrawItem, which DarkCombo_DrawItem handles.
            cbo.CBox.DrawMode = DrawMode.OwnerDrawFixed
            RemoveHandler cbo.CBox.DrawItem, AddressOf DarkCombo_DrawItem
            AddHandler cbo.CBox.DrawItem, AddressOf DarkCombo_DrawItem
            RemoveHandler cbo.CBox.SizeChanged, AddressOf DarkCombo_SizeChanged
            AddHandler cbo.CBox.SizeChanged, AddressOf DarkCombo_SizeChanged
            ApplyCBoxInsetRegion(cbo.CBox)

            If innerPanel IsNot Nothing Then innerPanel.Invalidate()
            cbo.Invalidate()
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paint handler that redraws the panel's bottom border: two bottom-corner arcs and a straight
    ''' line between them. With radius 4 on a 100x24 panel, w=99, h=23 and d=8, arcs sit at (91,15)
    ''' and (0,15), and the line runs from (4,23) to (95,23).
    ''' </summary>
    Private Sub DarkPnl_AfterPaint(sender As Object, e As PaintEventArgs)
        Try
            Dim pnl = TryCast(sender, Common.RoundedPanel)
            If pnl Is Nothing Then Return
            Dim r = pnl.CornerRadius
            Dim d = r * 2
            Dim w = pnl.Width - 1
            Dim h = pnl.Height - 1
            If w <= d OrElse h <= d Then Return  ' guard against negative arc dimensions
            ' Antialiasing smooths the arcs. It is turned off again before the straight line so
            ' that one-pixel line stays crisp.
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using p As New Pen(pnl.BorderColor, 1.0F)
                p.Alignment = Drawing2D.PenAlignment.Inset
                Using gp As New Drawing2D.GraphicsPath()
                    gp.AddArc(w - d, h - d, d, d, 0, 90)
                    gp.AddArc(0, h - d, d, d, 90, 90)
                    e.Graphics.DrawPath(p, gp)
                End Using
            End Using
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
            Using p As New Pen(pnl.BorderColor, 1.0F)
                e.Graphics.DrawLine(p, r, h, w - r, h)
            End Using
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reapplies the clip region whenever the inner ComboBox is resized, because the region is
    ''' built from its current size.
    ''' </summary>
    Private Sub DarkCombo_SizeChanged(sender As Object, e As EventArgs)
        Try
            Dim cb = TryCast(sender, ComboBox)
            If cb IsNot Nothing Then ApplyCBoxInsetRegion(cb)
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clips the ComboBox to a rectangle that trims one pixel from the left, right and top and
    ''' three from the bottom, for example 120x24 gives (1,1,118,20). Sizes of width 2 or less, or
    ''' height 5 or less, are skipped so the rectangle is never empty or negative.
    ''' </summary>
    Private Sub ApplyCBoxInsetRegion(cb As ComboBox)
        Try
            If cb Is Nothing Then Return
            If cb.Width <= 2 OrElse cb.Height <= 5 Then Return
            Dim gp = New Drawing2D.GraphicsPath()
            gp.AddRectangle(New Rectangle(1, 1, cb.Width - 2, cb.Height - 4))
            cb.Region = New Region(gp)
            gp.Dispose()
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws both the dropdown rows and the closed selection box. An index of -1, meaning no item,
    ''' draws an empty box.
    ''' </summary>
    Private Sub DarkCombo_DrawItem(sender As Object, e As DrawItemEventArgs)
        Try
            Dim cb = TryCast(sender, ComboBox)
            If cb Is Nothing Then Return

            Dim itemText = String.Empty
            If e.Index >= 0 AndAlso cb.Items IsNot Nothing AndAlso e.Index < cb.Items.Count Then
                itemText = If(cb.Items(e.Index)?.ToString(), String.Empty)
            End If

            ' ComboBoxEdit = rendering the closed selected-box (no highlight wanted there)
            Dim isDropdownItem As Boolean = (e.State And DrawItemState.ComboBoxEdit) = 0
            Dim bgColor = cb.BackColor
            Dim fgColor = cb.ForeColor
            ' Only a selected row in the open list gets the highlight colour. The closed box keeps
            ' the combo's own colours.
            If isDropdownItem AndAlso (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                bgColor = Common.Modcommon.ToColor("#363941")
                fgColor = Color.White
            End If

            ' Filling the whole bounds first clears whatever was drawn there before the text is
            ' drawn.
            Using backBrush As New SolidBrush(bgColor)
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using

            ' NoPrefix keeps the "&" in item text such as "My Tickets & Unassigned Tickets" from
            ' being treated as a mnemonic marker.
            TextRenderer.DrawText(
                e.Graphics,
                itemText,
                e.Font,
                e.Bounds,
                fgColor,
                TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Skips a combo whose inner ComboBox already has a blocker, so calling this twice does not
    ''' subclass the same window twice.
    ''' </summary>
    Private Sub AttachLockedDropdownBlocker(cbo As Common.Roundedcombobox)
        If cbo Is Nothing OrElse cbo.CBox Is Nothing Then Exit Sub

        For Each existing As LockedDropdownBlocker In _lockedDropdownBlockers
            If existing.Target Is cbo.CBox Then Exit Sub
        Next

        _lockedDropdownBlockers.Add(New LockedDropdownBlocker(cbo))
    End Sub

    ''' <summary>
    ''' Authenticated with neither flag shows Available. Appear-offline-always takes priority over
    ''' not-available. Unauthenticated shows Offline. Load uses the False default, so opening the
    ''' form sends no status.
    ''' </summary>
    Private Sub ChangeAppearStatus(Optional sendAppearStatus As Boolean = False)
        Try
            If ModCommon.DCLIENT.Authenticated Then
                If Not ModCommon.DCLIENT.IsNotAvailable AndAlso Not ModCommon.DCLIENT.IsAppearOfflineAlways Then
                    ChangeToAvailable(ModCommon.ChangeLanguageForText(tsmAvailable.Text), sendAppearStatus)
                Else
                    If ModCommon.DCLIENT.IsAppearOfflineAlways Then
                        ChangeToNotAvailable(ModCommon.ChangeLanguageForText(tsmAppearOfflineAlways.Text), sendAppearStatus)
                    Else
                        ChangeToNotAvailable(ModCommon.ChangeLanguageForText(tsmNotAvailable.Text), sendAppearStatus)
                    End If
                End If
            Else
                ChangeToNotAvailable(ModCommon.ChangeLanguageForText("Offline"), sendAppearStatus)
            End If
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Items are added in a fixed order with translated text. The default is chosen by English key
    ''' and translated the same way, so it matches an item's text.
    ''' </summary>
    Private Sub LoadTicketNotification()
        Try
            cboTicketNotification.CBox.Items.Clear()
            cboTicketNotification.CBox.Items.Add(ModCommon.ChangeLanguageForText("My Tickets"))
            cboTicketNotification.CBox.Items.Add(ModCommon.ChangeLanguageForText("My Chat Tickets Only"))
            cboTicketNotification.CBox.Items.Add(ModCommon.ChangeLanguageForText("My Tickets & Unassigned Tickets"))
            cboTicketNotification.CBox.Items.Add(ModCommon.ChangeLanguageForText("My Chat Tickets & Unassigned Chat Tickets"))
            cboTicketNotification.CBox.Items.Add(ModCommon.ChangeLanguageForText("All Tickets"))

            Dim [select] As String = "My Tickets & Unassigned Tickets"
            If ModCommon.DCLIENT.IsContactUser Then
                [select] = "All Tickets"
            End If

            cboTicketNotification.CBox.Text = ModCommon.ChangeLanguageForText([select])
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A missing config leaves the defaults from the two Load* list builders. Codes "TU" and any
    ''' unknown code fall back to "My Tickets &amp; Unassigned Tickets".
    ''' </summary>
    Private Sub LoadSettings()
        Try
            Dim config As TicketConfig = TicketConfigHelper.Load()
            If config Is Nothing Then Exit Sub

            chkAutoClose.Checked = config.IsAutoClose
            chkImproveReply.Checked = config.IsImproveReplyForEmail

            ' An empty saved value leaves the index-0 default of "5" selected.
            If Not String.IsNullOrEmpty(config.AutoCloseMinutes) Then
                cboAutoCloseTime.CBox.Text = config.AutoCloseMinutes
            End If

            Dim referKey As String
            Select Case config.NotificationType
                Case "MT"
                    referKey = "My Tickets"
                Case "MC"
                    referKey = "My Chat Tickets Only"
                Case "CU"
                    referKey = "My Chat Tickets & Unassigned Chat Tickets"
                Case "AL"
                    referKey = "All Tickets"
                Case Else
                    referKey = "My Tickets & Unassigned Tickets"
            End Select

            cboTicketNotification.CBox.Text = ModCommon.ChangeLanguageForText(referKey)
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the existing config before changing it, so fields not edited here, such as
    ''' AppearOfflineAlways, are kept on save.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim config As TicketConfig = TicketConfigHelper.Load()
            If config Is Nothing Then config = New TicketConfig

            config.IsAutoClose = chkAutoClose.Checked
            config.IsImproveReplyForEmail = chkImproveReply.Checked
            ' Also updates the live client flag so the change applies without rereading config.
            ModCommon.DCLIENT.IsImproveReplyForEmail = chkImproveReply.Checked

            ' The combo text is stored as is, without checking that it is one of the listed minute
            ' values.
            config.AutoCloseMinutes = cboAutoCloseTime.CBox.Text

            Dim ntype As String = "TU"
            ' Maps the translated text back to English and title-cases it before matching, for
            ' example "My Chat Tickets Only" becomes "MC". Any text that matches nothing is stored
            ' as "TU".
            Select Case System.Globalization.CultureInfo.InvariantCulture.TextInfo.
                          ToTitleCase(ModCommon.ChangeEnglishText(cboTicketNotification.CBox.Text))
                Case "My Tickets"
                    ntype = "MT"
                Case "My Chat Tickets Only"
                    ntype = "MC"
                Case "My Chat Tickets & Unassigned Chat Tickets"
                    ntype = "CU"
                Case "All Tickets"
                    ntype = "AL"
                Case Else
                    ntype = "TU"
            End Select
            config.NotificationType = ntype

            TicketConfigHelper.Save(config)
            ' Runs after saving so the client reinitialises from the settings just written.
            ModCommon.DCLIENT.InitTicketNotification()
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Four fixed minute choices with the first preselected. There is no Try here, so failures
    ''' surface in the Load handler's catch.
    ''' </summary>
    Private Sub LoadTicketCloseTime()
        cboAutoCloseTime.CBox.Items.Clear()
        cboAutoCloseTime.CBox.Items.Add("5")
        cboAutoCloseTime.CBox.Items.Add("10")
        cboAutoCloseTime.CBox.Items.Add("15")
        cboAutoCloseTime.CBox.Items.Add("20")
        cboAutoCloseTime.CBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Saves before closing, so each close path persists the current controls. Unsubscribing keeps
    ''' later theme changes from calling into a closed form.
    ''' </summary>
    Public Sub CloseMe()
        Try
            SaveSettings()

            RemoveHandler Common.Template.OnThemeChange, AddressOf OnThemeChange
            Me.Close()
            Me.Dispose(True)
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking outside the popup deactivates it, which closes it and saves.
    ''' </summary>
    Private Sub TicketSettings_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus, Me.Deactivate
        CloseMe()
    End Sub

    Private Sub TicketSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    CloseMe()
            End Select
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        CloseMe()
    End Sub

    ''' <summary>
    ''' The status menu opens only for an authenticated client, offset to appear just below the
    ''' link.
    ''' </summary>
    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatusImg.Click, lnkStatus.Click
        If ModCommon.DCLIENT.Authenticated Then
            cmsStatus.Show(lnkStatus, New Point(-12, 24))
        End If
    End Sub

    Private Sub UnCheckMenus()
        tsmAvailable.Checked = False
        tsmNotAvailable.Checked = False
        tsmAppearOfflineAlways.Checked = False
    End Sub

    ''' <summary>
    ''' SaveAppearOfflineAlways(False) also clears IsNotAvailable, so the client is fully available
    ''' before "1" is sent.
    ''' </summary>
    Private Sub tsmAvailable_Click(sender As Object, e As EventArgs) Handles tsmAvailable.Click
        SaveAppearOfflineAlways(False)
        ChangeToAvailable(tsmAvailable.Text)
    End Sub

    Private Sub ChangeToAvailable(status As String, Optional sendAppearStatus As Boolean = True)
        Try
            UnCheckMenus()
            tsmAvailable.Checked = True
            SetStatusText(status)
            SetStatusImage(My.Resources.Resources.online)
            If sendAppearStatus Then
                DeskActions.SendAppearOffline("1")
            End If
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub tsmNotAvailable_Click(sender As Object, e As EventArgs) Handles tsmNotAvailable.Click
        SaveAppearOfflineAlways(False)
        ' Must follow SaveAppearOfflineAlways, which resets IsNotAvailable to False.
        ModCommon.DCLIENT.IsNotAvailable = True
        ChangeToNotAvailable(tsmNotAvailable.Text)
    End Sub

    Private Sub tsmAppearOfflineAlways_Click(sender As Object, e As EventArgs) Handles tsmAppearOfflineAlways.Click
        SaveAppearOfflineAlways(True)
        ChangeToNotAvailable(tsmAppearOfflineAlways.Text)
    End Sub

    ''' <summary>
    ''' The checked item and icon come from the client's IsAppearOfflineAlways flag, not from the
    ''' caller. This is why the menu handlers update that flag first. The sent value is "A1" for
    ''' always offline and "A" otherwise.
    ''' </summary>
    Private Sub ChangeToNotAvailable(status As String, Optional sendAppearStatus As Boolean = True)
        Try
            UnCheckMenus()
            If ModCommon.DCLIENT.IsAppearOfflineAlways Then
                tsmAppearOfflineAlways.Checked = True
                SetStatusImage(My.Resources.Resources.offline)
            Else
                tsmNotAvailable.Checked = True
                SetStatusImage(My.Resources.Resources.offline_outline)
            End If
            SetStatusText(status)
            If sendAppearStatus Then
                DeskActions.SendAppearOffline(CStr(IIf(ModCommon.DCLIENT.IsAppearOfflineAlways, "A1", "A")))
            End If
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub SetStatusText(msg As String)
        lnkStatus.Text = msg
    End Sub

    Private Sub SetStatusImage(img As Image)
        lblStatusImg.Image = img
    End Sub

    ''' <summary>
    ''' Persists the flag, mirrors it into the client, and clears IsNotAvailable in the same step.
    ''' </summary>
    Private Sub SaveAppearOfflineAlways(val As Boolean)
        Try
            Dim config As TicketConfig = TicketConfigHelper.Load()
            If config Is Nothing Then config = New TicketConfig

            config.AppearOfflineAlways = val
            TicketConfigHelper.Save(config)

            ModCommon.DCLIENT.IsAppearOfflineAlways = val
            ModCommon.DCLIENT.IsNotAvailable = False
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub lnkSignout_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSignout.LinkClicked
        Try
            ' The link's mode is read from its current text, which SetSignoutLinkText sets to
            ' translated "Login as Operator" when no token is stored.
            If lnkSignout.Text = ModCommon.ChangeLanguageForText("Login as Operator") Then
                ' Handle login as operator
                ModCommon.DCLIENT.RaiseClientSignin()
                CloseMe()
            Else
                ' Handle signout
                If ModCommon.DCLIENT Is Nothing Then Exit Sub
                ' Settings are saved and the form closed before Signout runs.
                CloseMe()
                ModCommon.DCLIENT.Signout()
            End If
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub chkAutoClose_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoClose.CheckedChanged
        Try
            ' The auto-close combo is enabled only while the checkbox is ticked.
            ' LockedDropdownBlocker reads this flag to keep the combo shut.
            cboAutoCloseTime.ComboBoxEnabled = chkAutoClose.Checked
        Catch ex As Exception
            Common.func.LogData(ex)
        End Try
    End Sub

    Private Sub lblClose_MouseHover(sender As Object, e As EventArgs) Handles lblClose.MouseHover
        lblClose.Image = My.Resources.closegc1
    End Sub

    ''' <summary>
    ''' Restores the image set by SetCloseImage after the hover image.
    ''' </summary>
    Private Sub lblClose_MouseLeave(sender As Object, e As EventArgs) Handles lblClose.MouseLeave
        SetCloseImage()
    End Sub

    ''' <summary>
    ''' Also called from SetTemplateColor, so the close image is refreshed on every theme change.
    ''' GetResourceImage is given both the normal and the dark image.
    ''' </summary>
    Private Sub SetCloseImage()
        lblClose.Image = Common.Func.GetResourceImage(My.Resources.closegc, My.Resources.close_dark)
    End Sub

End Class
