' Drives the reminder day list of a plugin form: its context menus, keyboard shortcuts, past-row
' styling, theme colours, a fading label that covers the grid's scrollbar, and the refresh, sync
' and dismiss callbacks. Callbacks that may arrive off the UI thread are posted with BeginInvoke
' before they touch controls or reload events. The scrollbar cover keeps shared state in
' _scrollbarTimer, _scrollbarToggleValue and the visibility of lblHideScrollbar, which
' StartScrollbarTimer, ScrollbarTimerElapsed and EndScrollbarTimer advance together. Once a
' SlimGridScrollBar is attached, that cover path is bypassed. Almost every method catches its own
' exceptions and hands them to LogData rather than letting them reach the caller.
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO

Partial Public Class frmReminder
	Inherits BELREDOR.Plugin.List

#Region "Private Fields"

#End Region

#Region "Private Fields"

#End Region

    ''' <summary>
    ''' Only meeting, task and own-task types reveal the discuss item. Other types leave its
    ''' visibility as it was, so ResetContextMenus is expected to run first.
    ''' </summary>
    Private Sub ShowDiscussMenu(eventType As Int16)
        Try
            Select Case eventType
                Case ReminderType.Meeting, ReminderType.Task, ReminderType.OwnTask
                    mnuDiscussEvent.Visible = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowEditEventSepMenu(val As Boolean)
        Try
            mnuEditEventSep.Visible = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides every per-event menu item so the next menu build starts with none shown. The refresh
    ''' and sync items are left alone.
    ''' </summary>
    Private Sub ResetContextMenus()
        Try
            mnuOpenEvent.Visible = False
            mnuDeleteEvent.Visible = False
            mnuDiscussEvent.Visible = False
            mnuEditEventSep.Visible = False
            mnuDuplicateEvent.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does anything only when the selected date _dcDate is today. Each row's column-0 Tag holds a
    ''' start time in minutes since midnight. Rows that start before the current local minute get
    ''' the background colour as their column-2 selection colour. Example: at 09:30 the cut-off is
    ''' 570, so rows tagged 480 and 540 are styled, and the loop stops at the first row tagged 570
    ''' or more.
    ''' </summary>
    Private Sub AssignGridColor(ByVal pbolAutomatic As Boolean)
        Try
            With dgvReminder
                'Current Date
                Dim _bol As Boolean = If(DateAndTime.DateDiff(DateInterval.Day, Now.Date, _dcDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = 0, True, False)

                Dim lintRunner As Integer
                Dim _currentRow As Integer = .CurrentCell.RowIndex
                Dim _currental As Integer
                If _bol Then
                    For lintRunner = 0 To .RowCount - 1
                        Dim lintVal As Integer = CInt(dgvReminder(0, lintRunner).Tag)
                        If lintVal >= (Hour(Now.ToLocalTime) * 60) + Minute(Now.ToLocalTime) Then
                            Exit For
                        End If
                        dgvReminder.Item(2, lintRunner).Style.SelectionBackColor = Template.BACKGROUND_COLOR
                        ' _currental counts the styled rows and scrolls the grid forward as it
                        ' goes. The bound check stops it from scrolling past the last row index.
                        _currental += 1
                        If _currental > .RowCount - 1 Then
                            Exit For
                        End If
                        .FirstDisplayedScrollingRowIndex = _currental
                    Next

                    ' After the walk, the view is scrolled back to the row of the current cell.
                    If pbolAutomatic Then
                        .FirstDisplayedScrollingRowIndex = .CurrentCell.RowIndex
                    Else
                        .FirstDisplayedScrollingRowIndex = .CurrentCell.RowIndex
                    End If
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuRefreshReminder_Click(sender As Object, e As EventArgs) Handles mnuRefreshReminder.Click
        RefreshReminder()
    End Sub

    ''' <summary>
    ''' Shows a sync status and then starts the sync. OnSyncCompleted clears the status with an
    ''' empty string and reloads the events.
    ''' </summary>
    Private Sub SyncReminder()
        Try
            UpdateCalendarStatus("Sync...")
            ReminderActions.SyncAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSyncReminder_Click(sender As Object, e As EventArgs) Handles mnuSyncReminder.Click
        SyncReminder()
    End Sub

    Private Sub RefreshReminder()
        Try
            ReloadEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only double-clicks in column 2 act. The row index is stored before _iCalendar is read, and
    ''' month view is turned off. A GetEventID of 0 opens a new meeting with ID 0; otherwise the
    ''' existing event is opened with its own ID and type.
    ''' </summary>
    Private Sub dgvReminder_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvReminder.CellMouseDoubleClick
        Try
            If e.ColumnIndex = 2 Then
                CurrentRowIndex = e.RowIndex
                Dim _ReminderTextAndImageCell As ReminderTextAndImageCell = CType(dgvReminder.Item(2, e.RowIndex), ReminderTextAndImageCell)
                PHost.SetCalendarMonthView(False)
                If _iCalendar.GetEventID = 0 Then
                    'Add new meeting
                    ReminderActions.OpenMeeting(0, 7, TaskMode, TaskKey, False, "", Nothing, False, 0, 0, "", _iCalendar.GetRemoteServerID, "", False, Nothing, 0)
                Else
                    'Edit meeting
                    ReminderActions.OpenMeeting(_iCalendar.GetEventID, _iCalendar.GetEventType, TaskMode, TaskKey, False, "", Nothing, False, 0, 0, "", _iCalendar.GetRemoteServerID, "", False, Nothing, 0)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+N opens a new reminder through DisplayReminder(True). Ctrl without Alt switches host
    ''' tabs or dialogs and suppresses the key. Any other Ctrl combination returns early. Only
    ''' unmodified, Shift or Alt letters other than Alt+N reach the search box.
    ''' </summary>
    Private Sub dgvReminder_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvReminder.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.N
                        DisplayReminder(True)
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        PHost.ShowUserList()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.I
                        PHost.ShowPluginInformation()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.S
                        PHost.ShowSettings()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.R
                        ' Ctrl+R is not suppressed. It only records the key and the time for the
                        ' Ctrl+N check below.
                        _parentPluginKey = Keys.R
                        _parentPluginKeyTime = Now
                        Exit Sub
                    Case Keys.P
                        PHost.ChangeReportListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.M
                        PHost.ChangeMailListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.D
                        PHost.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.E
                        PHost.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.W
                        PHost.ChangeWallListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.T
                        PHost.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.N
                        Dim _time As TimeSpan = Now - _parentPluginKeyTime
                        ' Ctrl+R followed quickly by Ctrl+N opens a new meeting. The test uses the
                        ' whole gap in milliseconds, so a gap of 0.4 s matches.
                        ' Any other Ctrl+N switches to the notes tab.
                        If _time.TotalMilliseconds < 600 AndAlso _parentPluginKey = Keys.R Then
                            ' Unlike the tab switch, this branch leaves SuppressKeyPress unset.
                            NewMeeting()
                        Else
                            PHost.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                        Exit Sub
                    Case Else
                        Exit Sub
                End Select
            End If

            ' Keys.A through Keys.Z have the codes of the uppercase letters, so ChrW gives "A" to
            ' "Z" as the first search character, whatever the Shift state.
            Select Case e.KeyCode
                Case Keys.A To Keys.Z
                    _host.ShowSearchBox(ChrW(e.KeyCode))
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFocusList()
        Try
            _iCalendar.FocusList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reapplies the colours, adds the stylesheet to the week calendar again, and then reloads
    ''' through the refresh menu handler with no sender.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
            AppendStyleSheet(webWeekCalendar)
            mnuRefreshReminder_Click(Nothing, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended around all the colour changes. ResumeLayout sits outside the Try, so
    ''' layout resumes even when a failure is logged.
    ''' </summary>
    Private Sub SetTemplateColor()
        With Me
            .SuspendLayout()

            Try
                _disabledColor = Template.ROW_DISABLED_BG_COLOR
                BuildDayViewPalette()

                dgvReminder.RowsDefaultCellStyle.SelectionBackColor = Template.ROW_SEL_BG_COLOR
                dgvReminder.RowsDefaultCellStyle.SelectionForeColor = Template.PLUGIN_FORE_COLOR
                dgvReminder.RowsDefaultCellStyle.ForeColor = Template.PLUGIN_FORE_COLOR

                dgvReminder.BackgroundColor = Template.BACKGROUND_COLOR
                dgvReminder.DefaultCellStyle.BackColor = Template.BACKGROUND_COLOR
                dgvReminder.GridColor = Template.PLUGIN_SEP_COLOR

                pnlTopReminder.BackColor = _host.GetLeftPanelBgColor
                lblHideScrollbar.BackColor = Template.BACKGROUND_COLOR

                ' The slim bar is themed and resynced only when it exists; it stays Nothing until
                ' InitSlimScrollBar runs.
                If _slimScrollDay IsNot Nothing Then
                    _slimScrollDay.ApplyTheme()
                    _slimScrollDay.SyncBar()
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            .ResumeLayout()
        End With
    End Sub

    ''' <summary>
    ''' The dismiss work and the project-menu rebuild are posted to the UI thread, so this method
    ''' can be called from any thread. The calendar drops the event before the menus are rebuilt.
    ''' </summary>
    Private Sub OnDismissNotification(eventID As Long, eventType As Short, remoteServerID As Long)

        Dim _ptrOnDismissNotification As New MethodInvoker(
            Sub()
                Me._iCalendar.DismissEvent(eventID, eventType, remoteServerID)
                LoadProjectMenus(TaskKey)
            End Sub)

        Try
            Me.BeginInvoke(_ptrOnDismissNotification)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "ScrollBar"
    ''' <summary>
    ''' Once _slimScrollDay is set, ToggleHideScrollbarControl and CheckMouseInsideGrid return
    ''' early. The cover label and its fade timer are then no longer driven for this grid.
    ''' </summary>
    Private Sub InitSlimScrollBar()
        Try
            _slimScrollDay = New SlimGridScrollBar With {
                .UseTheme = True,
                .AutoHide = True
            }
            _slimScrollDay.Attach(dgvReminder)

            lblHideScrollbar.Visible = False
        Catch ex As Exception
            LogData("InitSlimScrollBar", ex)
        End Try
    End Sub

    Private Sub dgvReminder_MouseHover(sender As Object, e As EventArgs) Handles dgvReminder.MouseHover, lblHideScrollbar.MouseHover
        Try
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MouseLeave also fires from the label, so the cursor is tested against the grid's client
    ''' area. The cover fades in only when the pointer is really outside.
    ''' </summary>
    Private Sub dgvReminder_MouseLeave(sender As Object, e As EventArgs) Handles dgvReminder.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            With dgvReminder
                Dim _pt As Point = .PointToClient(Cursor.Position)

                If _pt.X > 0 AndAlso _pt.X < .Width AndAlso
                        _pt.Y > 0 AndAlso _pt.Y < .Height Then

                Else
                    ToggleHideScrollbarControl(True, True)
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fades tick every 50 ms. A hide that starts from idle (counter -1) waits 150 ms for its first
    ''' tick, and the tick handler then resets the interval to 50. A show request while the label is
    ''' already visible sets full colour and stops the fade. If a timer is already running, only its
    ''' direction in Tag changes, and the step counter keeps going.
    ''' </summary>
    Public Sub StartScrollbarTimer(isShow As Boolean)
        Try
            Dim _timerSpeed As Int16 = 50

            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                _timerSpeed = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Exit Sub
            End If

            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Exit Sub
            End If

            ' The Windows Forms Timer raises Tick on the UI thread, so the handler can change the
            ' label directly.
            _scrollbarTimer = New Timer With {
                .Tag = isShow,
                .Enabled = True,
                .Interval = _timerSpeed
            }
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resetting the counter to -1 makes the next fade start at its first alpha step. The timer is
    ''' disabled and released.
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Exit Sub
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts one fade step to the UI thread for callers on other threads.
    ''' </summary>
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub() ScrollbarTimerElapsed()))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each tick moves the counter one step through four alpha values. Showing uses 0, 85, 170 and
    ''' 255 in order; hiding reads the array backwards. At counter 3 (length minus 1), the label's
    ''' visibility is set to the fade direction and the timer ends. Example: a hide fade starting at
    ''' -1 gives alphas 255, 170, 85 and 0, then hides the label.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try
            _scrollbarTimer.Interval = 50
            Dim _isShow As Boolean = CBool(_scrollbarTimer.Tag)

            Dim _arr() As Short = {0, 85, 170, 255}
            Dim _arrLength As Short = _arr.Length
            _scrollbarToggleValue += 1

            If _isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(_arr(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor = Color.FromArgb(_arr(_arrLength - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If

            If _scrollbarToggleValue >= _arrLength - 1 Then
                lblHideScrollbar.Visible = _isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a slim bar attached, the cover is just kept hidden. Otherwise Controls(1), the grid's
    ''' vertical scrollbar child in a DataGridView, decides the result. A cover request with that
    ''' scrollbar hidden hides the label. useTimer False applies the visibility at once. The default
    ''' fades through StartScrollbarTimer.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(val As Boolean, Optional useTimer As Boolean = True)
        Try
            If _slimScrollDay IsNot Nothing Then
                If lblHideScrollbar.Visible Then
                    lblHideScrollbar.Visible = False
                End If
                Exit Sub
            End If

            With dgvReminder
                If val AndAlso Not .Controls(1).Visible Then
                    lblHideScrollbar.Visible = False
                ElseIf Not useTimer Then
                    lblHideScrollbar.Visible = val
                Else
                    StartScrollbarTimer(val)
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            CheckMouseInsideGrid()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Corrects the cover at once, without a fade. Inside the grid the cover is removed. Outside,
    ''' it follows whether the scrollbar child is visible.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            If _slimScrollDay IsNot Nothing Then Exit Sub

            With dgvReminder
                Dim _pt As Point = .PointToClient(Cursor.Position)

                If _pt.X > 0 AndAlso _pt.X < .Width AndAlso
                          _pt.Y > 0 AndAlso _pt.Y < .Height Then
                    If lblHideScrollbar.Visible Then
                        ToggleHideScrollbarControl(False, False)
                    End If
                ElseIf .Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not .Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Does nothing after disposal; otherwise the reload is posted to the UI thread. The notes
    ''' argument is not read.
    ''' </summary>
    Public Sub OnRefreshReminder(resultArgNotes As SharedNotesResultArg)
        Try
            If Me.IsDisposed Then Exit Sub

            Me.BeginInvoke(New MethodInvoker(Sub() RefreshReminder()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts only once the window handle exists, because BeginInvoke needs one. The status is
    ''' cleared and the events reloaded together on the UI thread.
    ''' </summary>
    Private Sub OnSyncCompleted()
        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub()
                                                     UpdateCalendarStatus(String.Empty)
                                                     RefreshReminder()
                                                 End Sub))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the events only when the view type is "W"; for any other view type the list is ignored.
    ''' </summary>
    Public Sub UpdateCalendarMonthView(eveList As List(Of Reminder))
        Try
            If _calendarViewType = "W" Then
                AddEvents(eveList, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes True to ToggleSyncStatus for a non-empty status, and False for an empty string or
    ''' Nothing.
    ''' </summary>
    Public Sub UpdateCalendarStatus(status As String)
        Try
            ToggleSyncStatus(Not String.IsNullOrEmpty(status))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleSyncStatus(val As Boolean)
        Dim _ptr As New MethodInvoker(
            Sub()
            End Sub)

        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(_ptr)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Reminder"
    ''' <summary>
    ''' The hover image changes only while _opacityDeleteReminder is set. Otherwise the delete icon
    ''' stays as it is.
    ''' </summary>
    Private Sub lblDeleteReminder_MouseHover(sender As Object, e As EventArgs) Handles lblDeleteReminder.MouseHover
        If _opacityDeleteReminder Then
            lblDeleteReminder.Image = My.Resources.delete2_blue
        End If
    End Sub

    Private Sub lblDeleteReminder_MouseLeave(sender As Object, e As EventArgs) Handles lblDeleteReminder.MouseLeave
        If _opacityDeleteReminder Then
            lblDeleteReminder.Image = My.Resources.delete2
        End If
    End Sub

    Private Sub lblAddReminder_MouseHover(sender As Object, e As EventArgs) Handles lblAddReminder.MouseHover
        lblAddReminder.Image = My.Resources.add2_blue
    End Sub

    Private Sub lblAddReminder_MouseLeave(sender As Object, e As EventArgs) Handles lblAddReminder.MouseLeave
        lblAddReminder.Image = My.Resources.add2
    End Sub
#End Region

    ''' <summary>
    ''' Each reminder is checked against the selected date and the room's users. A reminder that
    ''' fails the check is cleared from the view by its ID instead of being updated. After the loop,
    ''' the project menus are rebuilt once.
    ''' </summary>
    Public Sub UpdateEventInDailyView(cEventList As List(Of Reminder), Optional remoteServerID As Long = 0)
        Try
            Dim _date As Date = _dcDate
            Dim _canEditEvent As Boolean
            Dim eve_type As Int16
            Dim _roomUsers() As Long = ReminderActions.GetRoomUsers(TaskMode, TaskKey)

            For Each eve As Reminder In cEventList
                ' When the type text does not parse, TryParse sets eve_type to 0, so the previous
                ' item's type never carries over.
                Int16.TryParse(eve.Type, eve_type)

                If Not IsValidEvent(_date, eve, _roomUsers) Then
                    ClearReminderByReminderID(eve.ReminderID, #12/30/1899#, eve_type, True, 0)

                    Continue For
                End If

                ' The display time is worked out again for the selected date from the start and
                ' end times.
                eve.ReminderTime = GetEventTime(_date, eve.StartTime, eve.EndTime)
                ' Edit permission is reset on every pass, so one editable meeting cannot make the
                ' next item editable. Only meetings and leave are checked.
                _canEditEvent = False

                ' A ModuleID of Nothing becomes 0 before it is passed to the permission check and
                ' the per-item update.
                If eve.ModuleID Is Nothing Then eve.ModuleID = 0

                If eve_type = ReminderType.Meeting OrElse eve_type = ReminderType.Leave Then _
                        _canEditEvent = ReminderActions.HavePermissionToEdit(eve.Organizer, eve.CreatedBy, ConvertTypeToSource(eve_type),
                                                                             eve.ModuleID, eve.UserRole, eve.OriginatedBy, "", 0, 0, False)

                ' A Repeat value of exactly "1" is passed as a repeating event. The per-reminder
                ' overload receives the resolved type, the permission and the room users gathered
                ' above.
                UpdateEventInDailyView(eve.ReminderID, eve.ReminderTime, eve.Title, eve.Details,
                                       eve_type, eve.Repeat.Equals("1"), eve.Users, _canEditEvent, eve.ProjectName,
                                       eve.Organizer, eve.CreatedBy, eve.TaskStatusID, eve.ModuleID, eve.Duration,
                                       remoteServerID, eve.CreatedName, _roomUsers)
            Next

            LoadProjectMenus(TaskKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
