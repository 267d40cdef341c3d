' Builds and drives the form's day view. GetCalendarEvents gathers reminders, meetings, leave and
' tasks for one date, depending on which features are enabled. LoadReminderforDate keeps the valid
' events and passes each to ProcessReminder, which finds the hour row by its tag and then inserts
' or fills a minute row through AddNewRow and DisplayIconAndText. Row tags in column 0 hold
' minutes since midnight, and -1 marks an untimed row; both placement and the later greying,
' strike-through and selection pass rely on that. The delete label and the right-click handler
' read the selected event's type to choose a delete path and the context menu items to show.
Imports System.Windows.Forms.ToolStripMenuItem
Imports System.Xml.XPath
Imports DDay.iCal
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports OM.Packet
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.FileInfo
Imports BELREDOR.Common.Template
Imports System.Drawing.Drawing2D
Imports BELREDOR.User
Imports BELREDOR.Leave.Admin
Imports BELREDOR.File

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region " Core Functions "

    ''' <summary>
    ''' To Get Event Image based on event type for day view.
    ''' </summary>
    ''' <param name="eventType">Event Type</param>
    Private Function GetEventImage(eventType As Int16, Optional moduleType As String = "", Optional leType As Short = 0) As Image
        ' A non-empty moduleType decides the icon and eventType is then ignored. "TS" and "TD" get
        ' their own icons, and any other module code gets the generic task icon.
        Dim sImage As Image
        If Not String.IsNullOrEmpty(moduleType) Then
            Select Case moduleType
                Case "TS"
                    sImage = My.Resources.taskstart_n_18
                Case "TD"
                    sImage = My.Resources.taskend_n_18
                Case Else
                    sImage = My.Resources.task_n_18
            End Select
        Else
            ' Both -1 and any type not listed fall back to the plain reminder icon.
            Select Case eventType
                Case -1
                    sImage = My.Resources.remindme_n_18
                Case ReminderType.Reminder
                    sImage = My.Resources.remindme_n_18
                Case ReminderType.Message
                    sImage = My.Resources.reminduser_n_18
                Case ReminderType.RunApp
                    sImage = My.Resources.run_n_18
                Case ReminderType.RunWebsite
                    sImage = My.Resources.web_n_18
                Case ReminderType.LogOffComputer
                    sImage = My.Resources.logoff_n_18
                Case ReminderType.ShutdownComputer
                    sImage = My.Resources.shutdown_n_18
                Case ReminderType.RebootComputer
                    sImage = My.Resources.reboot_n_18
                Case ReminderType.Meeting
                    sImage = My.Resources.meeting_n2_18
                Case ReminderType.Task
                    sImage = My.Resources.task_n_18
                Case ReminderType.OwnTask
                    sImage = My.Resources.task_n_18
                Case ReminderType.Leave
                    sImage = My.Resources.leave_18
                    ' For leave, the base leave icon stays unless leType is 1, 2 or 3, which swap
                    ' in the thumbs-up, thumbs-down or cancel image respectively.
                    Select Case leType
                        Case 1
                            sImage = My.Resources.leave_thumbsup
                        Case 2
                            sImage = My.Resources.leave_thumbsdown
                        Case 3
                            sImage = My.Resources.leave_cancel
                    End Select
                Case Else
                    sImage = My.Resources.remindme_n_18
            End Select
        End If

        Return sImage
    End Function

    Private Function ContainsCurrentUserOnly(reminderUsers As String) As Boolean
        ' This is True only when the list names exactly one user and that id equals the current
        ' user's. Any failure is logged and gives False.
        Dim isCurrentUserOnly As Boolean = False
        Try
            If Not String.IsNullOrEmpty(reminderUsers) Then
                ' Empty entries are dropped, so "42;" and ";42" both count as the single id 42.
                Dim userIds As String() = reminderUsers.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                If userIds.Length = 1 Then
                    Dim userId As Long
                    ' An id that does not parse leaves userId at 0, which is then compared with
                    ' the current user id like any other value.
                    Long.TryParse(userIds(0), userId)
                    If userId = UserServices.GetCurrentUserID() Then
                        isCurrentUserOnly = True
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return isCurrentUserOnly
    End Function

    Public Function GetRowByTag(pRowData As Integer) As Integer
        ' This scans column 0 tags from the top and returns the first match. If nothing matches,
        ' the default 0 is returned; -1 comes back only when the scan throws.
        Dim rowIndex As Integer
        Try
            For counter As Integer = 0 To Me.dgvReminder.RowCount - 1
                If Me.dgvReminder.Item(0, counter).Tag = pRowData Then
                    rowIndex = counter
                    Exit For
                End If
            Next counter
        Catch ex As Exception
            LogData(ex)
            rowIndex = -1
        End Try
        Return rowIndex
    End Function

    Public Function GetEmptyRowByTag() As Integer
        Dim emptyRows As Integer
        Dim counter As Integer
        ' This counts the untimed rows (tag -1) at the top of the grid. It stops at the first
        ' timed row, so untimed rows further down are not counted.
        Dim emptyCount As Integer = 0
        Try
            For counter = 0 To Me.dgvReminder.RowCount - 1
                If Me.dgvReminder.Item(0, counter).Tag = -1 Then
                    emptyCount = emptyCount + 1
                Else
                    Return emptyCount
                End If
            Next counter
            emptyRows = emptyCount
        Catch ex As Exception
            LogData(ex)
        End Try
        Return emptyRows
    End Function

    Public Function GetRowByReminderID(reminderID As Long, eventType As Short, Optional remoteServerID As Long = 0) As Integer
        ' A match needs both the reminder id and the remote server id in the column 2 cell to
        ' agree, so the same id from different servers stays apart. The result is -1 when no row
        ' matches.
        Dim rowIndex As Integer = -1
        Try
            For counter As Integer = 0 To Me.dgvReminder.RowCount - 1
                If CType(Me.dgvReminder.Item(2, counter), ReminderTextAndImageCell).ReminderID = reminderID AndAlso CType(Me.dgvReminder.Item(2, counter), ReminderTextAndImageCell).RemoteServerID = remoteServerID Then
                    Return counter
                End If
            Next counter
        Catch ex As Exception
            LogData(ex)
        End Try
        Return rowIndex
    End Function

    ''' <summary>
    ''' Process to handle for each reminder occurance time
    ''' </summary>
    ''' <param name="pItmx">Reminder to process</param>
    Private Sub ProcessReminder(pItmx As Reminder, curDate As DateTime)
        Try
            With Me.dgvReminder
                ' An empty type is treated as 0 so that the Select below and the later CInt
                ' conversions have a value to work with.
                If String.IsNullOrEmpty(pItmx.Type) Then pItmx.Type = 0
                ' A personal reminder has no module id; it is listed with 0, as the week view does.
                If Not pItmx.ModuleID.HasValue Then pItmx.ModuleID = 0

                ' Only types 7, 8, 9 and 10 have their display time recomputed here; the rest keep
                ' the ReminderTime they arrived with. Types 7 and 10 take the time from
                ' GetEventTime for the day being shown.
                Select Case pItmx.Type
                    Case 7
                        pItmx.ReminderTime = GetEventTime(curDate, pItmx.StartTime, pItmx.EndTime)
                    Case 8, 9
                        pItmx.ReminderTime = pItmx.StartTime
                        ' A year at or before 1900 counts as no date, matching the #1/1/1900#
                        ' passed when meetings are fetched. The end time is used only if it is a
                        ' real date.
                        If pItmx.StartTime.Year <= 1900 Then
                            If pItmx.EndTime.Year > 1900 Then
                                pItmx.ReminderTime = pItmx.EndTime
                            End If
                        End If
                    Case 10
                        pItmx.ReminderTime = GetEventTime(curDate, pItmx.StartTime, pItmx.EndTime)
                End Select

                ' The hour header row is tagged with hour*60. For a 09:30 reminder that is tag
                ' 540, and the loop then walks the minute rows that follow it.
                Dim rowIndex = GetRowByTag(Hour(pItmx.ReminderTime) * 60)
                Dim tempIndex = rowIndex
                ' Each pass looks at the row just below rowIndex. Blank in column 0 means a minute
                ' row; a value there means the next hour's header has been reached.
                For Minutes As Integer = 1 To 59
                    If .Item(0, rowIndex + 1).Value = Nothing Then
                        ' The minute text is normally in column 1. When that is not numeric (an
                        ' untimed row shows "  "), the cell's dvalue is read instead.
                        Dim strTime As String = CStr(.Item(1, rowIndex + 1).Value)
                        If Not IsNumeric(CStr(.Item(1, rowIndex + 1).Value)) Then
                            strTime = CType(.Item(2, rowIndex + 1), Common.ReminderTextAndImageCell).dvalue
                        End If

                        ' Equal minutes: the event joins that slot. It fills the row if the row is
                        ' empty, or goes in a new row just below if the row already has text.
                        If CInt(strTime) = Minute(pItmx.ReminderTime) Then
                            ' A type 7 event at exactly 00:00 goes in as an untimed row (tag -1)
                            ' at the hour row's position, not under a minute.
                            If Minute(pItmx.ReminderTime) = 0 AndAlso Hour(pItmx.ReminderTime) = 0 AndAlso CDbl(pItmx.Type) = 7 Then
                                AddNewRow(rowIndex, pItmx, False)
                                DisplayIconAndText(rowIndex, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                                Exit For
                            Else
                                If Not String.IsNullOrEmpty(.Item(2, rowIndex + 1).Value) Then
                                    AddNewRow(rowIndex + 1, pItmx)
                                    DisplayIconAndText(rowIndex + 1, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                                Else
                                    DisplayIconAndText(rowIndex + 1, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                                End If
                                Exit For
                            End If
                        ElseIf CInt(strTime) > Minute(pItmx.ReminderTime) Then
                            ' The existing slot's minute is later than the event's, so the event
                            ' goes in before it. With minutes 00 and 45 under hour 9, a 09:30
                            ' event passes 00 and is inserted ahead of 45, minute "30", tag 570. A
                            ' minute-0 event goes in right under the hour row instead.
                            If Format(Minute(pItmx.ReminderTime), "00") = "00" Then
                                If Minute(pItmx.ReminderTime) = 0 AndAlso Hour(pItmx.ReminderTime) = 0 Then
                                    AddNewRow(tempIndex, pItmx, False)
                                Else
                                    If Not String.IsNullOrEmpty(.Item(2, tempIndex).Value) Then
                                        tempIndex = tempIndex + 1
                                        AddNewRow(tempIndex, pItmx)
                                    End If
                                End If
                                DisplayIconAndText(tempIndex, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                            Else
                                AddNewRow(rowIndex + 1, pItmx)
                                DisplayIconAndText(rowIndex + 1, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                            End If
                            Exit For
                        End If
                    Else
                        ' The next hour's header was reached without finding a slot, so the event
                        ' goes at the end of this hour's block. A minute-0 event again goes
                        ' directly under the hour row, and its cell also takes the reminder's
                        ' Repeat value as its notification.
                        If Format(Minute(pItmx.ReminderTime), "00") = "00" Then
                            If Minute(pItmx.ReminderTime) = 0 AndAlso Hour(pItmx.ReminderTime) = 0 AndAlso CDbl(pItmx.Type) = 7 Then
                                AddNewRow(tempIndex, pItmx, False)
                            Else
                                If Not String.IsNullOrEmpty(.Item(2, tempIndex).Value) Then
                                    tempIndex = tempIndex + 1
                                    AddNewRow(tempIndex, pItmx)
                                End If
                            End If
                            CType(.Item(2, tempIndex), Common.ReminderTextAndImageCell).notification = pItmx.Repeat
                            DisplayIconAndText(tempIndex, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                        Else
                            AddNewRow(rowIndex + 1, pItmx)
                            DisplayIconAndText(rowIndex + 1, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                        End If
                        Exit For
                    End If
                    rowIndex = rowIndex + 1
                    ' If the walk runs past the last row, the event is appended as a new timed row
                    ' at the bottom of the grid.
                    If rowIndex + 1 > .RowCount - 1 Then
                        AddNewRow(rowIndex + 1, pItmx)
                        DisplayIconAndText(rowIndex + 1, CInt(pItmx.Type), GetDetails(pItmx, pItmx.Type), pItmx.ReminderTime, False, pItmx, False, pItmx.ReminderID, "", False, pItmx.ModuleID.Value, pItmx.RemoteServerID)
                        Exit For
                    End If
                Next
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' To add a new row with reminder time 
    ''' </summary>
    ''' <param name="row">Current row index to insert</param>
    ''' <param name="pItmx">Reminder time to insert</param>
    Private Sub AddNewRow(row As Int16, pItmx As Reminder, Optional istime As Boolean = True)
        Try
            With Me.dgvReminder
                ' Every row starts empty. Column 1 gets the two-digit minute and the column 0 tag
                ' gets the minutes since midnight, which GetRowByTag and the greying pass in
                ' LoadReminderforDate both read.
                .Rows.Insert(row, "")
                If istime Then
                    .Item(1, row).Value = Format(Minute(pItmx.ReminderTime), "00")
                    ' Example: 14:05 gives a tag of 14*60+5 = 845.
                    .Item(0, row).Tag = Hour(pItmx.ReminderTime) * 60 + Minute(pItmx.ReminderTime)
                Else
                    ' Untimed rows show a blank minute and carry tag -1, which GetEmptyRowByTag
                    ' counts and the today pass leaves un-struck.
                    .Item(1, row).Value = "  "
                    CType(.Item(2, row), ReminderTextAndImageCell).IsMeeting = True
                    .Item(0, row).Tag = -1
                End If
                ' Type 10 rows get an extra leave check against the row that was just inserted.
                If pItmx.Type = 10 Then
                    CheckLeaveFinishedEventInDayView(pItmx, row)
                End If
                ' Priority holds the minute text even for untimed rows.
                CType(.Item(2, row), Common.ReminderTextAndImageCell).priority = Format(Minute(pItmx.ReminderTime), "00")
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub AddNewRow(row As Int16, dt As DateTime, Optional istime As Boolean = True)
        ' This matches the Reminder overload but takes a bare time. It also moves CurrentRowIndex
        ' to the new row and runs no type check.
        Try
            With Me.dgvReminder
                .Rows.Insert(row, "")
                If istime Then
                    .Item(1, row).Value = Format(Minute(dt), "00")
                    .Item(0, row).Tag = Hour(dt) * 60 + Minute(dt)
                Else
                    .Item(1, row).Value = "  "
                    .Item(0, row).Tag = -1
                    CType(.Item(2, row), ReminderTextAndImageCell).IsMeeting = True
                End If
                CurrentRowIndex = row

                CType(.Item(2, row), Common.ReminderTextAndImageCell).priority = Format(Minute(dt), "00")
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetDetails(pItmx As Reminder, pType As String) As String
        ' The visible title comes entirely from ReminderActions.GetEventDisplayTitle, built from
        ' the reminder's fields and the form's _taskStatusList.
        Return ReminderActions.GetEventDisplayTitle(CShort(pItmx.Type), pItmx.Title, pItmx.Details, _taskStatusList, pItmx.CreatedBy, pItmx.TaskStatusID, pItmx.Duration, "", pItmx.RemoteServerID, pItmx.CreatedName)
    End Function

#End Region

    Private Function GetCalendarEvents(startDate As Date, endDate As Date)
        ' The result is an untyped List(Of Reminder). After logging an exception, the function
        ' ends without a Return and so yields Nothing. leaveType stays 0 when both leave and
        ' time-off are enabled.
        Dim leaveType As Short
        Try
            Dim eventList As New List(Of Reminder)
            Dim taskArgs As New List(Of String)
            ' These codes pick the feature sets to fetch: "mt", "le", and "" with "ot" for tasks.
            ' The delete handler uses the same codes.
            If IS_MEETING_ENABLED Then
                taskArgs.Add("mt")
            End If
            If IS_LEAVE_ENABLED OrElse IS_TIMEOFF_ENABLED Then
                taskArgs.Add("le")
            End If
            If IS_TASK_ENABLED AndAlso PHost.IsTaskEnabled Then
                taskArgs.Add("")
                taskArgs.Add("ot")
            End If

            ' With every feature off, an empty list comes back and nothing is queried.
            If Not IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED AndAlso Not IS_REMINDER_ENABLED _
                AndAlso Not IS_MEETING_ENABLED AndAlso Not IS_TASK_ENABLED Then
                Return eventList
            End If

            ' Personal reminders are loaded only in mode "D" and only when reminders are enabled.
            ' Type 7 entries and module types "TR" and "OC" are dropped from them.
            If TaskMode = "D" AndAlso IS_REMINDER_ENABLED Then
                eventList = OMDB.GetReminder(UserServices.GetCurrentUserID(), startDate, endDate)
                If Not eventList Is Nothing Then
                    eventList = (From r In eventList
                                 Where Not r.Type = 7 AndAlso _
                                 Not r.ModuleType = "TR" AndAlso _
                                 Not r.ModuleType = "OC"
                                 Select r).ToList()
                End If
            End If

            ' When reminders are the only enabled feature, the meeting query is skipped. If
            ' GetReminder returned Nothing, Nothing is returned here.
            If Not IS_MEETING_ENABLED AndAlso Not IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED AndAlso Not IS_TASK_ENABLED AndAlso IS_REMINDER_ENABLED Then
                Return eventList
            End If

            ' leaveType is 2 for leave only and 1 for time-off only.
            If IS_LEAVE_ENABLED AndAlso Not IS_TIMEOFF_ENABLED Then
                leaveType = 2
            End If
            If Not IS_LEAVE_ENABLED AndAlso IS_TIMEOFF_ENABLED Then
                leaveType = 1
            End If

            ' The same date is passed as both start and end by the day loader. #1/1/1900# is the
            ' same no-date value that ProcessReminder tests for.
            Dim meetingList = ReminderActions.GetMeetingsForDate(TaskMode, TaskKey, UserServices.GetCurrentUserID(), startDate, endDate,
                                                 #1/1/1900#, taskArgs.ToArray(), True, leaveType)
            If Not meetingList Is Nothing AndAlso meetingList.Count > 0 Then
                ' The reminder list may be Nothing at this point, so it is created before the
                ' meetings are appended.
                If eventList Is Nothing Then eventList = New List(Of Reminder)
                eventList.AddRange(meetingList)
            End If


            Return eventList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Main Process to load reminder details
    ''' </summary>
    Private Sub LoadReminderforDate(pDate As Date)
        Try
            ' The room users are fetched once and reused by IsValidEvent for every event.
            Dim roomUsers = ReminderActions.GetRoomUsers(TaskMode, TaskKey)
            ' The time part is dropped so that the day comparison and _dcDate work on the calendar
            ' date alone.
            pDate = pDate.Date
            Me._dcDate = pDate 'Get current date            
            Dim reminderList = CType(GetCalendarEvents(pDate, pDate), List(Of Reminder))
            For Each pItmx As Reminder In reminderList
                ' Events are placed one at a time. Each insert shifts later rows, which is why
                ' ProcessReminder looks rows up by tag and not by a fixed index.
                If IsValidEvent(pDate, pItmx, roomUsers) Then
                    ProcessReminder(pItmx, pDate)
                End If
            Next pItmx

            Me.dgvReminder.FirstDisplayedScrollingRowIndex = 0
            Dim IsDateToday As Boolean = False
            Dim IsDateLessThanToday As Boolean = False
            ' The day difference sorts the view into past, today or future; each case styles and
            ' selects rows differently below.
            Dim dayDiff = DateDiff(DateInterval.Day, Now.Date, Me._dcDate)

            If dayDiff < 0 Then
                IsDateLessThanToday = True
            ElseIf dayDiff = 0 Then
                IsDateToday = True
            Else
                IsDateToday = False
            End If

            'Alter appearance of control & assign specific control properties if required
            Dim currentIndex = -1
            ' For a past date, every row is greyed and struck through, except leave rows that are
            ' not approved.
            For counter As Integer = 0 To Me.dgvReminder.RowCount - 1
                If IsDateLessThanToday Then
                    Me.dgvReminder.Item(2, counter).Style.BackColor = _disabledColor
                    With Me.dgvReminder.Item(2, counter)
                        ' A leave row is struck through only when it is approved, so pending or
                        ' refused leave stays readable.
                        If CType(Me.dgvReminder.Item(2, counter), BELREDOR.Common.ReminderTextAndImageCell).ReminderType = ReminderType.Leave Then
                            If CType(Me.dgvReminder.Item(2, counter), BELREDOR.Common.ReminderTextAndImageCell).IsLeaveApproved Then
                                .Style.Font = New Font(.InheritedStyle.Font, FontStyle.Strikeout)
                            End If
                        Else
                            .Style.Font = New Font(.InheritedStyle.Font, FontStyle.Strikeout)
                        End If
                    End With
                ElseIf IsDateToday Then
                    ' For today, the first row whose tag is at or after the current minute ends
                    ' the pass and becomes the selection; earlier rows are greyed. At 14:05 the
                    ' threshold is 845. Rows after the stop are left as they are.
                    If CInt(Me.dgvReminder.Item(0, counter).Tag) >= (Hour(Now.ToLocalTime()) * 60) + Minute(Now.ToLocalTime()) Then
                        currentIndex = counter
                        Exit For
                    Else
                        Me.dgvReminder.Item(2, counter).Style.BackColor = _disabledColor 'Grey out (ie. fade back color)..already passed time.

                        With Me.dgvReminder.Item(2, counter)
                            ' Untimed rows (tag -1) come before any real minute, so they get
                            ' greyed but are never struck through.
                            If CInt(Me.dgvReminder.Item(0, counter).Tag) <> -1 Then
                                If CType(Me.dgvReminder.Item(2, counter), BELREDOR.Common.ReminderTextAndImageCell).ReminderType = ReminderType.Leave Then
                                    If CType(Me.dgvReminder.Item(2, counter), BELREDOR.Common.ReminderTextAndImageCell).IsLeaveApproved Then
                                        .Style.Font = New Font(.InheritedStyle.Font, FontStyle.Strikeout)
                                    End If
                                Else
                                    .Style.Font = New Font(.InheritedStyle.Font, FontStyle.Strikeout)
                                End If
                            End If
                        End With
                    End If
                Else
                    Me.dgvReminder.Item(2, counter).Style.BackColor = BACKGROUND_COLOR
                    ' For a future date, the first row that has any value becomes the selection.
                    If currentIndex = -1 AndAlso Not Me.dgvReminder.Item(2, counter).Value = Nothing Then
                        currentIndex = counter
                    End If
                End If
            Next counter
            'Based on the condition load the appropriate item
            If IsDateToday Then 'Build 7
                ' This uses the row found at or after the current minute. If none was found, the
                ' last row is used.
                If currentIndex = -1 Then currentIndex = Me.dgvReminder.RowCount - 1
                ' If no row reached the current minute, the last row is selected, which keeps the
                ' view at the end of the day.
                Me.dgvReminder.CurrentCell = Me.dgvReminder.Rows(currentIndex).Cells(2)
                Me.dgvReminder.Rows(currentIndex).Selected = True
                Me.dgvReminder.FirstDisplayedScrollingRowIndex = currentIndex
                Me.CurrentRowIndex = currentIndex
            Else
                ' For a past date, or a future date with no event rows, the first row is selected.
                currentIndex = IIf(currentIndex <> -1, currentIndex, 0)
                Me.dgvReminder.CurrentCell = Me.dgvReminder.Rows(currentIndex).Cells(2)
                Me.dgvReminder.Rows(currentIndex).Selected = True
                Me.dgvReminder.FirstDisplayedScrollingRowIndex = currentIndex
                Me.CurrentRowIndex = currentIndex
            End If

            SetDateToDayRomeBox(pDate)
            ' The header is refreshed only after the grid is filled. It calls the page script
            ' "updatedayheader" with the formatted date.
            webWeekCalendar.Document.InvokeScript("updatedayheader", New String() {ReminderActions.GetDateFormatForNotification(Me._dcDate)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblDeleteReminder_Click(sender As Object, e As System.EventArgs) Handles lblDeleteReminder.Click
        Try
            ' The id, remote server and type all come from _iCalendar, not from the grid's
            ' selected row.
            Dim eventId = _iCalendar.GetEventID()
            Dim remoteServerId = _iCalendar.GetRemoteServerID()
            ' Meetings, own tasks, tasks and leave are deleted through DeleteEventMeeting with the
            ' same module codes used to fetch them. Every other type is deleted through
            ' DeleteReminder.
            Select Case _iCalendar.GetEventType()
                Case ReminderType.Meeting
                    DeleteEventMeeting(eventId, "mt", remoteServerId)

                Case ReminderType.OwnTask
                    DeleteEventMeeting(eventId, "ot", remoteServerId)

                Case ReminderType.Task
                    DeleteEventMeeting(eventId, String.Empty, remoteServerId)

                Case ReminderType.Leave
                    DeleteEventMeeting(eventId, "le", remoteServerId)
                Case Else

                    DeleteReminder()
            End Select


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleDeleteReminderImage(val As Boolean)
        Try
            ' When enabled, the icon is drawn at full opacity; when disabled, at half.
            Dim opacityInterval As Decimal = CDec(1.0)

            _opacityDeleteReminder = val
            If Not _opacityDeleteReminder Then
                opacityInterval = CDec(0.5)
            End If

            ' The source resource is disposed at End Using, so the label keeps only the image
            ' returned by ChangeOpacity.
            Using deleteImage = My.Resources.delete2
                Dim oldImage = Me.lblDeleteReminder.Image
                Me.lblDeleteReminder.Image = ChangeOpacity(deleteImage, opacityInterval)
                ' The previous label image is disposed only when it is not the object now shown,
                ' which keeps the displayed image usable.
                If oldImage IsNot Nothing AndAlso oldImage IsNot Me.lblDeleteReminder.Image Then oldImage.Dispose()
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Right Mouse click event handler to show context menu - recurrence reminder event
    ''' </summary>
    Private Sub dgvReminder_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dgvReminder.MouseDown
        Try
            Dim isCommentAdded As Boolean = False

            ' Any mouse press turns the delete icon back to full opacity before the button is
            ' checked.
            ToggleDeleteReminderImage(True)

            If e.Button = MouseButtons.Right Then
                ' The row under the pointer is found by hit test, and the current cell is moved
                ' there when it differs, so menu actions apply to the row that was right-clicked.
                CurrentRowIndex = Me.dgvReminder.CurrentCell.RowIndex
                Dim hitTestInfo = Me.dgvReminder.HitTest(e.Location.X, e.Location.Y)
                Dim eventType As Short = CType(Me.dgvReminder.Item(2, hitTestInfo.RowIndex), ReminderTextAndImageCell).ReminderType
                Dim moduleType As String = CType(Me.dgvReminder.Item(2, hitTestInfo.RowIndex), ReminderTextAndImageCell).ModuleType
                'If user clicks and just right to show the context menu (what we need is to select particular row)
                If CurrentRowIndex <> hitTestInfo.RowIndex Then Me.dgvReminder.CurrentCell = Me.dgvReminder.Rows(hitTestInfo.RowIndex).Cells(2)

                ResetContextMenus()

                ' Menu items are shown only for a row with text in column 2. For an empty row,
                ' only the separator logic runs.
                If Not String.IsNullOrEmpty(Me.dgvReminder.Item(2, hitTestInfo.RowIndex).Value.ToString.Trim()) Then
                    ' Open is offered only for events without a module type.
                    If String.IsNullOrEmpty(moduleType) Then
                        Me.mnuOpenEvent.Visible = True
                    End If

                    Me.mnuDuplicateEvent.Visible = True
                    Me.mnuDeleteEvent.Visible = True

                    Select Case eventType
                        Case ReminderType.Meeting
                            ' Meeting delete depends on the cell's permission flag. Leave delete
                            ' does too, unless the leave is self-approved, in which case delete
                            ' stays visible.
                            mnuDeleteEvent.Visible = CType(Me.dgvReminder.Item(2, hitTestInfo.RowIndex), ReminderTextAndImageCell).HavePermission
                        Case ReminderType.Leave
                            'No delete for owner initiated event (on start / end)
                            If Not CType(Me.dgvReminder.Item(2, hitTestInfo.RowIndex), ReminderTextAndImageCell).IsSelfApproval Then
                                mnuDeleteEvent.Visible = CType(Me.dgvReminder.Item(2, hitTestInfo.RowIndex), ReminderTextAndImageCell).HavePermission
                            End If
                        Case Else

                    End Select

                    ShowDiscussMenu(eventType)

                    ' This flag tells ShowEditEventSepMenu that event items were added above the
                    ' separator.
                    isCommentAdded = True
                End If

                ShowEditEventSepMenu(isCommentAdded)

                ' The menu opens at the click point relative to the grid.
                mnuReminder.Show(Me.dgvReminder, New Point(e.X, e.Y))

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
