' Shows calendar reminders, tasks, meetings and leave in the reminder form, using a grid for the
' day view and an embedded browser page for the week view and for the header strip above the day
' grid. The form switches between views by setting `_iCalendar` and `_calendarViewType`, which
' `LoadCalendarEvents` and `ReloadEvents` read to pick a loader. `_dcDate` is the day being
' viewed; the day-navigation methods move it and redraw. The month view is a separate form, and
' its events are routed back to this form's handlers. The browser page is driven through
' `InvokeScript` calls, and its script calls back into `_calendarScript`.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports DDay.iCal
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports Newtonsoft.Json
Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List
#Region "Declarations"
#End Region

#Region "Calendar Events"
#Region "Display Calendar Events"
    ''' <summary>
    ''' Places one event in the day grid. Each hour row is found by a tag holding minutes since
    ''' midnight, and the rows under it carry minute values. A known event is cleared first and then
    ''' re-added, so an edit can move it to another slot. An event dated on a day other than
    ''' `_dcDate` is drawn only when `isRepeat` is set.
    ''' </summary>
    Public Sub UpdateEventInDailyView(ByVal eventID As Long, ByVal eventDate As DateTime, _
                                      ByVal eventTitle As String, ByVal eventDescription As String, _
                                      ByVal eventType As Short, ByVal isRepeat As Boolean, Optional reminderUsers As String = "", _
                                      Optional havePermissionToEdit As Boolean = False, Optional projectName As String = "", _
                                      Optional organizer As Long = 0, Optional createdBy As Long = 0, _
                                      Optional eventStatusID As Long = 0, Optional moduleID As Long = 0, _
                                      Optional duration As Long = 0, Optional remoteServerID As Long = 0, _
                                      Optional createdName As String = "", Optional roomUsers() As Long = Nothing)
        ' `isNewUI` marks an event that had no grid row before this call. `isAddNewToEmpty` marks
        ' a midnight event that was moved to an empty row because its old row was taken.
        Dim isNewUI, isAddNewToEmpty As Boolean
        Dim currentVal, rowIndex, j, cc As Integer
        Dim reminderdatetime As DateTime = eventDate
        Dim currentdatetime As DateTime = _dcDate
        Dim eveType As Short = eventType
        Dim eveTitle As String = eventTitle
        Dim eveDescription As String = eventDescription
        Dim taskstatusList As List(Of OTTaskStatusArgs) = _taskStatusList
        Dim eveCreatedBy As Long = createdBy
        Dim eveEventStatusID As Long = eventStatusID
        Dim eveDuration As Long = duration
        ' The display title is built before the `Try` block, so an exception thrown here escapes
        ' this method instead of being logged.
        Dim eventTitleDisplay As String = ReminderActions.GetEventDisplayTitle(eveType, eveTitle, eveDescription, taskstatusList, eveCreatedBy, eveEventStatusID, eveDuration, "", remoteServerID, createdName)

        isAddNewToEmpty = False
        cc = -1

        Try
            ' Events that do not belong to the current task mode, key or project are ignored.
            If ReminderActions.IsValidProject(TaskMode, TaskKey, eventType, projectName, organizer, createdBy, roomUsers) = False Then
                Exit Sub
            End If

            ' A result of -1 means the event is not shown yet, and it is treated as new.
            cc = GetRowByReminderID(eventID, eventType, remoteServerID)

            If cc = -1 Then
                isNewUI = True
            End If

            If eventID > 0 Then
                cc = GetRowByReminderID(eventID, eventType, remoteServerID)
            End If
            ' delete existing row and then add a new row.
            If eventID > 0 Then
                ' Removes the old row, so re-adding the event does not duplicate it. `cc` keeps
                ' the row index found before the removal.
                ClearReminderByReminderID(eventID, reminderdatetime, eventType, True, 0)
            End If

            ' Both date checks exit for a non-repeating event that falls on any day other than the
            ' one shown. The second check restates the first on dates alone.
            If DateDiff(DateInterval.Day, reminderdatetime.Date, currentdatetime.Date) > 0 OrElse DateDiff(DateInterval.Day, reminderdatetime.Date, currentdatetime.Date) < 0 Then
                If isRepeat = False Then Exit Sub
            End If
            If reminderdatetime.Date <> currentdatetime.Date AndAlso isRepeat = False Then Exit Sub

            ' `n` is the event hour in minutes. For example, 09:15 gives 540, which `GetRowByTag`
            ' uses to find the 09:00 row.
            Dim n As Integer = (reminderdatetime.Hour * 60)
            Dim currentDate As String = ConvertFullDate(reminderdatetime)
            ' Midnight events (a time of 00:00:00) get special row handling. An existing one
            ' reuses its old row unless that row's tag is no longer "-1". In that case an empty
            ' row is taken instead.
            If currentDate.Contains("00:00:00") OrElse (n = 0 AndAlso Minute(reminderdatetime) = 0) Then
                If Not isNewUI Then
                    rowIndex = cc
                    If Not isNewUI AndAlso Not dgvReminder(0, cc).Tag.ToString.Equals("-1") Then
                        rowIndex = GetEmptyRowByTag()
                        isAddNewToEmpty = True
                    End If
                Else
                    rowIndex = GetRowByTag(n)
                End If
            Else
                rowIndex = GetRowByTag(n)
            End If

            currentVal = rowIndex
            Dim isMeeting As Boolean = ReminderActions.IsMeeting(eventType)
            ' Scans at most 59 rows below the hour row, comparing each minute value with the event
            ' minute. A row with a value in column 0 is the next hour row and ends the scan.
            For j = 1 To 59
                If dgvReminder(0, rowIndex + 1).Value = Nothing Then
                    ' The minute comes from column 1. If that is not numeric, it comes from the
                    ' `dvalue` of the custom cell in column 2.
                    Dim value As String = CType(dgvReminder(1, rowIndex + 1).Value, String)
                    If Not IsNumeric(value) Then
                        value = CType(dgvReminder(2, rowIndex + 1), ReminderTextAndImageCell).dvalue
                    End If
                    ' An exact minute match. An empty cell is filled. A new event inserts a row
                    ' next to an occupied one. An existing event skips past a row owned by another
                    ' reminder or server and writes over its own row.
                    If CInt(value) = Minute(reminderdatetime) Then
                        If String.IsNullOrEmpty(CType(dgvReminder(2, rowIndex + 1).Value, String)) Then
                            DisplayIconAndText(rowIndex + 1, eventType, eventTitleDisplay, reminderdatetime, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                        ElseIf (isNewUI AndAlso n = 0 AndAlso Minute(reminderdatetime) = 0) AndAlso eventType = ReminderType.Meeting Then
                            AddNewRow(CShort(rowIndex), reminderdatetime, False)
                            DisplayIconAndText(rowIndex, eventType, eventTitleDisplay, reminderdatetime, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                        ElseIf (isNewUI AndAlso Not String.IsNullOrEmpty(CType(dgvReminder(2, rowIndex + 1).Value, String))) Then
                            AddNewRow(CShort(rowIndex + 1), reminderdatetime, True)
                            DisplayIconAndText(rowIndex + 1, eventType, eventTitleDisplay, reminderdatetime, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                        ElseIf (Not isNewUI AndAlso (CType(dgvReminder(2, rowIndex + 1), ReminderTextAndImageCell).ReminderID <> eventID OrElse CType(dgvReminder(2, rowIndex + 1), ReminderTextAndImageCell).RemoteServerID <> remoteServerID)) Then
                            GoTo Nextj
                        Else
                            DisplayIconAndText(rowIndex + 1, eventType, eventTitleDisplay, reminderdatetime, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                        End If
                        Exit For
                    ElseIf CInt(value) > Minute(reminderdatetime) Then
                        ' Minute zero means the event belongs on the hour row itself
                        ' (`currentVal`), not on a minute row. A new row is inserted there only at
                        ' midnight, or when the hour row is already occupied.
                        If Format(Minute(reminderdatetime), "00") = "00" Then
                            If (isNewUI OrElse isAddNewToEmpty) AndAlso (currentDate.Contains("00:00:00") OrElse n = 0) Then
                                AddNewRow(CShort(currentVal), reminderdatetime, False)
                                GoTo ExitLoop
                            End If
                            If (isNewUI AndAlso Not String.IsNullOrEmpty(CType(dgvReminder(2, currentVal).Value, String))) Then
                                currentVal += 1
                                AddNewRow(CShort(currentVal), reminderdatetime, True)
                            End If
ExitLoop:
                            DisplayIconAndText(currentVal, eventType, eventTitleDisplay, reminderdatetime, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                            Exit For
                        Else
                            AddNewRow(CShort(rowIndex + 1), reminderdatetime, True)
                            DisplayIconAndText(rowIndex + 1, eventType, eventTitleDisplay, reminderdatetime, True, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, 0, remoteServerID)
                            Exit For
                        End If
                    Else
' Moves to the next minute row. If the grid runs out of rows, a row is added at the end so the
' event is still shown.
Nextj:
                        rowIndex = rowIndex + 1
                        If (rowIndex + 1) > dgvReminder.RowCount - 1 Then
                            AddNewRow(CShort(rowIndex + 1), reminderdatetime, True)
                            DisplayIconAndText(rowIndex + 1, eventType, eventTitleDisplay, reminderdatetime, True, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                            Exit For
                        End If
                    End If
                Else
                    ' The next hour row was reached without a match. A minute-zero event goes on
                    ' the current hour row, and a row is inserted only for a new midnight meeting
                    ' or an unsaved occupied slot. Any other minute gets a row inserted just
                    ' before the next hour.
                    If Format(Minute(reminderdatetime), "00") = "00" Then
                        If (isNewUI AndAlso n = 0 AndAlso Minute(reminderdatetime) = 0) AndAlso eventType = ReminderType.Meeting Then
                            AddNewRow(CShort(currentVal), reminderdatetime, False)
                        ElseIf (eventID = 0 AndAlso Not String.IsNullOrEmpty(CType(dgvReminder(2, currentVal).Value, String))) Then
                            currentVal += 1
                            AddNewRow(CShort(currentVal), reminderdatetime, True)
                        End If
                        DisplayIconAndText(currentVal, eventType, eventTitleDisplay, reminderdatetime, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                    Else
                        AddNewRow(CShort(rowIndex + 1), reminderdatetime, True)
                        DisplayIconAndText(rowIndex + 1, eventType, eventTitleDisplay, reminderdatetime, True, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Formats the date with the task date format and sends it to the page's day-view date box
    ''' through script.
    ''' </summary>
    Private Sub SetDateToDayRomeBox(ByVal dt As DateTime)
        Try
            Dim dtvalue As String = TaskActions.DisplayRomeDateOnlyFormat(dt)
            webWeekCalendar.Document.InvokeScript("setdayviewdatetbox", New String() {dtvalue})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the viewed day forward by one and rebuilds the day grid for it.
    ''' </summary>
    Public Sub GoNextDay()
        Try
            _dcDate = DateAdd(DateInterval.Day, 1, _dcDate)
            LoadDayViewCalendar()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the viewed day back by one and rebuilds the day grid for it.
    ''' </summary>
    Public Sub GoPreviousDay()
        Try
            _dcDate = DateAdd(DateInterval.Day, -1, _dcDate)
            LoadDayViewCalendar()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when no cell is selected. Otherwise it returns the reminder type stored in column
    ''' 2 of the selected row.
    ''' </summary>
    Public Function GetDayEventType() As Short
        Try
            Dim type As Short = -1

            If Not dgvReminder.CurrentCell Is Nothing Then
                type = CType(dgvReminder.Item(2, dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).ReminderType
            End If

            Return type
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Strikes out the event's text in the day grid. `eventType` arrives as a string and is
    ''' converted with `CShort`, so non-numeric input throws and is logged.
    ''' </summary>
    Public Sub DismissDayEvent(ByVal eventID As Long, ByVal eventType As String, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim rowIndex As Integer = GetRowByReminderID(eventID, CShort(eventType), remoteServerID)
            If Not rowIndex < 0 Then
                Dim dataGridCell As DataGridViewCell = dgvReminder(2, rowIndex)

                If Not dataGridCell Is Nothing Then
                    ' A leave is struck out only once it is approved. Every other type is struck
                    ' out at once.
                    If CType(dgvReminder(2, rowIndex), ReminderTextAndImageCell).ReminderType = ReminderType.Leave Then
                        If CType(dgvReminder(2, rowIndex), ReminderTextAndImageCell).IsLeaveApproved Then
                            dataGridCell.Style.Font = New Font(dataGridCell.InheritedStyle.Font, FontStyle.Strikeout)
                        End If
                    Else
                        dataGridCell.Style.Font = New Font(dataGridCell.InheritedStyle.Font, FontStyle.Strikeout)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets up the calendar from stored settings. A saved value of "D" opens the day view, and any
    ''' other value, including none, opens the week view. The task filter menu is shown only when
    ''' the host has tasks enabled.
    ''' </summary>
    Private Sub LoadCalendarView()
        Try
            LoadProjectMenus("")
            LoadTaskSettings()

            Dim calendarView As String = Me.OMDB.GetSettingsValue("CalendarView", "", False)

            If calendarView = "D" Then
                DayViewClick()
            Else
                WeeklyViewClick()
            End If

            Dim IsTaskPageEnable As Boolean = ModRemind.PHost.IsTaskEnabled()
            mnuFilterTask.Visible = IsTaskPageEnable
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the loader from `_calendarViewType`. The week view loads through the browser page
    ''' and updates its date box, and the day view fills the grid.
    ''' </summary>
    Private Sub LoadCalendarEvents()
        Try
            If _calendarViewType = "W" Then
                LoadWeeklyEvents(True)
                SetDateToRomeBox()
            Else
                LoadGridFirst()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the active view, then hides the page's loading image by passing 0 to its script.
    ''' </summary>
    Private Sub ReloadEvents()
        Try
            If _calendarViewType = "W" Then
                LoadWeeklyEvents(False)
            Else
                LoadDayViewCalendar()
            End If
            webWeekCalendar.Document.InvokeScript("togglelodingimg", New String() {CStr(0)})
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the project menu under the project name label when it is clicked.
    ''' </summary>
    Private Sub lblCalendarView_MouseDown(sender As Object, e As MouseEventArgs) Handles lblProjectName.MouseDown
        Try
            mnuProject.Show(lblProjectName, lblProjectName.DropDownOrigin)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the day grid and clears the view type, so the view shown next starts from a blank
    ''' state.
    ''' </summary>
    Private Sub RestCalendarView()
        Try
            dgvReminder.Visible = False
            lblHideScrollbar.Visible = False
            _calendarViewType = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The view type is set first because `LoadCalendarEvents` branches on it. The browser shrinks
    ''' to an 80-pixel strip at the top, and the grid is brought in front of it. The scrollbar cover
    ''' label is used only when there is no custom scroll bar.
    ''' </summary>
    Private Sub ShowDailyCalendarView()
        Try

            _calendarViewType = "D"

            If _slimScrollDay Is Nothing Then lblHideScrollbar.Visible = True

            ' The null-conditional call skips the script when the browser has no document loaded
            ' yet.
            webWeekCalendar.Document?.InvokeScript("changecalendarview", New String() {"1"})
            webWeekCalendar.Dock = DockStyle.Top
            webWeekCalendar.Height = 80
            dgvReminder.Visible = True
            dgvReminder.BringToFront()

            If Not _slimScrollDay Is Nothing Then
                _slimScrollDay.SyncBar()
            Else
                lblHideScrollbar.BringToFront()
            End If

            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The browser fills the form for the week view. The grid stays hidden from the earlier reset.
    ''' </summary>
    Private Sub ShowWeeklyCalendarView()
        Try
            _calendarViewType = "W"

            webWeekCalendar.Dock = DockStyle.Fill
            webWeekCalendar.Document?.InvokeScript("changecalendarview", New String() {"0"})

            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the chosen view so `LoadCalendarView` can restore it at the next start.
    ''' </summary>
    Private Sub SaveCalendarView(ByVal calendarType As String)
        Try
            Me.OMDB.SaveSettingstoDB("CalendarView", calendarType)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Month View Report"
    ''' <summary>
    ''' Marks the host as being in month view, opens the month view form, and subscribes to its
    ''' events.
    ''' </summary>
    Public Sub MonthViewClick(Optional startup As Boolean = False, Optional openLeavesToApprove As Boolean = False)
        Try
            _host.SetCalendarMonthView(True)
            ReminderActions.OpenMonthViewCalendar(startup, openLeavesToApprove)
            AddMonthViewHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are removed before they are added, so repeated calls leave exactly one subscription
    ''' per event. Nothing happens when the month form is missing or disposed.
    ''' </summary>
    Private Sub AddMonthViewHandlers()
        Try
            If CALENDAR_MONTH_VIEW_FORM Is Nothing OrElse CALENDAR_MONTH_VIEW_FORM.IsDisposed Then Exit Sub

            RemoveMonthViewHandlers()

            AddHandler CALENDAR_MONTH_VIEW_FORM.ClickMenuFilter, AddressOf OnClickMenuFilter
            AddHandler CALENDAR_MONTH_VIEW_FORM.AssignEventSortOrder, AddressOf OnAssignEventSortOrder
            AddHandler CALENDAR_MONTH_VIEW_FORM.SetChatroomValue, AddressOf OnSetChatroomValue
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches from the month form's events. Nothing happens when the form is missing or disposed.
    ''' </summary>
    Private Sub RemoveMonthViewHandlers()
        Try
            If CALENDAR_MONTH_VIEW_FORM Is Nothing OrElse CALENDAR_MONTH_VIEW_FORM.IsDisposed Then Exit Sub

            RemoveHandler CALENDAR_MONTH_VIEW_FORM.ClickMenuFilter, AddressOf OnClickMenuFilter
            RemoveHandler CALENDAR_MONTH_VIEW_FORM.AssignEventSortOrder, AddressOf OnAssignEventSortOrder
            RemoveHandler CALENDAR_MONTH_VIEW_FORM.SetChatroomValue, AddressOf OnSetChatroomValue
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnAssignEventSortOrder(eventDate As DateTime, cEventList As List(Of BELREDOR.OMDB.DTO.Reminder))
        Try
            AssignEventSortOrder(eventDate, cEventList)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub OnSyncReminder()
        Try
            SyncReminder()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnSetMonthView()
        Try
            SetMonthview()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the project menu item whose name equals `key` and runs the project click for it. The
    ''' loop stops at the first match.
    ''' </summary>
    Private Sub OnSetChatroomValue(projectmode As String, key As String)
        Try
            For Each value As Object In mnuProject.Items
                Dim menu As ToolStripMenuItem = TryCast(value, ToolStripMenuItem)
                If menu IsNot Nothing AndAlso menu.Name = key Then
                    OnProjectClick(CType(menu, ProjectToolStripMenuItem), True)
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the month view's string ID and type to numbers and duplicates that meeting in the
    ''' current task mode and key.
    ''' </summary>
    Private Sub OnDuplicateMeetingFromMonthView(currentEventID As String, currentEventType As String)
        Try
            ReminderActions.DuplicateMeeting(CLng(currentEventID), CShort(currentEventType), TaskMode, TaskKey, True, "", Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards only the five known filter types to `MenuEventClicked`. Any other type is ignored.
    ''' </summary>
    Private Sub OnClickMenuFilter(ByVal enable As Boolean, ByVal type As String, ByVal isFilterMenuClick As Boolean)
        Try
            Select Case type
                Case "TaskInCalendar"
                    MenuEventClicked("TaskInCalendar", isFilterMenuClick)
                Case "ReminderInCalendar"
                    MenuEventClicked("ReminderInCalendar", isFilterMenuClick)
                Case "MeetingInCalendar"
                    MenuEventClicked("MeetingInCalendar", isFilterMenuClick)
                Case "LeaveInCalendar"
                    MenuEventClicked("LeaveInCalendar", isFilterMenuClick)
                Case "TimeOffInCalendar"
                    MenuEventClicked("TimeOffInCalendar", isFilterMenuClick)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' An event ID of 0 opens a new meeting for the date passed from the month view.
    ''' </summary>
    Private Sub OnOpenMeetingFromMonthView(currentdate As String, isFromMonthview As Boolean)
        Try
            ReminderActions.OpenMeeting(0, 7, TaskMode, TaskKey, False, currentdate, Nothing, isFromMonthview, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Does nothing when the day view is already active. The setting is saved on a thread-pool
    ''' thread so the database write does not hold up the UI. The page is then told which view is
    ''' active.
    ''' </summary>
    Public Sub DayViewClick()
        Try
            If _calendarViewType = "D" Then Exit Sub

            _iCalendar = New DailyCalendar(Me)
            RestCalendarView()
            ShowDailyCalendarView()
            ThreadPool.QueueUserWorkItem(Sub(s) Me.SaveCalendarView(CStr(s)), "D")
            webWeekCalendar.Document.InvokeScript("activecalendarview", New String() {"D"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors `DayViewClick` for the week view, with a `WeeklyCalendar` and the value "W".
    ''' </summary>
    Public Sub WeeklyViewClick()
        Try
            If _calendarViewType = "W" Then Exit Sub
            _iCalendar = New WeeklyCalendar(Me)
            RestCalendarView()
            ShowWeeklyCalendarView()
            ThreadPool.QueueUserWorkItem(Sub(s) Me.SaveCalendarView(CStr(s)), "W")
            webWeekCalendar.Document.InvokeScript("activecalendarview", New String() {"W"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the hide state to the page's month-view image toggle only when the host reports that
    ''' the month view display is hidden.
    ''' </summary>
    Private Sub HideMonthview()
        Try
            If _host.IsHideCalendarMonthViewDisplay() Then
                webWeekCalendar.Document.InvokeScript("togglemonthviewimg", New String() {Func.CBit(Not _host.IsHideCalendarMonthViewDisplay())})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads whether tasks show in the calendar, defaulting to `True` when the setting is absent,
    ''' and applies it to the filter menu check.
    ''' </summary>
    Private Sub LoadTaskSettings()
        Try
            Dim value As String = Me.OMDB.GetSettingsValue("TaskInCalendar", CStr(True), False)
            mnuFilterTask.Checked = Func.CStrToBoolean(value)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Calendar Styles and Scripting"
    ''' <summary>
    ''' Writes the week-view HTML only while the browser has no document. The scripting object is
    ''' assigned once, so page script can call back into `_calendarScript`.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webWeekCalendar.Document Is Nothing Then
                Dim html As String = String.Format("<html><body>{0}</body></html>", GetWeeklyViewHtml())
                webWeekCalendar.DocumentText = html
                webWeekCalendar.Document.Write(html)
            End If

            If webWeekCalendar.ObjectForScripting Is Nothing Then
                webWeekCalendar.ObjectForScripting = _calendarScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Injects the calendar styles through an `mshtml` style sheet. The calendar script and jQuery
    ''' are added together in one head script element. `init` is invoked last because it needs those
    ''' scripts to be loaded.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim wbname As String = wBrowser.Name
            Dim sheet As Object = CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            sheet.cssText = HtmlHelper.GetCalendarStyles()

            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim htmlJS As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim mshtmlJS As mshtml.IHTMLScriptElement = CType(htmlJS.DomElement, mshtml.IHTMLScriptElement)
            mshtmlJS.text = HtmlHelper.GetCalendarJS() & vbCrLf & GetJqueryJS()
            head.AppendChild(htmlJS)

            AppendStyleSheet(wBrowser)

            wBrowser.Document.InvokeScript("init")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#End Region
End Class
