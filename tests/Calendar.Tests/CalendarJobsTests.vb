Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports BELREDOR.Host
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.Reminders
Imports Xunit

' The plug-ins keep their state in shared fields: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The calendar (001) and leave (005) plug-ins as the client program joins them: the host's AddPlugin (Init with the
''' host and the user's folder, here a temp folder). The test plays the server: it takes the requests the plug-ins send
''' and hands back the answers.
''' </summary>
Public Class CalendarJobsTests
    Implements IDisposable

    Private Const Me_ As Long = 7
    Private ReadOnly _config As String = IO.Path.Combine(IO.Path.GetTempPath(), "calendar-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _calendar As New ReminderModule
    Private ReadOnly _leave As New Leave.Admin.LeaveModule
    Private ReadOnly _sent As New BlockingCollection(Of Message)
    Private ReadOnly _onSend As TaskEventHandlers.BeforeTaskSendMessageEventHandler = Sub(id, type, msg) _sent.Add(msg)

    Public Sub New()
        ' The user's folder (ApplicationData) is XDG_CONFIG_HOME under Mono.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _config)
        _host.CurrentUser = New User.UserInfo With {.UserId = Me_, .Key = "7", .JKey = New Jid("7@srv"), .Name = "ann", .DisplayName = "Ann",
                                                    .UserStatus = User.UserStatus.Busy}
        AddHandler TaskEventHandlers.BeforeTaskSendMessage, _onSend
        _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {PluginNames.REMINDER, PluginNames.MEETING}, .Module = _calendar,
                        .Assembly = GetType(ReminderModule).Assembly, .ListClassName = PluginListClassNames.REMINDER, .DetailClassName = PluginDetailClassNames.REMINDER})
        _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {PluginNames.LEAVE_ADMIN}, .Module = _leave, .Assembly = GetType(Leave.Admin.LeaveModule).Assembly})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler TaskEventHandlers.BeforeTaskSendMessage, _onSend
        ReminderScheduler.EndTimer()
        _calendar.SignOff()
        ' The leave module keeps its OT.db3 until SignOff, else the next test's leave calls reach this test's file.
        _leave.SignOff()
        SQLiteConnection.ClearAllPools()
    End Sub

    Private Function NextRequest(type As String) As Message
        Dim m As Message = Nothing
        Do
            Assert.True(_sent.TryTake(m, 10000), "the plug-in sent no " & type)
        Loop Until m.GetAttribute("tasktype") = type
        Return m
    End Function

    Private Shared Function Uid() As Long
        Return User.UserServices.GetCurrentUserID()
    End Function

    <Fact>
    Public Sub FormsFindTheResourcesTheirDesignersRead()
        For Each make In New Func(Of Windows.Forms.Form)() {Function() New AddMeeting(0, ModRemind.ReminderType.Meeting), Function() New ReminderNotification,
                                                          Function() New frmReminderDisplay("Ann", "Call Bob", "10:00"), Function() New CalendarMonthView, Function() New CalendarSetting,
                                                          Function() New frmAddReminder, Function() New Leave.Admin.LeaveManagement}
            Using f = make()
                Assert.NotNull(f.Icon)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CalendarListContextMenuActs()
        _host.OpenListForm(PluginListClassNames.REMINDER)
        Dim list = CType(_host.ActiveList.ListForm, frmReminder)
        list.Show()
        Try
            ' New opens the event window; Sync asks the server for the events.
            list.mnuNewEvent.PerformClick()
            Assert.Single(Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)())
            list.mnuSyncReminder.PerformClick()
            Assert.Equal("PROJECT", NextRequest("PROJECT").GetAttribute("tasktype"))
        Finally
            For Each f In Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)().ToList()
                f.Dispose()
            Next
            list.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub NewEventAskedForAUserOpensTheEventWindow()
        ' Another plug-in asks the calendar for a new event with a user (user ids run past 32767).
        Dim ask As New Message With {.Id = "40000@srv"}
        ask.SetAttribute("newtask", "1")
        _calendar.OnReceived(ask)
        Try
            Assert.Single(Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)())
        Finally
            For Each f In Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)().ToList()
                f.Dispose()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub PersonalRemindersAreListedInTheDayList()
        ' Two reminders of today as the reminder dialog saves them (they have no module id).
        For Each r In {"Dentist", "Lunch"}
            ReminderActions.AddReminder("", 0, r, Today.AddHours(If(r = "Lunch", 12, 10)).ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "", "0", "0", "")
        Next
        _host.OpenListForm(PluginListClassNames.REMINDER)
        Dim list = CType(_host.ActiveList.ListForm, frmReminder)
        list.Show()
        Try
            list.DayViewClick()
            Dim listed = list.dgvReminder.Rows.Cast(Of Windows.Forms.DataGridViewRow)().Select(Function(row) CStr(row.Cells(2).Value)).ToList()
            Assert.Contains("Dentist", listed)
            Assert.Contains("Lunch", listed)
        Finally
            list.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CtrlSAndCtrlIOnTheCalendarOpenSettingsAndInformation()
        _host.OpenListForm(PluginListClassNames.REMINDER)
        Dim list = CType(_host.ActiveList.ListForm, frmReminder)
        Dim shown As New List(Of String)
        AddHandler _host.ScreenShown, Sub(n) shown.Add(n)
        Try
            For Each k In {Windows.Forms.Keys.S, Windows.Forms.Keys.I}
                GetType(Windows.Forms.Control).GetMethod("OnPreviewKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                    Invoke(list.Controls.Find("webWeekCalendar", True)(0), {New Windows.Forms.PreviewKeyDownEventArgs(Windows.Forms.Keys.Control Or k)})
            Next
            Assert.Equal({PluginNames.SETTINGS, PluginNames.INFORMATION}, shown)
        Finally
            list.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CtrlNAMinuteAfterCtrlROnTheDayListOpensNoNewMeeting()
        _host.OpenListForm(PluginListClassNames.REMINDER)
        Dim list = CType(_host.ActiveList.ListForm, frmReminder)
        list.Show()
        Dim keyDown = GetType(Windows.Forms.Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Try
            keyDown.Invoke(list.dgvReminder, {New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.Control Or Windows.Forms.Keys.R)})
            ' A minute (and 0.2 s) passes before Ctrl+N: no chord, so it goes to the Notes tab.
            Dim pressed = GetType(frmReminder).GetField("_parentPluginKeyTime", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            pressed.SetValue(list, CDate(pressed.GetValue(list)).AddSeconds(-60.2))
            keyDown.Invoke(list.dgvReminder, {New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.Control Or Windows.Forms.Keys.N)})
            Assert.Empty(Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)())
        Finally
            For Each f In Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)().ToList()
                f.Dispose()
            Next
            list.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AltNOnTheDayListOpensANewEventAtTheSelectedSlot()
        ReminderActions.AddReminder("r4", 0, "Dentist", Today.AddHours(20).ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "", "0", "0", "")
        _host.OpenListForm(PluginListClassNames.REMINDER)
        Dim list = CType(_host.ActiveList.ListForm, frmReminder)
        list.Show()
        Try
            list.DayViewClick()
            ' The reminder's slot is selected and Alt+N pressed: a new event for that slot, not the reminder.
            list.dgvReminder.CurrentCell = list.dgvReminder.Rows.Cast(Of Windows.Forms.DataGridViewRow)().First(Function(row) CStr(row.Cells(2).Value) = "Dentist").Cells(2)
            Dim slot = list.GetDayViewReminderDate()
            GetType(Windows.Forms.Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(list.dgvReminder, {New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.Alt Or Windows.Forms.Keys.N)})
            Dim opened = Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)().Single()
            Assert.Equal({"Reminder_0_0", slot}, {opened.Key, opened.DefaultDate})
        Finally
            For Each f In Windows.Forms.Application.OpenForms.OfType(Of AddMeeting)().ToList()
                f.Dispose()
            Next
            list.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ReminderSavedIsListedForItsDay()
        Dim day = Today.AddDays(3)
        ' What the reminder dialog saves (a new reminder: id 0).
        ReminderActions.AddReminder("r1", 0, "Dentist", day.AddHours(10).ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "Check-up", "0", "0", "")

        Assert.Equal({"Dentist"}, ReminderActions.OMDB.GetReminder(Uid(), day, day).Select(Function(r) r.Title))
        Assert.Empty(ReminderActions.OMDB.GetReminder(Uid(), day.AddDays(1), day.AddDays(1)))
    End Sub

    <Fact>
    Public Sub RemindersSavedFromTheEventWindowAreSnoozedApart()
        Dim day = Today.AddDays(6)
        ' Two reminders saved as the event window's page saves them (the window has no key for a new one).
        For Each title In {"Dentist", "Lunch"}
            Call New MeetingScriptHelper(New AddMeeting(0, ModRemind.ReminderType.Reminder)).AddTask(title, day.ToString("d", ModRemind.DATE_CONVERTOR.GetCultureInfo()), "10:00",
                "", "", "", "", "", "", "", "", "Check-up", "0", "", "", "0", "0", "", "", "", "0", "0", "", "", "", "")
        Next
        ' The reminder window snoozes the one it shows by that reminder's key.
        ReminderActions.UpdateSnoozeTime(ReminderActions.OMDB.GetReminder(Uid(), day, day).First(Function(r) r.Title = "Lunch").Key, day.AddHours(11), ModRemind.ReminderType.Reminder)
        Assert.Equal({"Lunch"}, ReminderActions.OMDB.GetReminder(Uid(), day, day).Where(Function(r) r.SnoozeTime.HasValue AndAlso r.SnoozeTime.Value.Year > 1900).Select(Function(r) r.Title))
    End Sub

    <Fact>
    Public Sub TimeTypedWithoutSeparatorIsReadInTheEventWindow()
        Dim day = Today.AddDays(4)
        ' The page's start-time check with "930" typed for 9:30 and "1100" for 11:00.
        Using w As New AddMeeting(0, ModRemind.ReminderType.Meeting)
            Dim checkedStart = New MeetingScriptHelper(w).ValidateStartTime(day.ToString("d", ModRemind.DATE_CONVERTOR.GetCultureInfo()), "930", "1100")
            Assert.EndsWith("||" & TaskActions.DisplayRomeTimeFormat(day.AddHours(9.5)), CStr(checkedStart))
        End Using
    End Sub

    <Fact>
    Public Sub LeaveDateTypedDayFirstIsReadAsDayAndMonthOnADayFirstSystem()
        ' The quick leave's date step reads "28/01" (its own example) on a system whose dates are day-first.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Dim args As Object() = {"28/01", "", "", "", "", False, False}
            GetType(ReminderActions).GetMethod("GetStartEndTime", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
            Assert.Equal(TaskActions.DisplayRomeDateOnlyFormat(New Date(Today.Year, 1, 28)), CStr(args(1)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub EventKeysGiveBackTheirIdAndSource()
        ' An event's key (ToMeetingKey) is read back for its id, server and source, "ot" too.
        For Each source In {"mt", "le", "ot"}
            Dim rsid As Long
            Assert.Equal(42L, ModRemind.ToMeetingID(ModRemind.ToMeetingKey(42, source, 3), rsid))
            Assert.Equal({3L}, {rsid})
            Assert.Equal(source, ModRemind.ToEventSource(ModRemind.ToMeetingKey(42, source)))
        Next
    End Sub

    <Fact>
    Public Sub MeetingIsSentWithItsInviteesAndAnInviteesCopyIsStoredOnReceipt()
        Dim day = Today.AddDays(2)
        ' The organizer saves a meeting with two invitees: one request to the server carries them.
        ReminderActions.AddEvent(New OTProjectTaskArgs With {.Source = "mt", .TaskName = "Planning", .StartDate = day.AddHours(9), .FinishDate = day.AddHours(10),
                                 .TempFollowers = "8||;9||", .CreatedBy = Me_, .ReminderDate = New Date(1900, 1, 1)})
        Dim posted = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PostTaskArg)(NextRequest("ADDTASK").Body)
        Assert.Equal({"Planning", "mt", "8||;9||"}, {posted.taskname, posted.source, posted.followers})

        ' An invitee's client: the server's notice of a new meeting makes it ask for the meetings and store the answer.
        _host.Client.Authenticated = True
        Dim notice As New Message With {.From = New Jid("9@srv")}
        notice.SetAttribute("cmd", 116)
        notice.SetAttribute("source", "mt")
        notice.SetAttribute("tasktype", "addtask")
        _host.HandToPlugins(notice)
        Dim request = NextRequest("TASK")
        Dim r As New OutputCalendar.ProjectTaskResponse
        r.tasks.Add(New OutputCalendar.ProjectTasks With {.task_id = 61, .task_number = 61, .name = "Planning", .source = "mt", .assignee_id = 9, .created_by = 9,
                    .groupchat_key = "m61", .start_date = day.ToString("yyyy-MM-dd 09:00:00"), .finish_date = day.ToString("yyyy-MM-dd 10:00:00"),
                    .created_date = Now.ToString("yyyy-MM-dd HH:mm:ss"), .followers = {}})
        Dim answer As New Message With {.Id = request.Id, .Body = Newtonsoft.Json.JsonConvert.SerializeObject(r)}
        answer.SetAttribute("cmd", 118)
        answer.SetAttribute("pluginid", request.GetAttribute("pluginid"))
        answer.SetAttribute("tasktype", "TASK")
        answer.SetAttribute("source", "mt")
        answer.SetAttribute("success", "true")
        _host.HandToPlugins(answer)

        ' The day view's query for the meeting's day.
        Dim listed = ReminderActions.GetMeetingsForDate("", "", Uid(), day, day, New Date(1900, 1, 1), {"mt"})
        Assert.Equal({"Planning"}, listed.Select(Function(x) x.Title))
        Assert.Empty(ReminderActions.GetMeetingsForDate("", "", Uid(), day.AddDays(1), day.AddDays(1), New Date(1900, 1, 1), {"mt"}))
    End Sub

    <Fact>
    Public Sub DuplicatedTaskWithoutStartTakesItsReminderToTheNewDueDay()
        ' A task due three days ago at 17:00, with no start date, and its reminder at 08:00 that day.
        Dim due = Today.AddDays(-3).AddHours(17)
        Call New OTProjectTask().AddProjectTask(ModRemind.OTDB, {New OTProjectTaskArgs With {.ServerTaskID = 81, .Source = "", .TaskName = "Report", .StartDate = New Date(1900, 1, 1),
            .FinishDate = due, .AssigneeID = Me_, .CreatedBy = Me_, .ModifiedBy = Me_, .Repeat = "0", .CreatedDate = Now, .ModifiedDate = Now,
            .Followers = New List(Of OTProjectTaskUserArgs)}}.ToList(), "", Nothing, Me_)
        ReminderActions.AddReminder(TaskActions.GetReminderKey(81), 0, "Report", due.Date.AddHours(8).ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "", "8", "0", "")
        ' The copy is due today at 17:00, so its reminder is today at 08:00.
        ReminderActions.DuplicateMeeting(81, ModRemind.ReminderType.General)
        Dim posted = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PostTaskArg)(NextRequest("ADDTASK").Body)
        Assert.Equal(Today.AddHours(8), TaskActions.UTCFormatDate(posted.reminderdate))
    End Sub

    <Fact>
    Public Sub DueReminderIsFoundAtItsTime()
        ' Not across a minute's turn: the check compares minutes.
        If Now.Second > 50 Then Threading.Thread.Sleep((61 - Now.Second) * 1000)
        Dim found As Reminder = Nothing
        Dim onNew As Reminders.EventHandlers.NewReminderEventHandler = Sub(x) found = x
        AddHandler Reminders.EventHandlers.NewReminder, onNew
        Try
            ReminderActions.AddReminder("r2", 0, "Call Bob", Now.AddMinutes(1).ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "", "0", "0", "")
            ReminderActions.DoReminder()
            Assert.Null(found)

            ReminderActions.AddReminder("r3", 0, "Stand-up", Now.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "", "0", "0", "")
            ReminderActions.DoReminder()
            Assert.Equal("Stand-up", found?.Title)
        Finally
            RemoveHandler Reminders.EventHandlers.NewReminder, onNew
            ModRemind.REMINDER_NOTIFICATION?.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub LeaveAppliedIsApprovedByItsApprover()
        ' The leave window proposes an approver other than the applicant (no manager), though he is listed first.
        Dim proposed As Long
        Using w As New AddMeeting(0, ModRemind.ReminderType.Leave) With {.ULeaveSettings = New UserLeaveSettings With {.Approvers = New List(Of Long) From {Me_, 9}}}
            w.SetDefaultApprover(proposed)
        End Using
        Assert.Equal(9L, proposed)

        Dim day = Today.AddDays(5)
        ' The applicant's request for a day off.
        ReminderActions.AddEvent(New OTProjectTaskArgs With {.Source = "le", .TaskName = "", .StartDate = day, .FinishDate = day, .AssigneeID = Me_,
                                 .TaskStatusID = LeaveStatus.PENDING, .Duration = 2, .CreatedBy = 9, .ReminderDate = New Date(1900, 1, 1)})
        Dim posted = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PostTaskArg)(NextRequest("ADDTASK").Body)
        Assert.Equal({"le", CStr(Me_)}, {posted.source, CStr(posted.assigneeid)})

        ' The approver's copy of it (as the sync stores it) waits in the leave page's pending list ...
        Call New OTProjectTask().AddProjectTask(ModRemind.OTDB, {New OTProjectTaskArgs With {.ServerTaskID = 71, .Source = "le", .StartDate = day, .FinishDate = day,
            .AssigneeID = Me_, .CreatedBy = 9, .ModifiedBy = 9, .TaskStatusID = 6, .PercentageComplete = LeaveStatus.PENDING, .CreatedDate = Now, .ModifiedDate = Now,
            .Followers = New List(Of OTProjectTaskUserArgs)}}.ToList(), "le", Nothing, Me_)
        Assert.Equal({71L}, New OTProjectTask().GetLeavePendingList(ModRemind.OTDB, Me_, "Ann").Select(Function(x) x.ServerTaskID))

        ' ... until the approver approves it there (the page's script call).
        Call New Leave.Admin.LeaveScriptHelper().UpdateLeaveStatus("71", CStr(LeaveStatus.APPROVED))
        Assert.Empty(New OTProjectTask().GetLeavePendingList(ModRemind.OTDB, Me_, "Ann"))
        Assert.Equal(CLng(LeaveStatus.APPROVED), New OTProjectTask().GetProjectTask(ModRemind.OTDB, 71, "le").PercentageComplete)
    End Sub
End Class
