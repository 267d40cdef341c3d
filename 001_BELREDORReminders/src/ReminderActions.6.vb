' Snoozes reminders that are due within a given number of minutes, and builds, sends and
' dispatches the client messages that carry leave data and leave settings. SnoozeReminders merges
' stored reminders with today's meetings and filters them against a window of minutes. SnoozeAll
' then pushes the new time to the local repository or to OTDB, choosing the path by reminder type.
' The Request methods build client messages that carry a "leavemode" attribute.
' ProcessLeaveSettings routes incoming messages by that same attribute, with "SYNC" calling
' RequestLeaveUserSettings again and "USERLEAVES" ending in RaiseUserLeavesFromJson. Most methods
' catch and log their own exceptions.
Imports System.Globalization
Imports System.Threading
Imports BELREDOR.Common
Imports OM.DateAndTime
Imports BELREDOR.File
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports ListArg = BELREDOR.OMDB.DTO.Reminder

Partial Class ReminderActions


    ''' <summary>
    ''' mins sets the end of the window: a reminder is snoozed when its reminder time, snooze time
    ''' or recurrence falls between the current minute and that many minutes later. The result goes
    ''' to SnoozeAll, which is given minTime as the new time.
    ''' </summary>
    Public Shared Sub SnoozeReminders(mins As Short)
        Dim isSameDateKey, isSameDateSnoozeKey As String

        ' Seconds are dropped so that whole minutes are compared. For example, at 10:17:42 with
        ' mins = 5, dateNowWithoutSecs is 10:17:00 and minTime is 10:22:00.
        Dim dateNowWithoutSecs As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
        Dim minTime As DateTime = dateNowWithoutSecs.AddMinutes(mins)
        ' These four strings start from an implicit conversion of Now. The loop overwrites them
        ' before they are compared.
        Dim dateOnly As String = Now
        Dim dateOnlyWithZero As String = Now
        Dim leaveStart As String = Now.Month
        Dim leaveEnd As String = Now.Month
        Dim todayDate As Date = Now.Date
        Try
            Dim rl As List(Of Reminder) = OMDB.GetReminder(UserServices.GetCurrentUserID, Now)
            ' Today's meetings are appended to the stored reminders. If there are meetings but no
            ' stored reminders, an empty list is created first, so the meetings are not lost.
            Dim meetings As List(Of Reminder) = GetMeetingsForDate("", "", UserServices.GetCurrentUserID, #1/1/1900#, #1/1/1900#, todayDate, Nothing, False, 0)
            If Not meetings Is Nothing Then
                If rl Is Nothing Then rl = New List(Of Reminder)
                rl.AddRange(meetings)
            End If

            If Not rl Is Nothing AndAlso rl.Count > 0 Then
                Dim remList As List(Of Reminder) = New List(Of Reminder)
                Dim [rem] As Reminder

                ' Key for the current minute. It is compared with each snooze key and, for
                ' repeating reminders, with part of the reminder key.
                isSameDateKey = DateKeyFormat(dateNowWithoutSecs)
                Dim snoozeTimeTemp, timeTemp, dateTemp As DateTime
                Dim isEventRepeated As Boolean

                For Each [rem] In rl
                    If Val([rem].Type) = ReminderType.Task Then

                        ' A task with no usable start (year 1900 or earlier, or exactly midnight),
                        ' or whose reminder time has already passed, is checked against its
                        ' deadline.
                        If ([rem].StartTime.Year <= 1900 OrElse ([rem].StartTime.Hour = 0 AndAlso [rem].StartTime.Minute = 0)) OrElse DateTime.Compare([rem].ReminderTime, dateNowWithoutSecs) < 0 Then
                            ' If the task's end falls today at a real clock time, the reminder
                            ' moves forward to that deadline, never back, and is tagged as a
                            ' deadline. For example, reminder 09:00 and end today 16:30 give a
                            ' reminder at 16:30.
                            If (DateTime.Compare([rem].EndTime.Date, todayDate) = 0 AndAlso ([rem].EndTime.Hour > 0 OrElse [rem].EndTime.Minute > 0)) Then
                                If DateTime.Compare([rem].ReminderTime, [rem].EndTime) < 0 Then [rem].ReminderTime = [rem].EndTime
                                [rem].ModuleType = ModuleName.TaskDeadline
                            End If
                        End If
                    End If

                    isSameDateSnoozeKey = DateKeyFormat([rem].ReminderTime)
                    ' A reminder time of exactly 00:00 counts as having no time, so the item is
                    ' never snoozed.
                    If [rem].ReminderTime.Hour = 0 AndAlso [rem].ReminderTime.Minute = 0 Then
                        Continue For
                    End If

                    ' Reminders dated after today are skipped. Past dates stay in, because they
                    ' may recur.
                    If Date.Compare(Now.Date, [rem].ReminderTime.Date) < 0 Then
                        Continue For
                    End If
                    timeTemp = New DateTime([rem].ReminderTime.Year, [rem].ReminderTime.Month, [rem].ReminderTime.Day, [rem].ReminderTime.Hour, [rem].ReminderTime.Minute, 0)

                    ' Only Repeat = "1" is treated as a recurring item. Any other value uses the
                    ' one-off path.
                    isEventRepeated = [rem].Repeat.Equals("1")
                    If Not [rem].SnoozeTime Is Nothing Then
                        ' A snooze time that converts to year 1900 or earlier counts as unset. The
                        ' item then falls through to the recurrence checks below.
                        If CToDateTime([rem].SnoozeTime).Year > 1900 Then
                            snoozeTimeTemp = CToDateTime([rem].SnoozeTime)
                            snoozeTimeTemp = New DateTime(snoozeTimeTemp.Year, snoozeTimeTemp.Month, snoozeTimeTemp.Day, snoozeTimeTemp.Hour, snoozeTimeTemp.Minute, 0)

                            ' The snooze branch applies only when the existing snooze is at or
                            ' before the end of the window. A snooze later than minTime falls
                            ' through to the recurrence checks below.
                            If Date.Compare(snoozeTimeTemp, minTime) <= 0 Then
                                Dim time As DateTime
                                If isEventRepeated Then
                                    ' For a repeating item, the next occurrence must exist and
                                    ' must not be later than minTime. A result in year 1900 is
                                    ' skipped as having no occurrence.
                                    time = GetRepeatTime(dateNowWithoutSecs, [rem].Repeat_option, timeTemp)

                                    If time.Year = 1900 Then
                                        Continue For
                                    ElseIf DateTime.Compare(time, minTime) > 0 Then
                                        Continue For
                                    End If
                                ElseIf DateTime.Compare(timeTemp, minTime) > 0 Then
                                    Continue For
                                End If

                                Dim isSameDateSnoozeKeyTemp As String = DateKeyFormat(snoozeTimeTemp)
                                ' The item is added when its snooze key matches the current
                                ' minute's key, or when the snooze lies after now and at or before
                                ' minTime. With now 10:17 and minTime 10:22, a snooze at 10:20
                                ' qualifies and one at 10:17:00 matches by key. Continue For keeps
                                ' the item from being added a second time below.
                                If (isSameDateKey = isSameDateSnoozeKeyTemp) OrElse (DateTime.Compare(snoozeTimeTemp, dateNowWithoutSecs) > 0 AndAlso DateTime.Compare(snoozeTimeTemp, minTime) <= 0) Then
                                    ' Tasks that CheckTaskClosed reports as closed are never
                                    ' snoozed.
                                    If CheckTaskClosed([rem]) Then Continue For
                                    remList.Add([rem])
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                    If isEventRepeated Then
                        ' For repeating items, only the second space-separated part of each key
                        ' plus its last two characters are compared, so a match does not depend on
                        ' the full key. dateTemp moves the reminder's clock time onto today.
                        dateOnly = Split(isSameDateKey, Seperator_Space)(1) & Right(isSameDateKey, 2)
                        dateOnlyWithZero = Split(isSameDateSnoozeKey, Seperator_Space)(1) & Right(isSameDateSnoozeKey, 2)
                        dateTemp = New DateTime(Now.Year, Now.Month, Now.Day, timeTemp.Hour, timeTemp.Minute, 0)
                    Else
                        dateOnly = isSameDateKey
                        dateOnlyWithZero = isSameDateSnoozeKey
                        dateTemp = timeTemp
                    End If

                    ' The result of CheckAndConvertToLastMonthDay, for the current year and month,
                    ' is used as the reminder's day in the Monthly and Yearly matching.
                    Dim isLaseMonthDay As Integer = TaskActions.CheckAndConvertToLastMonthDay([rem].ReminderTime, dateNowWithoutSecs.Year, dateNowWithoutSecs.Month)
                    Dim repeatOption As Integer
                    ' An option that cannot be parsed leaves repeatOption at 0. It then takes
                    ' whichever case matches 0, or Case Else.
                    Integer.TryParse([rem].Repeat_option, repeatOption)

                    ' Each case fills leaveStart and leaveEnd so that they are equal exactly when
                    ' the reminder applies today. Weekly compares day names in the UI culture.
                    ' Monthly compares day numbers as strings, for example "15" = "15".
                    Select Case repeatOption
                        Case RepeatOptions.Daily 'Daily
                            leaveEnd = ConvertDateWithoutSeparator(dateNowWithoutSecs)
                            ' A repeating daily item always matches. A non-repeating one matches
                            ' only when its reminder date is today.
                            If isEventRepeated Then leaveStart = leaveEnd Else leaveStart = ConvertDateWithoutSeparator([rem].ReminderTime)
                        Case RepeatOptions.Weekly 'Weekly
                            leaveStart = Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName([rem].ReminderTime.DayOfWeek)
                            leaveEnd = Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(dateNowWithoutSecs.DayOfWeek)
                        Case RepeatOptions.Monthly 'Monthly
                            leaveStart = isLaseMonthDay
                            leaveEnd = dateNowWithoutSecs.Day
                        Case RepeatOptions.Yearly 'Yearly
                            ' Yearly compares month and day as MMdd. For example, a reminder on 15
                            ' March gives "0315", which matches only when today gives "0315".
                            leaveStart = [rem].ReminderTime.ToString("MM", CultureInfo.InvariantCulture) & isLaseMonthDay.ToString("00")
                            leaveEnd = dateNowWithoutSecs.ToString("MMdd", CultureInfo.InvariantCulture)
                        Case RepeatOptions.WorkingDays 'Working Days
                            leaveEnd = ConvertDateWithoutSeparator(dateNowWithoutSecs)
                            leaveStart = leaveEnd
                            ' For working-day recurrence, the item is skipped when
                            ' LeaveActions.Weekdays counts zero days for today under
                            ' CalendarSettings.
                            If LeaveActions.Weekdays(CalendarSettings, dateNowWithoutSecs, dateNowWithoutSecs, False, False, #1/1/1900#, #1/1/1900#) = 0 Then
                                Continue For
                            End If
                        Case Else
                            leaveEnd = ConvertDateWithoutSeparator(dateNowWithoutSecs)
                            leaveStart = ConvertDateWithoutSeparator([rem].ReminderTime)
                    End Select

                    If leaveEnd = leaveStart Then
                        ' On a matching day, the item is added when the keys match or when today's
                        ' occurrence lies strictly between now and minTime. This upper bound is
                        ' exclusive, unlike the inclusive bound in the snooze branch.
                        If dateOnly = dateOnlyWithZero OrElse (DateTime.Compare(dateTemp, dateNowWithoutSecs) > 0 AndAlso DateTime.Compare(dateTemp, minTime) < 0) Then
                            If CheckTaskClosed([rem]) Then Continue For
                            remList.Add([rem])
                        End If
                    End If
                Next

                If Not remList Is Nothing AndAlso remList.Count > 0 Then
                    ' Items are grouped by type, because SnoozeAll sends each group to a different
                    ' store.
                    Dim reminderKeys As List(Of String) = New List(Of String) : Dim meetingIDs As List(Of String) = New List(Of String) : Dim taskIDs As List(Of String) = New List(Of String) : Dim outputTaskIDs As List(Of Long) = New List(Of Long)
                    Dim outputID As Long

                    For Each [rem] In remList
                        outputID = 0
                        Select Case [rem].Type
                            ' Each meeting or task entry is "<ToMeetingID result>||<outputID>",
                            ' built with outputID as it stands after the call. outputID is reset
                            ' to 0 for each item.
                            Case CStr(ReminderType.Meeting) : meetingIDs.Add($"{ToMeetingID([rem].Key, outputID)}||{outputID}")

                            Case CStr(ReminderType.Task) : taskIDs.Add($"{ToMeetingID([rem].Key, outputID)}||{outputID}")

                            Case CStr(ReminderType.Leave)
                                ' Leave items keep only the numeric ID from ToMeetingID.
                                outputTaskIDs.Add(ToMeetingID([rem].Key, outputID))

                            Case Else
                                ' Any other type is identified by its key and updated in the local
                                ' repository.
                                reminderKeys.Add([rem].Key)
                        End Select
                    Next

                    SnoozeAll(minTime, reminderKeys, meetingIDs, taskIDs, outputTaskIDs)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each list is applied only when it is non-empty. All four must be non-Nothing: a Nothing list
    ''' throws on Count, the exception is logged, and the lists after it are not applied. Meetings
    ''' pass "mt" and tasks pass an empty string to the remote-server update. Leave IDs go through
    ''' UpdateReminderTime with "ot".
    ''' </summary>
    Public Shared Sub SnoozeAll(soonzeTime As DateTime,
                            reminderKeys As List(Of String),
                            meetingIDs As List(Of String),
                            taskIDs As List(Of String),
                            outputTaskIDs As List(Of Long))

        Try
            If reminderKeys.Count > 0 Then
                Dim odb As OMRepository = New OMRepository(OM_DB_PATH)
                odb.UpdateReminderSnoozeTime(reminderKeys.ToArray, soonzeTime)
            End If

            If meetingIDs.Count > 0 Then
                Dim ptask As OTProjectTask = New OTProjectTask
                ptask.UpdateReminderTimeWithRemoteServer(OTDB, meetingIDs.ToArray, soonzeTime, "mt")
            End If

            If taskIDs.Count > 0 Then
                Dim ptask As OTProjectTask = New OTProjectTask
                ptask.UpdateReminderTimeWithRemoteServer(OTDB, taskIDs.ToArray, soonzeTime, String.Empty)
            End If

            If outputTaskIDs.Count > 0 Then
                Dim ptask As OTProjectTask = New OTProjectTask
                ptask.UpdateReminderTime(OTDB, outputTaskIDs.ToArray, soonzeTime, "ot", 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestNotesAsFile()
        Try
            ' Forwards to the plugin's NotesActions with fixed arguments and this plugin's ID.
            BELREDOR.Plugin.NotesActions.RequestNotesAsFile(5, 133, PLUGIN_ID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After the notes file is processed, the open list form is refreshed, but only when its exact
    ''' type is frmReminder. A derived form type does not match Equals.
    ''' </summary>
    Public Shared Sub ProcessNotesFile(fPath As String)
        Try
            BELREDOR.Plugin.NotesActions.ProcessNotesFile(OMDB, fPath)

            Dim fm As List = PHost.GetListForm
            If Not fm Is Nothing Then
                If fm.GetType.Equals(GetType(frmReminder)) Then
                    CType(fm, frmReminder).OnRefreshReminder(New SharedNotesResultArg)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub LoadCalendarStartup()
        Try
            ' The setting defaults to False when absent, so the calendar opens at startup only
            ' when this is stored as enabled.
            Dim loadStartup As Boolean = OMDB.GetSettingsValue("LoadStartupInCalendar", CStr(False), False)
            If loadStartup Then
                OpenMonthViewCalendar(True, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a LEAVE message with mode USERSETTINGS and the last stored sync date.
    ''' ProcessLeaveSettings handles replies in that mode.
    ''' </summary>
    Public Shared Sub RequestLeaveUserSettings(Optional remoteServerID As Long = 0, Optional needRequestUserCalendar As Boolean = False)
        Try
            Dim syncdateKey As String = TaskActions.GetLeaveUserSyncDateKey(remoteServerID)
            Dim calendarSettingsKey As String = TaskActions.GetCalendarUserSettingsKey(remoteServerID)

            Dim otSet As OTSettings = New OTSettings
            Dim st As List(Of OTSettingArgs) = otSet.GetSettingValues(OTDB, New String() {syncdateKey, calendarSettingsKey})

            Dim syncdate As String = st.Where(Function(s) s.Type = syncdateKey).Select(Function(s) s.Value).FirstOrDefault
            Dim sval As String = st.Where(Function(s) s.Type = calendarSettingsKey).Select(Function(s) s.Value).FirstOrDefault

            ' If no calendar settings are stored, or they deserialize without ApprovedUsers, an
            ' empty syncdate is sent in place of the stored one.
            If String.IsNullOrEmpty(sval) OrElse ToClassObject(Of UserLeaveSettings)(sval).ApprovedUsers Is Nothing Then syncdate = String.Empty

            Dim msg As Packet.protocol.client.Message = New client.Message With {.Type = MessageType.normal_message}
            msg.Id = GetUniqueAlphaNumericID()
            msg.From = UserServices.GetCurrentUser.JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", Commands.CAD.LEAVE)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "USERSETTINGS")
            msg.SetAttribute("syncdate", syncdate)
            ' The rsid attribute is added only for a remote server (ID > 0). ProcessLeaveSettings
            ' reads the same attribute, and leaves the ID at 0 when it is absent.
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)

            UserServices.SendMessage(msg)
            ' User calendars are requested only for the local server, even when
            ' needRequestUserCalendar is set.
            If needRequestUserCalendar AndAlso remoteServerID = 0 Then RequestUserCalendars()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestUserLeaves(startDate As Date, endDate As Date, Optional roomKey As String = "", Optional forceMessage As Boolean = False)
        Try
            ' cmd 153 is used only when not forced, when IsLatestServer returns True for the given
            ' arguments, and when the server's file port answers. Otherwise the request uses the
            ' LEAVE command with mode USERLEAVES.
            Dim serverCheck As Boolean = Not forceMessage AndAlso PHost.IsLatestServer(2, 0, 70) AndAlso Common.Func.IsServerPortOpen(PHost.GetServerIpOnly, PHost.GetFilePort)
            Dim msg As Packet.protocol.client.Message = New client.Message With {.Type = MessageType.normal_message}
            msg.Id = GetUniqueAlphaNumericID()
            msg.From = UserServices.GetCurrentUser.JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            If serverCheck Then
                msg.SetAttribute("cmd", 153)
            Else
                msg.SetAttribute("cmd", Commands.CAD.LEAVE)
                msg.SetAttribute("leavemode", "USERLEAVES")
            End If
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("tz", Common.Func.GetCurrentOffset)
            ' The body carries the date range converted by ConvertDate and the optional room key,
            ' serialized as JSON with the sdate, edate and ckey fields of RequestUserLeavesArg.
            msg.Body = Newtonsoft.Json.JsonConvert.SerializeObject(New RequestUserLeavesArg With {.sdate = ConvertDate(startDate), .edate = ConvertDate(endDate), .ckey = roomKey})
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestUserLeave(eventID As Long, Optional remoteServerID As Long = 0)
        Try
            Dim msg As Packet.protocol.client.Message = New client.Message With {.Type = MessageType.normal_message}
            ' The leave's event ID is the message ID.
            msg.Id = eventID
            msg.From = UserServices.GetCurrentUser.JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", Commands.CAD.LEAVE)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "USERLEAVE")
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The local status in OTDB is updated first and the message is sent afterwards. If the local
    ''' update throws, nothing is sent.
    ''' </summary>
    Public Shared Sub RequestLeaveStatus(eventID As Long, statusID As Long)
        Try
            Dim otSet As OTSettings = New OTSettings
            Dim msg As Packet.protocol.client.Message = New client.Message With {.Type = MessageType.normal_message}
            msg.Id = eventID
            msg.From = UserServices.GetCurrentUser.JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", Commands.CAD.LEAVE)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "UPDATESTATUS")
            msg.Body = statusID

            Dim pt As OTProjectTask = New OTProjectTask
            pt.UpdateLeaveStatus(OTDB, eventID, "le", statusID, UserServices.GetCurrentUserID, 0)
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessLeaveSettings(msg As client.Message)
        Try
            ' Without OTDB nothing can be stored or read, so the message is ignored.
            If OTDB Is Nothing Then Exit Sub
            Dim mode As String = msg.GetAttribute("leavemode")
            Dim remoteServerID As Long
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)
            ' Modes are matched in upper case, so the case of the incoming attribute does not
            ' matter.
            mode = mode.ToUpper

            Select Case mode
                ' A status change reloads only that leave, and only when msg.Id parses to a
                ' positive ID found in OTDB. CheckNotification runs in every case.
                Case "UPDATESTATUS", "UPDATESTATUSCOMMENTS"
                    Dim tlist As List(Of OTProjectTaskArgs) = New List(Of OTProjectTaskArgs)
                    Dim leaveTask As OTProjectTaskArgs = Nothing
                    Dim ptask As OTProjectTask = New OTProjectTask

                    Dim eventID As Long
                    Long.TryParse(msg.Id, eventID)

                    If eventID > 0 Then
                        leaveTask = ptask.GetProjectTask(OTDB, eventID, "le", remoteServerID)
                    End If
                    If Not leaveTask Is Nothing Then
                        tlist.Add(leaveTask)
                        TaskEventHandlers.RaiseReloadTasks(tlist, False, remoteServerID)
                    End If

                    CheckNotification()

                Case "ADDCALENDARSETTINGS", "ADDLEAVETYPES", "ADDAPPROVER"
                    ' Of these three modes, only ADDCALENDARSETTINGS is forwarded to the
                    ' LeaveAdmin plugin. The other two, like SETTINGS, are accepted without any
                    ' action.
                    If mode = "ADDCALENDARSETTINGS" Then PHost.SendMessageToMyPlugin("LeaveAdmin", msg)

                Case "SETTINGS"

                Case "USERLEAVES"
                    ProcessUserLeaves(msg)

                Case "USERLEAVE"
                    ProcessUserLeave(msg)

                Case "USERLEAVENOTIFY"
                    ProcessUserLeaveNotify(msg)

                Case "SYNC"
                    ' SYNC asks again for this server's settings without requesting user
                    ' calendars.
                    RequestLeaveUserSettings(remoteServerID, False)

                Case "USERSETTINGS"
                    Dim syncdate As String = msg.GetAttribute("syncdate")
                    Dim otSet As OTSettings = New OTSettings
                    ' The sync date is always stored, even when the body is empty.
                    otSet.AddSetting(OTDB, TaskActions.GetLeaveUserSyncDateKey(remoteServerID), syncdate)

                    Dim jsonData As String = msg.Body
                    Dim isSavingOnLocalServer As Boolean
                    ' An empty body means the settings are unchanged, so the stored JSON is raised
                    ' with isSavingOnLocalServer False. A non-empty body is saved first and raised
                    ' with True.
                    If String.IsNullOrEmpty(jsonData) Then
                        isSavingOnLocalServer = False
                        jsonData = otSet.GetSettingValue(OTDB, TaskActions.GetCalendarUserSettingsKey(remoteServerID))
                    Else
                        isSavingOnLocalServer = True
                        otSet.AddSetting(OTDB, TaskActions.GetCalendarUserSettingsKey(remoteServerID), jsonData)
                    End If
                    EventHandlers.RaiseLeaveUserSettings(ToClassObject(Of UserLeaveSettings)(jsonData), isSavingOnLocalServer, remoteServerID)

                    ' Leave notifications queued under "LEAVENOTIFICATION" are removed from the
                    ' to-do list before they are processed, so each batch is handled once now that
                    ' the settings are known.
                    If ToDoTask.CheckTaskExists("LEAVENOTIFICATION") Then
                        Dim tlist As List(Of OTProjectTaskArgs) = ToDoTask.GetTaskList("LEAVENOTIFICATION")
                        ToDoTask.Remove("LEAVENOTIFICATION")

                        If Not tlist Is Nothing AndAlso tlist.Count > 0 Then ProcessLeaveNotification(tlist, "le", True, remoteServerID)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessUserLeaves(msg As client.Message)
        Try
            Dim remoteServerID As Long
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)
            ' USERLEAVES replies are raised as completed and not from a file.
            RaiseUserLeavesFromJson(msg.Body, remoteServerID, True, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a JSON array of leaves into Reminder items and raises them with isCompleted. If
    ''' deserialization fails, the error is logged. Only when isFromFile is True is an empty,
    ''' not-completed result raised before returning.
    ''' </summary>
    Private Shared Sub RaiseUserLeavesFromJson(json As String, remoteServerID As Long, Optional isCompleted As Boolean = True, Optional isFromFile As Boolean = False)
        Dim larg() As LimitedLeaveArgs = Nothing
        Try
            larg = ToClassObject(Of LimitedLeaveArgs())(json)
        Catch ex As Exception
            LogData(ex)
            If isFromFile Then EventHandlers.RaiseUserLeaves(Nothing, False)
            Exit Sub
        End Try

        ' Each leave becomes a Leave reminder whose reminder time and start time are both
        ' start_date. Repeat is "0", so SnoozeReminders never treats it as recurring.
        EventHandlers.RaiseUserLeaves(larg.Select(Function(r) New Reminder With {
                                                            .ReminderID = r.task_id,
                                                            .Key = CStr(r.task_id),
                                                            .Type = CStr(ReminderType.Leave),
                                                            .ReminderTime = ToDateTime(r.start_date),
                                                            .StartTime = ToDateTime(r.start_date),
                                                            .EndTime = ToDateTime(r.finish_date),
                                                            .RemoteServerID = remoteServerID,
                                                            .Duration = r.duration,
                                                            .Title = r.name,
                                                            .CreatedBy = r.created_by,
                                                            .Repeat = "0"}).ToList, isCompleted)
    End Sub

    Private Shared Sub ProcessUserLeave(msg As client.Message)
        Try
            ' When ParseUserLeave yields no task, no event is raised.
            Dim leaveTask As OTProjectTaskArgs = ParseUserLeave(msg)
            If leaveTask Is Nothing Then Exit Sub

            EventHandlers.RaiseUserLeave(leaveTask)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
