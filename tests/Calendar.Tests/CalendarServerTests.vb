Imports BELREDOR.Host
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.Reminders
Imports Xunit

''' <summary>
''' The calendar (001) and leave (005) plug-ins of two client programs (030's host) signed in as Ann and Ben to the
''' server program (Server.Tests' ServerProcess). Each client runs in an AppDomain and user folder of its own, as the
''' plug-ins keep their host and databases in shared fields.
''' </summary>
Public Class CalendarServerTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "calsrv-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As ServerProcess)
        ' The client's data layer (012) takes this domain's EF configuration first, before the server's users are made.
        IO.Directory.CreateDirectory(_folder)
        Call New BELREDOR.OMDB.OMRepository(IO.Path.Combine(_folder, "om.db")).GetNotesCount()
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben")
    End Sub

    ''' <summary>A client program with the calendar and leave plug-ins, in the domain it is made in.</summary>
    Public Class CalendarClient
        Inherits MarshalByRefObject
        Private _host As PluginHost

        Public Function SignIn(folder As String, name As String) As Long
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
            _host = New PluginHost
            _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {PluginNames.REMINDER, PluginNames.MEETING}, .Module = New ReminderModule,
                            .Assembly = GetType(ReminderModule).Assembly, .ListClassName = PluginListClassNames.REMINDER, .DetailClassName = PluginDetailClassNames.REMINDER})
            _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {PluginNames.LEAVE_ADMIN}, .Module = New Leave.Admin.LeaveModule, .Assembly = GetType(Leave.Admin.LeaveModule).Assembly})
            Dim err = _host.SignIn("127.0.0.1", 14120, name, name & "-pw")
            If err IsNot Nothing Then Throw New InvalidOperationException(err)
            Return _host.CurrentUser.UserId
        End Function

        ''' <summary>The save check of the event dialog: its refusal, or "" when the event may be saved.</summary>
        Public Function Refusal(type As Short, start As Date, assignee As String) As String
            Dim message As String = ""
            ReminderActions.CheckEventValidity(0, type, start, start.AddHours(1), "Planning", "", "0", assignee, "", "2", message, False)
            Return message
        End Function

        ''' <summary>What the event dialog saves for a meeting with one invitee and a reminder lead time.</summary>
        Public Sub AddMeeting(name As String, start As Date, invitee As Long, leadMinutes As Long, Optional repeat As String = Nothing)
            ReminderActions.AddEvent(New OTProjectTaskArgs With {.Source = "mt", .TaskName = name, .StartDate = start, .FinishDate = start.AddMinutes(30), .Repeat = repeat,
                                     .TempFollowers = invitee & "||", .AssigneeID = _host.CurrentUser.UserId, .PercentageComplete = leadMinutes, .ReminderDate = New Date(1900, 1, 1)})
        End Sub

        ''' <summary>The reminders of today the reminder timer finds (ReminderActions.DoReminder's meeting query), once one is there.</summary>
        Public Function DueToday() As String()
            Return Until(Function() ReminderActions.GetMeetingsForDate("", "", _host.CurrentUser.UserId, New Date(1900, 1, 1), New Date(1900, 1, 1), Today, Nothing, False, 0).
                                    Select(Function(r) r.Title & " " & r.ReminderTime.ToString("HH:mm")).ToArray(), Function(v) v.Length > 0)
        End Function

        ''' <summary>Leave types and one approver for the applicant, as the leave page saves them.</summary>
        Public Sub SetLeaveApprover(approver As Long, applicant As Long)
            Dim types As New List(Of LeaveTypeArgs) From {New LeaveTypeArgs With {.Name = "Vacation", .Color = "#ff0000"}}
            Leave.Admin.LeaveActions.SaveLeaveTypes(types, Newtonsoft.Json.JsonConvert.SerializeObject(types))
            Dim a As New LeaveApproverArgs With {.UserID = approver, .Users = applicant & "||"}
            Leave.Admin.LeaveActions.SaveApprover(a, Newtonsoft.Json.JsonConvert.SerializeObject(a))
        End Sub

        ''' <summary>A day's leave as the event dialog sends it to its approver (self-approved, with no approver: the user himself and Approved).</summary>
        Public Sub ApplyLeave(day As Date, approver As Long, Optional status As Long = 0)
            ReminderActions.AddEvent(New OTProjectTaskArgs With {.Source = "le", .TaskName = "", .StartDate = day, .FinishDate = day, .AssigneeID = approver,
                                     .TempFollowers = approver & "||", .Duration = 2, .CreatedBy = 0, .PercentageComplete = status, .ReminderDate = New Date(1900, 1, 1)})
        End Sub

        ''' <summary>The approvers the leave window offers (the user's leave settings as stored), once the given one is among them.</summary>
        Public Function Approvers(expected As Long) As Long()
            Return Until(Function() If(ModRemind.ToClassObject(Of UserLeaveSettings)(New OTSettings().GetSettingValue(ModRemind.OTDB, TaskActions.GetCalendarUserSettingsKey(0)))?.Approvers?.ToArray(), {}),
                         Function(v) v.Contains(expected))
        End Function

        ''' <summary>The approver's leave page: the pending leaves (once one is there) are approved; returns their ids.</summary>
        Public Function ApprovePending() As Long()
            Dim ids = Until(Function() New OTProjectTask().GetLeavePendingList(ModRemind.OTDB, _host.CurrentUser.UserId, "").Select(Function(l) l.ServerTaskID).ToArray(), Function(v) v.Length > 0)
            For Each id In ids
                Call New Leave.Admin.LeaveScriptHelper().UpdateLeaveStatus(CStr(id), CStr(LeaveStatus.APPROVED))
            Next
            Return ids
        End Function

        ''' <summary>A partner server's leave types, as its calendar settings are kept here (one setting per server).</summary>
        Public Sub SetPartnerLeaveTypes(serverID As Long, ParamArray names As String())
            Dim s As New UserLeaveSettings With {.LeaveTypes = names.Select(Function(n, i) New LeaveTypeArgs With {.Id = i + 1, .Name = n}).ToList()}
            Call New OTSettings().AddSetting(ModRemind.OTDB, "calendar_user_settings_" & serverID, Newtonsoft.Json.JsonConvert.SerializeObject(s))
        End Sub

        ''' <summary>The leave page's details report of the users' leaves on that day (its page's advanced search, users as the
        ''' page names them, then the details report): the rows of the server's answer, which the page takes from the same event.
        ''' A leave type is chosen by its name, as the page's type list sends it, once the page has its types (from the settings
        ''' answer that opening the page asks for).</summary>
        Public Function DetailReportRows(day As Date, users As String, Optional leaveType As String = "") As Integer
            Dim rows = -1
            Dim settings As Packet.protocol.client.Message = Nothing
            Dim onAnswer As Leave.Admin.LeaveEventHandlers.MessageReceivedEventHandler =
                Sub(m)
                    If m.GetAttribute("leavemode") = "SETTINGS" Then settings = m
                    If m.GetAttribute("leavemode") = "DETAILREPORT" Then rows = ModRemind.ToClassObject(Of Leave.Admin.LeaveSummaryDetails)(m.Body).LeaveDetailReports.Count
                End Sub
            AddHandler Leave.Admin.LeaveEventHandlers.MessageReceived, onAnswer
            Dim page As New Leave.Admin.LeaveManagement
            If leaveType <> "" Then
                Leave.Admin.LeaveActions.RequestLeaveSettings()
                page.OnMessageReceived(Until(Function() settings, Function(m) m IsNot Nothing))
            End If
            Call New Leave.Admin.LeaveScriptHelper(page).AdvancedSearch(day.ToString("yyyy-MM-dd"), day.ToString("yyyy-MM-dd"), leaveType, "0", "0", users)
            page.LoadLeaveDetailsReport()
            Until(Function() rows, Function(n) n >= 0)
            RemoveHandler Leave.Admin.LeaveEventHandlers.MessageReceived, onAnswer
            Return rows
        End Function

        ''' <summary>The approval state of the user's own leaves, once one is approved.</summary>
        Public Function ApprovedLeaves() As Long()
            Return Until(Function() New OTProjectTask().GetMeetingList(ModRemind.OTDB, {"le"}, "", "", 0, New Date(1900, 1, 1), New Date(1900, 1, 1), New Date(1900, 1, 1), "", True, 0, "", Nothing).
                                    Where(Function(l) l.PercentageComplete = LeaveStatus.APPROVED).Select(Function(l) l.ServerTaskID).ToArray(), Function(v) v.Length > 0)
        End Function

        ''' <summary>The calendar's first request for its events as a file (cmd 147); the task statuses the file brings, once there.</summary>
        Public Function StatusesFromEventsFile() As Integer
            ReminderActions.RequestEventsAsFile()
            Return Until(Function() New OTTaskStatus().GetTaskStatusList(ModRemind.OTDB, "", 0).Count, Function(n) n > 0)
        End Function

        ''' <summary>A reminder saved as the event window saves it (ReminderActions.AddReminder, which syncs it to the server), once it is there.</summary>
        Public Sub SaveSyncedReminder(title As String, time As Date)
            ReminderActions.AddReminder("", 0, title, time.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), "", "", "0", "0", "")
            Until(Function() ReminderActions.OMDB.GetMaxRevision(), Function(r) r >= 0)
        End Sub

        ''' <summary>A one-off reminder for a follower (remind users), saved as the event window saves it, once the server has it.</summary>
        Public Sub SaveSharedReminder(title As String, time As Date, follower As Long)
            ReminderActions.AddReminder("", 0, title, time.ToString(ModRemind.DATE_CONVERTOR.GetCultureInfo()), CStr(follower), "", "1", "0", "")
            Until(Function() ReminderActions.OMDB.GetSharedNotesChangesFromLocalDB().Count, Function(n) n = 0)
        End Sub

        ''' <summary>The key of the user's reminder of this title.</summary>
        Public Function ReminderKey(title As String) As String
            Return ReminderActions.OMDB.GetReminderforValue(_host.CurrentUser.UserId, title).Key
        End Function

        ''' <summary>Whether the client's database holds a note of this key.</summary>
        Public Function HoldsNote(key As String) As Boolean
            Return ReminderActions.OMDB.GetNoteByMessageID(key) IsNot Nothing
        End Function

        ''' <summary>The due window's reminders (time and title of each), once one is there.</summary>
        Public Function DueWindow(seconds As Integer) As String()
            Return Until(Function() If(ModRemind.REMINDER_NOTIFICATION?.Controls.Find("pnlMain", False).Single().Controls.OfType(Of ReminderItem)().
                                        Select(Function(i) String.Join(" ", i.Controls.OfType(Of Windows.Forms.Label)().Select(Function(l) l.Text))).ToArray(), {}),
                         Function(v) v.Length > 0, seconds)
        End Function

        ''' <summary>A new user's first notes request (ReminderModule's, cmd 133); the reminders the notes file brings, once there.</summary>
        Public Function RemindersFromNotesFile() As String()
            ReminderActions.RequestNotesAsFile()
            Return Until(Function() ReminderActions.OMDB.GetReminders(_host.CurrentUser.UserId).Select(Function(r) r.Title).ToArray(), Function(v) v.Length > 0)
        End Function

        ''' <summary>An other calendar added and shown, as its dialog and the month view's switch send them; whether the stored copy is shown.</summary>
        Public Function ShowOtherCalendar(url As String) As Boolean
            Dim stored = Function() New OTSettings().GetSettingValue(ModRemind.OTDB, "user_calendars")
            ReminderActions.SaveUserCalendar("team1", "Team", url, False, "#E91E63")
            Until(stored, Function(v) If(v, "").Contains("team1"))
            ReminderActions.SaveActiveUserCalendar("team1", True, url)
            Dim cal = Until(Function() ModRemind.ToClassObject(Of UserCalendarSettings)(stored()).Calendars.FirstOrDefault(Function(c) c.Key = "team1"), Function(c) c IsNot Nothing AndAlso c.IsActive)
            Return cal IsNot Nothing AndAlso cal.IsActive
        End Function

        ''' <summary>The calendar settings page's link (its reset, GetICalUrl) saved with all its events, the leave-accept notice
        ''' and the calendar type (SaveMySettings) as the page saves them; the link, once the server's answer has stored it here too.</summary>
        Public Function SaveICalLink(Optional notify As String = "1", Optional type As String = "persian") As String
            Dim page As New CalendarSettingsScriptHelper(New CalendarSetting)
            Dim url = page.ResetUrl()
            page.SaveMySettings(url, "TA||ME||RE||LE", "-1", notify, type)
            Until(Function() New OTSettings().GetSettingValue(ModRemind.OTDB, "user_calendars"), Function(v) If(v, "").Contains(New Uri(url).AbsolutePath))
            Return url
        End Function

        ''' <summary>The calendar's request at sign-in (LIST); the leave-accept notice and calendar type the settings page shows
        ''' from the server's answer, once it is stored.</summary>
        Public Function MySettingsFromServer() As String
            ReminderActions.RequestUserCalendars()
            Dim s = Until(Function() ModRemind.ToClassObject(Of UserCalendarSettings)(If(New OTSettings().GetSettingValue(ModRemind.OTDB, "user_calendars"), "")), Function(v) v IsNot Nothing)
            Return s?.ICal.LeaveAcceptNotify & " " & s?.CalendarType
        End Function

        ''' <summary>f's value once done says it is there (within the seconds given, 60 by default: a notice from another user is synced 30 s later).</summary>
        Private Shared Function Until(Of T)(f As Func(Of T), done As Func(Of T, Boolean), Optional seconds As Integer = 60) As T
            Dim limit = Date.Now.AddSeconds(seconds)
            Do
                Dim v = f()
                If done(v) OrElse Date.Now > limit Then Return v
                Threading.Thread.Sleep(500)
            Loop
        End Function

        Public Sub SignOff()
            ReminderScheduler.EndTimer()
            _host.SignOff()
        End Sub
    End Class

    Private Function Client(name As String, ByRef domain As AppDomain, ByRef id As Long, Optional folder As String = Nothing) As CalendarClient
        domain = AppDomain.CreateDomain(If(folder, name), Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim c = CType(domain.CreateInstanceAndUnwrap(GetType(CalendarClient).Assembly.FullName, GetType(CalendarClient).FullName), CalendarClient)
        id = c.SignIn(IO.Path.Combine(_folder, If(folder, name)), name)
        Return c
    End Function

    Private Sub Both(test As Action(Of CalendarClient, Long, CalendarClient, Long))
        Dim annDomain As AppDomain = Nothing, benDomain As AppDomain = Nothing, annID, benID As Long
        Dim ann = Client("ann", annDomain, annID), ben = Client("ben", benDomain, benID)
        Try
            test(ann, annID, ben, benID)
        Finally
            ann.SignOff()
            ben.SignOff()
            AppDomain.Unload(annDomain)
            AppDomain.Unload(benDomain)
        End Try
    End Sub

    <Fact>
    Public Sub MeetingReachesItsInviteeAndFallsDueOnBothSides()
        Both(Sub(ann, annID, ben, benID)
                 Assert.NotEqual("", ann.Refusal(ModRemind.ReminderType.Meeting, Now.AddDays(-1), ""))
                 Dim start = Now.AddMinutes(20)
                 ann.AddMeeting("Planning", start, benID, 15)
                 Dim due = "Planning " & start.AddMinutes(-15).ToString("HH:mm")
                 Assert.Equal({due}, ben.DueToday())
                 Assert.Equal({due}, ann.DueToday())
             End Sub)
    End Sub

    <Fact>
    Public Sub LeaveWithoutApproverIsRefusedAndTheApproverApprovesIt()
        Both(Sub(ann, annID, ben, benID)
                 ann.SetLeaveApprover(benID, annID)
                 Dim day = Today.AddDays(3)
                 Assert.NotEqual("", ann.Refusal(ModRemind.ReminderType.Leave, day, ""))
                 ann.ApplyLeave(day, benID)
                 Dim approved = ben.ApprovePending()
                 Assert.Single(approved)
                 Assert.Equal(approved, ann.ApprovedLeaves())
             End Sub)
    End Sub

    <Fact>
    Public Sub LeaveDetailsReportIsAnsweredWithTheApprovedLeave()
        Both(Sub(ann, annID, ben, benID)
                 ann.SetLeaveApprover(benID, annID)
                 Dim day = Today.AddDays(4)
                 ann.ApplyLeave(day, benID)
                 ben.ApprovePending()
                 Assert.Equal(1, ben.DetailReportRows(day, annID & "||"))
             End Sub)
    End Sub

    <Fact>
    Public Sub ReportOfALeaveTypeOnlyAPartnerServerHasHoldsNoneOfThisServersLeaves()
        Both(Sub(ann, annID, ben, benID)
                 ann.SetPartnerLeaveTypes(12, "Study")
                 Dim day = Today.AddDays(8)
                 ann.ApplyLeave(day, annID, LeaveStatus.APPROVED)
                 Assert.Equal(1, ann.DetailReportRows(day, annID & "||", "All"))
                 Assert.Equal(0, ann.DetailReportRows(day, annID & "||", "Study"))
             End Sub)
    End Sub

    <Fact>
    Public Sub ApproverSavedWhileTheApplicantIsSignedInReachesHisLeaveWindow()
        Both(Sub(ann, annID, ben, benID)
                 ann.SetLeaveApprover(annID, benID)
                 Assert.Contains(annID, ben.Approvers(annID))
             End Sub)
    End Sub

    <Fact>
    Public Sub SelfApprovedLeaveIsInTheDetailsReport()
        Both(Sub(ann, annID, ben, benID)
                 Dim day = Today.AddDays(5)
                 ben.ApplyLeave(day, benID, LeaveStatus.APPROVED)
                 Assert.Equal(1, ben.DetailReportRows(day, benID & "||"))
             End Sub)
    End Sub

    <Fact>
    Public Sub AllUsersReportHasTheAskingUsersOwnLeave()
        Both(Sub(ann, annID, ben, benID)
                 Dim day = Today.AddDays(6)
                 ann.ApplyLeave(day, annID, LeaveStatus.APPROVED)
                 Assert.Equal(1, ann.DetailReportRows(day, "-1"))
             End Sub)
    End Sub

    <Fact>
    Public Sub FirstEventsRequestIsAnsweredWithTheEventsFile()
        Both(Sub(ann, annID, ben, benID)
                 Assert.True(ann.StatusesFromEventsFile() > 0)
             End Sub)
    End Sub

    <Fact>
    Public Sub NewComputerGetsTheUsersRemindersAndThoseSharedWithHimAndNotAnotherUsersOwn()
        Both(Sub(ann, annID, ben, benID)
                 ann.SaveSyncedReminder("Dentist", Today.AddDays(2).AddHours(10))
                 ' Ben's reminder for himself only (as the event window saves one without followers) and one for Ann.
                 ben.SaveSharedReminder("Renew parking permit", Today.AddDays(2).AddHours(9), benID)
                 ben.SaveSharedReminder("Quarterly report", Today.AddDays(2).AddHours(11), annID)
                 Dim d As AppDomain = Nothing, id As Long
                 ' Ann's first sign-in on another computer (a user folder without notes).
                 Dim other = Client("ann", d, id, "ann-other")
                 Try
                     Dim reminders = other.RemindersFromNotesFile()
                     Assert.Contains("Dentist", reminders)
                     Assert.Contains("Quarterly report", reminders)
                     Assert.False(other.HoldsNote(ben.ReminderKey("Renew parking permit")))
                 Finally
                     other.SignOff()
                     AppDomain.Unload(d)
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub OneOffReminderForAFollowerFallsDueWithItsNameWhileItsOwnerIsAway()
        Both(Sub(ann, annID, ben, benID)
                 ' The first whole minute at least 20 s ahead: the server's timer matches the minute.
                 Dim due = Today.AddMinutes(Math.Ceiling(Now.AddSeconds(20).TimeOfDay.TotalMinutes))
                 ann.SaveSharedReminder("Team lunch", due, benID)
                 ann.SignOff()
                 ' The server sends the reminder's name as the message's body, with no title: the window shows its sender and that name.
                 Assert.Equal({due.ToString("g") & " ann: Team lunch"}, ben.DueWindow(150))
             End Sub)
    End Sub

    <Fact>
    Public Sub CalendarLinkAnswersTheOneOffReminderAndRefusesAnotherKey()
        Both(Sub(ann, annID, ben, benID)
                 ' Yesterday: within the link's months, and not due in another test.
                 ann.SaveSyncedReminder("Pharmacy", Today.AddDays(-1).AddHours(14))
                 ' A yearly meeting: its day is an event of its own, and it leaves no event without a summary.
                 ann.AddMeeting("Standup", Today.AddDays(-1).AddHours(9), benID, 0, "3")
                 Dim url = ann.SaveICalLink()
                 Dim ics = New Net.WebClient().DownloadString(url)
                 Assert.Contains("SUMMARY:Pharmacy", ics)
                 Assert.Contains("SUMMARY:Standup", ics)
                 Assert.Equal(Split(ics, "BEGIN:VEVENT").Length, Split(ics, "SUMMARY:").Length)
                 Dim otherKey = url.Replace(New Uri(url).Segments(4), Guid.NewGuid().ToString() & "/")
                 Assert.Contains("Invalid key.", New Net.WebClient().DownloadString(otherKey))
             End Sub)
    End Sub

    <Fact>
    Public Sub CalendarSettingsComeBackAtTheNextSignIn()
        Both(Sub(ann, annID, ben, benID)
                 Dim url = ann.SaveICalLink("0", "gregorian")
                 ' Ann's next sign-in in a user folder without her settings: what the page shows comes from the server.
                 Dim d As AppDomain = Nothing, id As Long
                 Dim other = Client("ann", d, id, "ann-next")
                 Try
                     Assert.Equal("False gregorian", other.MySettingsFromServer())
                     Assert.Contains("BEGIN:VCALENDAR", New Net.WebClient().DownloadString(url))
                 Finally
                     other.SignOff()
                     AppDomain.Unload(d)
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub OtherCalendarIsKeptShownByTheServer()
        Both(Sub(ann, annID, ben, benID)
                 Assert.True(ann.ShowOtherCalendar("file:///tmp/team.ics"))
             End Sub)
    End Sub
End Class
