' Shows a popup form that stacks one ReminderItem control per incoming reminder in pnlMain. The
' form sizes itself to fit those items and places itself at coordinates read from the registry.
' Reminders arrive through EventHandlers.NewReminder, which is subscribed on Load and unsubscribed
' on FormClosed. Each item raises close, snooze-menu and task-status events; the form answers them
' with the shared cmsSnooze and cmsTaskStatus menus, whose Tag carries the target reminder key or
' the word "All". Dismiss All and Snooze All group the items by reminder type, send bulk updates,
' empty the panel and close the form, and a 5-second timer polls items while any notification is
' showing.
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports BELREDOR.Leave.Admin
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin.frmBorder
Public Class ReminderNotification
    ''' <summary>
    ''' Win32 flag values kept alongside the ShowWindow and SetWindowPos declarations below.
    ''' </summary>
    Protected Const HWND_TOPMOST As Integer = -1,
               SWP_NOACTIVATE As Integer = &H10,
               SW_SHOWNOACTIVATE As Integer = 4

    ''' <summary>
    ''' Created by StartNotificationTimer and set back to Nothing by StopNotificationTimer; a
    ''' Nothing or disabled timer means no polling is running.
    ''' </summary>
    Friend _notificationTimer As Timer
    ''' <summary>
    ''' Reminder type of the item whose snooze menu was opened last, or -1 when the menu was opened
    ''' for "All"; tsmSnooze_Click reads it for a single-item snooze.
    ''' </summary>
    Private _reminderType As Int16
    ''' <summary>
    ''' Attached once by InitSlimScrollBar and detached in FormClosed.
    ''' </summary>
    Private _slimScrollMain As SlimGridScrollBar

    Protected Declare Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, flags As Integer) As Boolean
    Protected Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As Integer, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInt32) As Boolean
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.DoubleBuffered = True
        ' Applies double buffering to the child controls as well as the form, so stacking and
        ' removing items redraws without flicker.
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Me.ShowInTaskbar = True
        ' Places the form at the saved registry location before it is first shown.
        Call SetPosition(True)

    End Sub
    ''' <summary>
    ''' Handlers are added only after the title and scrollbar are set up, so no reminder is added to
    ''' a half-initialised form; reminders raised before Load are not received here.
    ''' </summary>
    Private Sub ReminderNotification_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Call HideMinMaxButton()
            lblTitle.Text = String.Format("{0} {1}", PRODUCT_NAME, ChangeLanguageForText("Reminders"))
            Call InitSlimScrollBar()
            Call AddHandlers()
            Call ChangeLanguage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AddHandlers()
        Try
            ' NewReminder is a shared event, so RemoveHandlers runs on FormClosed; otherwise the
            ' closed form would keep receiving reminders.
            AddHandler EventHandlers.NewReminder, AddressOf OnNewReminder
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.NewReminder, AddressOf OnNewReminder
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the designer texts are kept.
            If PHost.LanguageCount = 0 Then Return
            Me.Text = ChangeLanguageForText("Output Messenger Reminders")
            lblDismissAll.Text = ChangeLanguageForText("Dismiss All")
            tsmSnooze10mins.Text = ChangeLanguageForText("Snooze for 10 mins")
            tsmSnooze5mins.Text = ChangeLanguageForText("Snooze for 5 mins")
            tsmSnooze15mins.Text = ChangeLanguageForText("Snooze for 15 mins")
            tsmSnooze30mins.Text = ChangeLanguageForText("Snooze for 30 mins")
            tsmSnooze1hr.Text = ChangeLanguageForText("Snooze for 1 hour")
            tsmSnooze3hrs.Text = ChangeLanguageForText("Snooze for 3 hours")
            tsmSnooze6hrs.Text = ChangeLanguageForText("Snooze for 6 hours")
            tsmSnooze1day.Text = ChangeLanguageForText("Snooze for 1 day")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces any existing item with the same key, adds the new item, resizes the form, restores
    ''' it if minimized and starts polling. Passing True means the removal skips the resize, because
    ''' ResetHeight runs below once the new item is in place.
    ''' </summary>
    Private Sub OnNewReminder(reminder As Reminder)
        Try

            'Remove notification of reminder if already exists (in case of repeated reminder notification and snooze state changed in another app instance)
            Call RemoveOldReminderIfExists(reminder.Key, True)

            Dim ri = New ReminderItem(reminder)
            ri.Dock = DockStyle.Top
            ' Count is read before the Add, so with two items already present the new item gets
            ' TabIndex 3.
            ri.TabIndex = pnlMain.Controls.Count + 1
            AddHandler ri.OnItemClosed, AddressOf OnReminderClosed
            AddHandler ri.OnSnoozeShow, AddressOf OnSnoozeShow
            AddHandler ri.OnTaskStatus, AddressOf OnTaskStatus
            pnlMain.Controls.Add(ri)
            ' Items are Top-docked, so z-order decides their vertical order; SendToBack fixes
            ' where the new item lands in the stack.
            ri.SendToBack()
            Call ResetHeight()

            If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal

            ' Returns at once if the timer is already running, so repeated reminders never create
            ' a second timer.
            Call StartNotificationTimer()
            pnlMain.ScrollControlIntoView(ri)
            Call ToggleDismissAll()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Closes only the first item whose key matches and returns, so one key closes at most one
    ''' item. closeMeOnly is passed through to ReminderItem.CloseMe.
    ''' </summary>
    Public Sub RemoveOldReminderIfExists(reminderKey As String, Optional ByVal closeMeOnly As Boolean = False)
        Try
            Dim typ = GetType(ReminderItem)

            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    Dim reminderItem = DirectCast(DirectCast(c, Object), ReminderItem)
                    If reminderItem.ReminderKey = reminderKey Then
                        reminderItem.CloseMe(closeMeOnly)
                        Return
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the Dismiss All, Snooze All arrow and gap labels only when two or more items exist;
    ''' with a single item all three are hidden.
    ''' </summary>
    Private Sub ToggleDismissAll()
        Try
            Dim typ = GetType(ReminderItem)
            Dim count As Int16

            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    count += 1
                End If
            Next

            lblDismissAll.Visible = (count > 1)
            lblSnoozeAllArrow.Visible = lblDismissAll.Visible
            lblDismissGap.Visible = lblDismissAll.Visible
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unhooks the item's three events before removing and disposing it, so the disposed item holds
    ''' no delegates back to this form. With closeMeOnly True the resize is skipped.
    ''' DisposeReminderItems relies on this: otherwise ResetHeight would close the form as soon as
    ''' the panel became empty, in the middle of its loop.
    ''' </summary>
    Private Sub OnReminderClosed(item As ReminderItem, closeMeOnly As Boolean)
        Try

            Dim key = item.ReminderKey
            Dim remType = item.ReminderType
            RemoveHandler item.OnItemClosed, AddressOf OnReminderClosed
            RemoveHandler item.OnSnoozeShow, AddressOf OnSnoozeShow
            RemoveHandler item.OnTaskStatus, AddressOf OnTaskStatus
            pnlMain.Controls.Remove(item)
            item.Dispose()

            If closeMeOnly Then Return

            Call ResetHeight()
            Call ToggleDismissAll()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by every item and by the Snooze All arrow. The menu Tag records which key the chosen
    ''' option applies to. Only the 10, 15 and 30 minute presets get a check mark; any other value,
    ''' such as 0 for "All", leaves all three unchecked after ResetSnoozeMenus.
    ''' </summary>
    Private Sub OnSnoozeShow(ByVal key As String, snoozeMin As Int16, reminderType As Int16, sender As Object, e As MouseEventArgs)
        Try
            Call ResetSnoozeMenus()
            Dim c = DirectCast(sender, Control)
            cmsSnooze.Tag = key
            cmsSnooze.Show(DirectCast(sender, Control), e.X, e.Y)
            _reminderType = reminderType
            Select Case snoozeMin
                Case 10
                    tsmSnooze10mins.Checked = True
                Case 15
                    tsmSnooze15mins.Checked = True
                Case 30
                    tsmSnooze30mins.Checked = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The key stored in the menu Tag is read later by tsmClosedStatus_Click.
    ''' </summary>
    Private Sub OnTaskStatus(ByVal key As String, sender As Object, e As MouseEventArgs)
        Try
            Dim c = DirectCast(sender, Control)
            cmsTaskStatus.Tag = key
            cmsTaskStatus.Show(DirectCast(sender, Control), e.X, e.Y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An empty panel closes the form. Otherwise the height is the sum of the ReminderItem heights
    ''' plus the title bar plus 2. For example, three 60-pixel items under a 30-pixel title bar give
    ''' 212. The position is then reapplied so the form stays anchored after its size changes.
    ''' </summary>
    Private Sub ResetHeight()
        Try
            If pnlMain.Controls.Count = 0 Then
                Call CloseMe()
                Return
            End If

            Dim screenRectangle = RectangleToScreen(Me.ClientRectangle),
                titleHeight = screenRectangle.Top - Top

            Dim ht = 0, typ = GetType(ReminderItem)
            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    ht += c.Height
                End If
            Next

            Me.Height = ht + pnlTitlebar.Height + 2

            Call SetPosition(False)
            Call UpdateTitle()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads both coordinates from the registry and hands them to SetWindowPosition. Any failure is
    ''' logged and the form keeps its current location.
    ''' </summary>
    Private Sub SetPosition(Optional ByVal resetShowInTaskbar As Boolean = True)
        Try
            Dim x = RegistryHelper.GetReminderNotificationLocationX(),
                y = RegistryHelper.GetReminderNotificationLocationY()

            Me.SetWindowPosition(x, y)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Counts every control in pnlMain. With three items the title reads "3 - " followed by the
    ''' translated caption.
    ''' </summary>
    Private Sub UpdateTitle()
        Try
            Me.Text = String.Format("{0} - " & ChangeLanguageForText("Output Messenger Reminders"), pnlMain.Controls.Count)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Close raises FormClosed first, which detaches the shared handler and the scrollbar before
    ''' the form is disposed.
    ''' </summary>
    Public Sub CloseMe()
        Me.Close()
        Me.Dispose()
    End Sub
    Private Sub ReminderNotification_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try

            RemoveHandlers()
            If _slimScrollMain IsNot Nothing Then _slimScrollMain.Detach()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub InitSlimScrollBar()
        Try
            ' The guard keeps a second scrollbar from being attached to pnlMain.
            If _slimScrollMain IsNot Nothing Then Return
            _slimScrollMain = New SlimGridScrollBar()
            _slimScrollMain.AutoHide = True
            _slimScrollMain.ThumbWidth = 4
            _slimScrollMain.AttachPanel(pnlMain)
        Catch ex As Exception
            Call LogData("InitSlimScrollBar", ex)
        End Try
    End Sub
    ''' <summary>
    ''' For each item this reports it as seen and queues it by reminder type; non-repeat meetings,
    ''' tasks and own tasks each go to their own list. It then clears all items, clears the local
    ''' snooze times, sends the three lists with the same fixed date and closes the form. Repeat
    ''' meetings are left out of meetingList.
    ''' </summary>
    Private Sub lblDisposeAll_Click(sender As Object, e As EventArgs) Handles lblDismissAll.Click
        Try

            Dim typ = GetType(ReminderItem)

            ' meeting
            Dim meetingList As New List(Of String)
            ' reminder of team/ot meeting reminder
            Dim attendee_meetingList As New List(Of String)
            ' meeting status change notification
            Dim meetingStatusList As New List(Of Long)

            Dim meetingBinList As New List(Of Long)
            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    ' Reset for each item. Arguments are evaluated left to right, so the second
                    ' format slot sees whatever value ToMeetingID leaves in rem_Id.
                    Dim rem_Id As Long = 0
                    Dim reminderItem = DirectCast(DirectCast(c, Object), ReminderItem)

                    'Tell the server that the reminder item has been seen by the user
                    ReminderActions.SendReminderSeenMessage(reminderItem.ReminderKey)

                    Select Case reminderItem.ReminderType
                        Case ModRemind.ReminderType.Meeting
                            If reminderItem.IsRepeat = False Then
                                meetingList.Add(String.Format("{0}||{1}", ToMeetingID(reminderItem.ReminderKey, rem_Id), rem_Id))
                            End If
                        Case ModRemind.ReminderType.Task
                            attendee_meetingList.Add(String.Format("{0}||{1}", ToMeetingID(reminderItem.ReminderKey, rem_Id), rem_Id))
                        Case ModRemind.ReminderType.OwnTask
                            meetingStatusList.Add(ToMeetingID(reminderItem.ReminderKey, rem_Id))
                    End Select

                    ' Items whose ReminderType equals 1 raise no dismiss notification.
                    If reminderItem.ReminderType <> 1 Then EventHandlers.RaiseDismissNotification(reminderItem.EventID, reminderItem.ReminderType, reminderItem.RemoteServerID)
                End If
            Next

            ' The items are removed before the form closes. Clear then drops any controls in the
            ' panel that are not ReminderItem controls.
            Call DisposeReminderItems()
            pnlMain.Controls.Clear()
            Dim omRepository As New OMRepository(OM_DB_PATH)
            omRepository.ClearAllReminderSnoozeTimes()

            'Snooze meeting
            If meetingList.Count > 0 Then Call New OTProjectTask().UpdateReminderTimeWithRemoteServer(OTDB, meetingList.ToArray(), New Date(1900, 1, 1), "mt")

            If attendee_meetingList.Count > 0 Then Call New OTProjectTask().UpdateReminderTimeWithRemoteServer(OTDB, attendee_meetingList.ToArray(), New Date(1900, 1, 1), String.Empty)

            'Snooze meeting status
            If meetingStatusList.Count > 0 Then Call New OTProjectTask().UpdateReminderTime(OTDB, meetingStatusList.ToArray(), New Date(1900, 1, 1), "ot", 0)

            Call CloseMe()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Either returns because a timer is already enabled, or creates a new timer that ticks every
    ''' 5000 ms (5 seconds) and calls ElapsedNotificationTimer.
    ''' </summary>
    Public Sub StartNotificationTimer()
        Try
            If _notificationTimer IsNot Nothing AndAlso _notificationTimer.Enabled Then Return

            _notificationTimer = New Timer()
            _notificationTimer.Enabled = True
            _notificationTimer.Interval = 5000
            AddHandler _notificationTimer.Tick, Sub() Call ElapsedNotificationTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Disables the timer and drops the reference, so the next StartNotificationTimer builds a new
    ''' one.
    ''' </summary>
    Public Sub StopNotificationTimer()
        Try
            If _notificationTimer Is Nothing Then Return
            _notificationTimer.Enabled = False
            _notificationTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Lets each item whose notification is showing update itself. When no item reports showing,
    ''' the timer stops until the next reminder restarts it.
    ''' </summary>
    Private Sub ElapsedNotificationTimer()
        Try

            Dim typ = GetType(ReminderItem), isAnyShowing As Boolean
            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    Dim reminderItem = DirectCast(DirectCast(c, Object), ReminderItem)
                    If reminderItem.IsNotificationShowing Then
                        reminderItem.CheckAndUpdateNotificationShowing()
                        isAnyShowing = True
                    End If
                End If
            Next

            If Not isAnyShowing Then Call StopNotificationTimer()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Walks backwards because OnReminderClosed removes each item from pnlMain.Controls; a forward
    ''' walk would skip the item that slides into the removed slot.
    ''' </summary>
    Private Sub DisposeReminderItems()
        For i = pnlMain.Controls.Count - 1 To 0 Step -1
            Dim item = TryCast(pnlMain.Controls(i), ReminderItem)
            If item IsNot Nothing Then Call OnReminderClosed(item, True)
        Next
    End Sub
    ''' <summary>
    ''' Only the three presets that OnSnoozeShow can check are cleared here.
    ''' </summary>
    Private Sub ResetSnoozeMenus()
        Try
            tsmSnooze10mins.Checked = False
            tsmSnooze15mins.Checked = False
            tsmSnooze30mins.Checked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Groups items the same way Dismiss All does, but here repeat meetings are included. Every
    ''' other type goes into keyList by its reminder key. One ReminderActions.SnoozeAll call carries
    ''' all four lists before the items are cleared and the form closes.
    ''' </summary>
    Private Sub SnoozeAll(soonzeTime As Date)
        Try

            Dim keyList As New List(Of String), typ = GetType(ReminderItem)

            ' meeting
            Dim meetingList As New List(Of String)
            ' reminder of team/ot meeting reminder
            Dim attendee_meetingList As New List(Of String)
            ' meeting status change notification
            Dim meetingStatusList As New List(Of Long)

            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    Dim rem_Id As Long = 0
                    Dim item = DirectCast(DirectCast(c, Object), ReminderItem)
                    Select Case item.ReminderType
                        Case ModRemind.ReminderType.Meeting
                            meetingList.Add(String.Format("{0}||{1}", ToMeetingID(item.ReminderKey, rem_Id), rem_Id))
                        Case ModRemind.ReminderType.Task
                            attendee_meetingList.Add(String.Format("{0}||{1}", ToMeetingID(item.ReminderKey, rem_Id), rem_Id))
                        Case ModRemind.ReminderType.OwnTask
                            meetingStatusList.Add(ToMeetingID(item.ReminderKey, rem_Id))
                        Case Else
                            keyList.Add(item.ReminderKey)
                    End Select
                End If
            Next

            ReminderActions.SnoozeAll(soonzeTime, keyList, meetingList, attendee_meetingList, meetingStatusList)

            Call DisposeReminderItems()
            pnlMain.Controls.Clear()
            Call CloseMe()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblSnoozeAllArrow_MouseDown(sender As Object, e As MouseEventArgs) Handles lblSnoozeAllArrow.MouseDown
        Try
            ' "All" tells tsmSnooze_Click to snooze every item. Minutes 0 leaves no preset
            ' checked, and type -1 fills _reminderType.
            OnSnoozeShow("All", 0, -1, sender, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The minute count comes from the clicked item's Tag. With Tag "15", the snooze time is Now
    ''' plus 15 minutes. If the Tag does not parse, snoozeMins stays 0 and the snooze time is Now.
    ''' The 1900 value set first is always overwritten.
    ''' </summary>
    Private Sub tsmSnooze_Click(sender As Object, e As EventArgs) Handles _
        tsmSnooze10mins.Click, tsmSnooze5mins.Click, tsmSnooze15mins.Click,
        tsmSnooze30mins.Click, tsmSnooze1hr.Click, tsmSnooze3hrs.Click, tsmSnooze6hrs.Click, tsmSnooze1day.Click
        Try

            Dim t = CType(sender, ToolStripMenuItem), snoozed = New Date(1900, 1, 1)
            Dim snoozeMins As Int16

            Int16.TryParse(t.Tag, snoozeMins)

            snoozed = DateAdd(DateInterval.Minute, snoozeMins, Now)

            ' The scheduler timer is started before the snooze is recorded.
            Call ReminderScheduler.StartTimer()

            If cmsSnooze.Tag = "All" Then
                Call SnoozeAll(snoozed)
            Else
                ' Saves the new time for that key with the type stored by OnSnoozeShow. The item
                ' is then removed with closeMeOnly False, so the form resizes, or closes if this
                ' was the last item.
                ReminderActions.UpdateSnoozeTime(cmsSnooze.Tag, snoozed, _reminderType)
                Call RemoveOldReminderIfExists(cmsSnooze.Tag)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the snooze minutes on the first item whose key matches and stops there.
    ''' </summary>
    Private Sub UpdateSnoozeMins(reminderKey As String, snoozeMins As Int16)
        Try
            Dim typ = GetType(ReminderItem)

            For Each c As Control In pnlMain.Controls
                If c.[GetType]().Equals(typ) Then
                    Dim reminderItem = DirectCast(DirectCast(c, Object), ReminderItem)
                    If reminderItem.ReminderKey = reminderKey Then
                        reminderItem.SetSnoozeMins(snoozeMins)
                        Return
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Updates the status for the key stored by OnTaskStatus, then removes that item. The form
    ''' resizes, or closes if no items remain.
    ''' </summary>
    Private Sub tsmClosedStatus_Click(sender As Object, e As EventArgs) Handles tsmClosedStatus.Click
        Try

            ReminderActions.UpdateTaskStatus(cmsTaskStatus.Tag)
            Call RemoveOldReminderIfExists(cmsTaskStatus.Tag)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ReminderNotification_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        Try
            ' Saves the right and bottom edges (Left plus Width, Top plus Height), not the
            ' top-left corner, whenever a move or resize ends.
            RegistryHelper.SetReminderNotificationLocationX(Me.Left + Me.Width)
            RegistryHelper.SetReminderNotificationLocationY(Me.Top + Me.Height)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
