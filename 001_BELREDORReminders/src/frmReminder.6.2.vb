' Places single events into the daily grid dgvReminder and switches the calendar between daily,
' weekly and month views. It also drives the embedded browser calendar by calling named page
' scripts through InvokeScript. The methods share _dcDate (the day being shown), _calendarViewType
' ("D", "W" or empty) and _iCalendar. A view change builds the calendar object, resets the
' controls, shows the chosen view, saves the choice on a pool thread and then tells the page which
' view is active. Every method catches its own exceptions and logs them through LogData, so no
' error reaches the caller.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.User.OMUser
Imports BELREDOR.Leave.Admin
Imports BELREDOR.Leave.Admin.DTO
Imports DDay.iCal
Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports BELREDOR.Reminders.frmAppointment

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : this will update the event in the daily view grid
    ''' Inputs    : CurrentReminderDate, Title, Description, ReminderUser, havePermission
    ''' Outputs   : the event displayed in the daily view grid
    ''' Created   : 20/05/09
    ''' *************************************************************
    ''' </summary>
    Public Sub UpdateEventInDailyView(eventID As Long, eventDate As Date, eventTitle As String, eventDescription As String,
                                      eventType As Short, isRepeat As Boolean,
                                      Optional reminderUsers As String = "", Optional havePermissionToEdit As Boolean = False,
                                      Optional projectName As String = "", Optional organizer As Long = 0, Optional createdBy As Long = 0,
                                      Optional eventStatusID As Long = 0, Optional moduleID As Long = 0, Optional duration As Long = 0,
                                      Optional remoteServerID As Long = 0, Optional createdName As String = "", Optional roomUsers() As Long = Nothing)

        Dim ereminderDate As Date = eventDate
        ' The event's date is compared with this copy of _dcDate, the day the grid is showing.
        Dim currentRptDate As Date = _dcDate
        ' The display title is built once here and then drawn by whichever branch of the row scan
        ' below places the event.
        Dim eventTitle1 As String = ReminderActions.GetEventDisplayTitle(eventType, eventTitle, eventDescription,
                                                                         _taskStatusList, createdBy, eventStatusID, duration, "", remoteServerID, createdName)
        Dim createNewRowFirst As Boolean = False
        Dim seq As Integer = -1
        Try

            ' Events that IsValidProject rejects for the current TaskMode and TaskKey are never
            ' drawn in the grid.
            If ReminderActions.IsValidProject(TaskMode, TaskKey, eventType, projectName, organizer, createdBy, roomUsers) = False Then Exit Sub

            ' A result of -1 means no grid row holds this event yet, so insertAtTheLastRow becomes
            ' True and the event is treated as new.
            seq = GetRowByReminderID(eventID, eventType, remoteServerID)
            Dim insertAtTheLastRow = If(seq = -1, True, False)

            ' For a stored event, the row is looked up before its old display is cleared, so that
            ' a redraw does not leave a second copy of the event in the grid.
            If eventID > 0 Then seq = GetRowByReminderID(eventID, eventType, remoteServerID)
            If eventID > 0 Then ClearReminderByReminderID(eventID, ereminderDate, eventType, True, 0)

            ' A non-repeating event dated on another day than the shown one is not drawn, while a
            ' repeating event goes on to be placed by its time of day.
            If DateDiff(DateInterval.Day, ereminderDate.Date, currentRptDate.Date) > 0 OrElse DateDiff(DateInterval.Day, ereminderDate.Date, currentRptDate.Date) < 0 Then
                If isRepeat = False Then Exit Sub

            End If
            If ereminderDate.Date <> currentRptDate.Date Then
                If isRepeat = False Then Exit Sub

            End If

            ' Despite its name, this holds the minutes from midnight to the start of the event's
            ' hour, for example 14:35 gives 14 * 60 = 840. GetRowByTag uses it to find the hour's
            ' block row.
            Dim currentMiliseconds As Integer = ereminderDate.Hour * 60

            'Get rep
            Dim tmpReminderDate = ModRemind.ConvertFullDate(ereminderDate)
            ' True for an event at exactly midnight, for example 00:00 gives hour 0 and minute 0.
            Dim isDisplay12 As Boolean = tmpReminderDate.Contains("00:00:00") OrElse (currentMiliseconds = 0 AndAlso Minute(ereminderDate) = 0)

            Dim blockID As Integer
            ' A midnight event that already has a row starts from that row. If the row's
            ' first-column tag is not "-1", an empty row from GetEmptyRowByTag is used instead and
            ' createNewRowFirst marks that a row must be inserted.
            If isDisplay12 AndAlso insertAtTheLastRow = False Then
                blockID = seq
                If insertAtTheLastRow = False AndAlso dgvReminder(0, seq).Tag.ToString().Equals("-1") = False Then
                    blockID = GetEmptyRowByTag()
                    createNewRowFirst = True
                End If
            Else
                blockID = GetRowByTag(currentMiliseconds)
            End If
            ' Keeps the starting row so that on-the-hour events can be drawn there after the scan
            ' has moved blockID forward.
            Dim seqStandBy = blockID


            Dim isMeeting = ReminderActions.IsMeeting(eventType)


            ' Each pass looks at the row just below blockID and allows up to 59 minute rows after
            ' the block row.
            For i As Integer = 1 To 59

                'Get reminder minutes
                If dgvReminder(0, blockID + 1).Value = Nothing Then
                    ' The row's minute is read from column 1, or from the cell's dvalue when
                    ' column 1 does not hold a number.
                    Dim row As String = dgvReminder(1, blockID + 1).Value
                    If Not IsNumeric(row) Then
                        row = CType(dgvReminder(2, blockID + 1), ReminderTextAndImageCell).dvalue
                    End If

                    'Add several types of reminder at the 1 minutes
                    If CInt(row) = Minute(ereminderDate) Then
                        If String.IsNullOrEmpty(dgvReminder(2, blockID + 1).Value) = True Then
                            DisplayIconAndText(blockID + 1, eventType, eventTitle1, ereminderDate, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                            Exit For
                        Else

                            ' A new type-7 event at exactly midnight gets a fresh row inserted at
                            ' the block row itself.
                            If insertAtTheLastRow = True AndAlso currentMiliseconds = 0 AndAlso Minute(ereminderDate) = 0 AndAlso eventType = 7 Then
                                AddNewRow(blockID, ereminderDate, False)
                                DisplayIconAndText(blockID, eventType, eventTitle1, ereminderDate, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                                Exit For
                            ElseIf insertAtTheLastRow = True AndAlso String.IsNullOrEmpty(dgvReminder(2, blockID + 1).Value) = False Then
                                AddNewRow(blockID + 1, ereminderDate, True)
                                DisplayIconAndText(blockID + 1, eventType, eventTitle1, ereminderDate, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                                Exit For
                            ElseIf insertAtTheLastRow = False AndAlso (CType(dgvReminder(2, blockID + 1), ReminderTextAndImageCell).ReminderID <> eventID OrElse CType(dgvReminder(2, blockID + 1), ReminderTextAndImageCell).RemoteServerID <> remoteServerID) Then
                                GoTo JUMP_TO_NEXT_ROW
                            Else
                                ' Reaching this point means the row already belongs to this event,
                                ' so it is redrawn in place.
                                DisplayIconAndText(blockID + 1, eventType, eventTitle1, ereminderDate, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                                Exit For
                            End If
                        End If
                    ElseIf CInt(row) > Minute(ereminderDate) Then
                        ' On-the-hour events go to the saved block row. A row is inserted first
                        ' only for a new event or when createNewRowFirst was set.
                        If Format(Minute(ereminderDate), "00") = "00" Then
                            If insertAtTheLastRow OrElse createNewRowFirst Then
                                If tmpReminderDate.Contains("00:00:00") OrElse currentMiliseconds = 0 Then
                                    AddNewRow(seqStandBy, ereminderDate, False)
                                Else
                                    ' When the block row already has text, the event goes into a
                                    ' new row just below it.
                                    If insertAtTheLastRow AndAlso String.IsNullOrEmpty(dgvReminder(2, seqStandBy).Value) = False Then
                                        seqStandBy = seqStandBy + 1
                                        AddNewRow(seqStandBy, ereminderDate, True)
                                    End If
                                End If

                            End If

                            DisplayIconAndText(seqStandBy, eventType, eventTitle1, ereminderDate, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                            Exit For
                        Else
                            AddNewRow(blockID + 1, ereminderDate, True)
                            DisplayIconAndText(blockID + 1, eventType, eventTitle1, ereminderDate, True, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, 0, remoteServerID)
                            Exit For
                        End If


                    End If
                Else
                    ' The scan has reached a row whose first column is filled, so the event goes
                    ' either at the block row for an on-the-hour time or into a new row at the
                    ' current position.
                    If Format(Minute(ereminderDate), "00") = "00" Then
                        If insertAtTheLastRow AndAlso currentMiliseconds = 0 AndAlso Minute(ereminderDate) = 0 AndAlso eventType = 7 Then
                            AddNewRow(seqStandBy, ereminderDate, False)
                        ElseIf eventID = 0 AndAlso String.IsNullOrEmpty(dgvReminder(2, seqStandBy).Value) = False Then
                            seqStandBy = seqStandBy + 1
                            AddNewRow(seqStandBy, ereminderDate, True)
                        End If

                        DisplayIconAndText(seqStandBy, eventType, eventTitle1, ereminderDate, False, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                        Exit For
                    Else
                        AddNewRow(blockID + 1, ereminderDate, True)
                        DisplayIconAndText(blockID + 1, eventType, eventTitle1, ereminderDate, True, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                        Exit For
                    End If
                End If
' Jump target for the skip case, so that only the row pointer advances on that path.
JUMP_TO_NEXT_ROW:
                blockID = blockID + 1
                ' If no row remains below, a row is appended and the event drawn there. This keeps
                ' blockID + 1 inside the grid on the next pass.
                If blockID + 1 > dgvReminder.RowCount - 1 Then
                    AddNewRow(blockID + 1, ereminderDate, True)
                    DisplayIconAndText(blockID + 1, eventType, eventTitle1, ereminderDate, True, Nothing, isRepeat, eventID, reminderUsers, havePermissionToEdit, moduleID, remoteServerID)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and not rethrown, so callers cannot tell whether the event was
            ' drawn.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : set date to date box.
    ''' Created   : 13/12/13 
    ''' *************************************************************
    ''' </summary>
    Private Sub SetDateToDayRomeBox(dt As Date)
        Try
            ' The date is formatted and passed to the page script setdayviewdatetbox, so the
            ' browser document must already be loaded.
            Dim currentDate = TaskActions.DisplayRomeDateOnlyFormat(dt)
            webWeekCalendar.Document.InvokeScript("setdayviewdatetbox", New String() {currentDate})
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Goto next day
    ''' Created   : 04/02/14
    ''' *************************************************************
    ''' </summary>
    Public Sub GoNextDay()
        Try
            ' Moves the shared _dcDate forward by one day and then rebuilds the day view for it.
            _dcDate = DateAdd(DateInterval.Day, 1, _dcDate)
            LoadDayViewCalendar()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Goto previous day
    ''' Created   : 04/02/14
    ''' *************************************************************
    ''' </summary>
    Public Sub GoPreviousDay()
        Try
            ' Same as GoNextDay, but one day back.
            _dcDate = DateAdd(DateInterval.Day, -1, _dcDate)
            LoadDayViewCalendar()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Get the event type of the current row
    ''' Created   : 06/01/14
    ''' *************************************************************
    ''' </summary>
    Public Function GetDayEventType() As Short
        Try
            ' Returns -1 when the grid has no current cell. If an exception occurs, the function
            ' falls through and returns 0, the default value for Short.
            Dim entype As Short = -1
            If dgvReminder.CurrentCell IsNot Nothing Then
                entype = CType(dgvReminder(2, dgvReminder.CurrentCell.RowIndex), ReminderTextAndImageCell).ReminderType
            End If

            Return entype
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : This will DismissReminder
    ''' Created   : 06/01/14
    ''' *************************************************************
    ''' </summary>
    Public Sub DismissDayEvent(eventID As Long, eventType As String, Optional remoteServerID As Long = 0)
        Try
            ' A negative row index means the event is not in the grid, so nothing is changed.
            Dim seq = GetRowByReminderID(eventID, eventType, remoteServerID)
            If seq < 0 Then Exit Sub

            Dim col As DataGridViewCell = dgvReminder(2, seq)
            If col Is Nothing Then Exit Sub

            ' Type 10 events are struck through only when IsLeaveApproved is set, while every
            ' other type is struck through at once. The new font is built from the inherited font,
            ' so the family and size stay the same.
            If (CType(dgvReminder(2, seq), ReminderTextAndImageCell).ReminderType = 10) Then
                If (CType(dgvReminder(2, seq), ReminderTextAndImageCell).IsLeaveApproved) Then
                    col.Style.Font = New Font(col.InheritedStyle.Font, FontStyle.Strikeout)
                End If
            Else
                col.Style.Font = New Font(col.InheritedStyle.Font, FontStyle.Strikeout)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : This Sub Load the calendar view saved in the settings
    ''' Created   : 07/01/14
    ''' *************************************************************
    ''' </summary>
    Private Sub LoadCalendarView()
        Try
            ' Project menus and the task filter state are loaded before a view is chosen.
            LoadProjectMenus("")
            LoadTaskSettings()

            Dim strCalendarView = OMDB.GetSettingsValue("CalendarView", "", False)
            ' Only a stored "D" opens the day view, and any other value, including the empty
            ' default, opens the weekly view.
            If strCalendarView = "D" Then
                DayViewClick()
            Else
                WeeklyViewClick()
            End If

            Dim isEnableModeTask = PHost.IsTaskEnabled
            mnuFilterTask.Visible = isEnableModeTask
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Load calendar events
    ''' Created   : 09/01/14
    ''' *************************************************************
    ''' </summary>
    Private Sub LoadCalendarEvents()
        Try
            ' The weekly load passes True and then sets the date box. Any other view type rebuilds
            ' the daily grid.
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
    ''' ************************************************************
    ''' Purpose   : Reload the events of the current view (daily, weekly)
    ''' Created   : 08/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub ReloadEvents()
        Try
            ' Unlike LoadCalendarEvents, the weekly reload passes False and the daily reload
            ' rebuilds the whole day view. Afterwards the page's loading image is toggled with
            ' "0".
            If _calendarViewType = "W" Then
                LoadWeeklyEvents(False)
            Else
                LoadDayViewCalendar()
            End If
            webWeekCalendar.Document.InvokeScript("togglelodingimg", New String() {0})
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Show dropdownmenu project when the user click on the PillLabel Control
    ''' Created   : 09/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub lblCalendarView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblProjectName.MouseDown
        Try
            mnuProject.Show(lblProjectName, lblProjectName.DropDownOrigin)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Hide the datagridview and the label behind.
    ''' Created   : 09/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub RestCalendarView()

        Try
            ' Clearing _calendarViewType lets the Show methods set it again. DayViewClick and
            ' WeeklyViewClick also compare against it before switching views.
            dgvReminder.Visible = False
            lblHideScrollbar.Visible = False
            _calendarViewType = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Load and show the daily view of calendar
    ''' Created   : 08/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub ShowDailyCalendarView()

        Try
            ' The view type is set before LoadCalendarEvents, because that method branches on it.
            _calendarViewType = "D"

            lblHideScrollbar.Visible = True
            webWeekCalendar.Document.InvokeScript("changecalendarview", New String() {"1"})
            ' In day view the browser shrinks to an 80-pixel strip at the top, and the grid and
            ' the lblHideScrollbar label are brought in front of it.
            webWeekCalendar.Dock = DockStyle.Top
            webWeekCalendar.Height = 80


            dgvReminder.Visible = True
            dgvReminder.BringToFront()
            lblHideScrollbar.BringToFront()

            LoadCalendarEvents()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : This method will load the weeky calendar
    ''' Created   : 08/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub ShowWeeklyCalendarView()

        Try
            _calendarViewType = "W"
            ' In weekly view the browser fills the form. The grid stays hidden from the earlier
            ' RestCalendarView call.
            webWeekCalendar.Dock = DockStyle.Fill
            webWeekCalendar.Document.InvokeScript("changecalendarview", New String() {"0"})
            LoadCalendarEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Save the calendar view type DB
    ''' Created   : 09/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub SaveCalendarView(calendarType As String)
        Try
            OMDB.SaveSettingstoDB("CalendarView", calendarType)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub MonthViewClick(Optional startup As Boolean = False, Optional openLeavesToApprove As Boolean = False)
        Try
            'Save Settings for Hidden calendar month
            _host.SetCalendarMonthView(True)
            ReminderActions.OpenMonthViewCalendar(startup, openLeavesToApprove)
            AddMonthViewHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddMonthViewHandlers()
        Try
            ' Nothing is wired when the month form is missing or disposed. Removing the handlers
            ' first means repeated calls do not attach each handler twice.
            If ModRemind.CALENDAR_MONTH_VIEW_FORM Is Nothing OrElse ModRemind.CALENDAR_MONTH_VIEW_FORM.IsDisposed Then Exit Sub

            RemoveMonthViewHandlers()
            AddHandler ModRemind.CALENDAR_MONTH_VIEW_FORM.ClickMenuFilter, AddressOf OnClickMenuFilter
            AddHandler ModRemind.CALENDAR_MONTH_VIEW_FORM.AssignEventSortOrder, AddressOf OnAssignEventSortOrder
            AddHandler ModRemind.CALENDAR_MONTH_VIEW_FORM.SetChatroomValue, AddressOf OnSetChatroomValue
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveMonthViewHandlers()
        Try
            If ModRemind.CALENDAR_MONTH_VIEW_FORM Is Nothing OrElse ModRemind.CALENDAR_MONTH_VIEW_FORM.IsDisposed Then Exit Sub

            RemoveHandler ModRemind.CALENDAR_MONTH_VIEW_FORM.ClickMenuFilter, AddressOf OnClickMenuFilter
            RemoveHandler ModRemind.CALENDAR_MONTH_VIEW_FORM.AssignEventSortOrder, AddressOf OnAssignEventSortOrder
            RemoveHandler ModRemind.CALENDAR_MONTH_VIEW_FORM.SetChatroomValue, AddressOf OnSetChatroomValue
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' These forwarders let month-view events reach this form's methods, and they log any exception
    ''' instead of passing it back to the month form.
    ''' </summary>
    Private Sub OnAssignEventSortOrder(eventDate As Date, cEventList As List(Of BELREDOR.OMDB.DTO.Reminder))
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

    Private Sub OnSetChatroomValue(projectmode As String, key As String)
        Try
            ' Selects the first project menu item whose Name equals key, as if the user had
            ' clicked it.
            For Each i In mnuProject.Items
                Dim project = TryCast(i, ToolStripMenuItem)

                If project IsNot Nothing AndAlso project.Name = key Then
                    OnProjectClick(CType(project, ProjectToolStripMenuItem), True)
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub OnDuplicateMeetingFromMonthView(currentEventID As String, currentEventType As String)
        Try
            ' The string arguments are converted with CLng and CShort, so text that is not numeric
            ' throws and is logged.
            ReminderActions.DuplicateMeeting(CLng(currentEventID), CShort(currentEventType), TaskMode, TaskKey, True, "", Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub OnClickMenuFilter(enable As Boolean, type As String, isfiltermenuclick As Boolean)
        Try
            ' Each known filter name is passed to MenuEventClicked unchanged. Any other name is
            ' ignored.
            Select Case type
                Case "TaskInCalendar"
                    MenuEventClicked("TaskInCalendar", isfiltermenuclick)
                Case "ReminderInCalendar"
                    MenuEventClicked("ReminderInCalendar", isfiltermenuclick)
                Case "MeetingInCalendar"
                    MenuEventClicked("MeetingInCalendar", isfiltermenuclick)
                Case "LeaveInCalendar"
                    MenuEventClicked("LeaveInCalendar", isfiltermenuclick)
                Case "TimeOffInCalendar"
                    MenuEventClicked("TimeOffInCalendar", isfiltermenuclick)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub OnOpenMeetingFromMonthView(currentdate As String, isFromMonthview As Boolean)
        Try
            ' Opens a meeting window for type 7 with event ID 0 on the date string that the month
            ' view supplied.
            ReminderActions.OpenMeeting(0, 7, TaskMode, TaskKey, False, currentdate, Nothing, isFromMonthview, 0, 0, "", 0, "", False, Nothing, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DayViewClick()
        Try
            ' Clicking the view that is already active does nothing.
            If _calendarViewType = "D" Then Exit Sub

            ' A new DailyCalendar bound to this form replaces the previous calendar object before
            ' the controls are reset.
            _iCalendar = New DailyCalendar(Me)
            RestCalendarView()
            ShowDailyCalendarView()
            ' The choice is saved on a pool thread so the database write does not hold up the UI.
            ' SaveCalendarView logs its own errors.
            ThreadPool.QueueUserWorkItem(AddressOf SaveCalendarView, "D")
            ' The page is told which view is active so it can mark the matching control.
            webWeekCalendar.Document.InvokeScript("activecalendarview", New String() {"D"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub WeeklyViewClick()
        Try
            If _calendarViewType = "W" Then Exit Sub

            _iCalendar = New WeeklyCalendar(Me)
            RestCalendarView()
            ShowWeeklyCalendarView()
            ThreadPool.QueueUserWorkItem(AddressOf SaveCalendarView, "W")
            webWeekCalendar.Document.InvokeScript("activecalendarview", New String() {"W"})
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub HideMonthview()
        Try
            ' This branch runs only when the flag is True, so the script always receives
            ' CBit(False) from here.
            If _host.IsHideCalendarMonthViewDisplay Then
                webWeekCalendar.Document.InvokeScript("togglemonthviewimg", New String() {CBit(Not _host.IsHideCalendarMonthViewDisplay)})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub LoadTaskSettings()
        Try
            ' When the setting is absent, the default True is used, so tasks are shown until they
            ' are switched off.
            Dim isTaskEnable As String = OMDB.GetSettingsValue("TaskInCalendar", True, False)
            mnuFilterTask.Checked = CBoolean(isTaskEnable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Write the weekly view html to the browser control
    ''' Created   : 09/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            ' The weekly HTML is written only when the browser has no document yet. It is set as
            ' DocumentText and also written directly.
            If webWeekCalendar.Document Is Nothing Then
                Dim html As String = String.Format("<html><body>{0}</body></html>", GetWeeklyViewHtml())
                webWeekCalendar.DocumentText = html
                webWeekCalendar.Document.Write(html)
            End If

            ' The scripting object is assigned once so that page script can call into
            ' _calendarScript through window.external.
            If webWeekCalendar.ObjectForScripting Is Nothing Then
                webWeekCalendar.ObjectForScripting = _calendarScript
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' ************************************************************
    ''' Purpose   : Set css and js for the browser control 
    ''' Created   : 14/01/2014
    ''' *************************************************************
    ''' </summary>
    Private Sub AssignStyleSheet(wBrowser As WebBrowser)
        Try
            Dim browserName = wBrowser.Name
            ' Creates a stylesheet through MSHTML and fills it with the scrollbar CSS followed by
            ' the calendar styles. The late-bound CObj call sets cssText.
            CObj(CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)).cssText = GetCustomScrollbarMinCSS() + vbCrLf + HtmlHelper.GetCalendarStyles()

            ' The calendar and scrollbar scripts are appended to the head in one script element.
            ' init is invoked last, after the scripts and the extra stylesheet are in the page.
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptExt As HtmlElement = wBrowser.Document.CreateElement("script")
            CType(scriptExt.DomElement, mshtml.IHTMLScriptElement).text = HtmlHelper.GetCalendarJS() + vbCrLf + GetCustomScrollbarJS(True)
            head.AppendChild(scriptExt)
            AppendStyleSheet(wBrowser)
            wBrowser.Document.InvokeScript("init", New String() {GetCustomScrollbarTheme()})
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

End Class
