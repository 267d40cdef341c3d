Imports DDay.iCal.Serialization.iCalendar
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports BELREDOR.User
Imports BELREDOR.Common.Func
Imports BELREDOR.Plugin.OTDAL
Imports BELREDOR.Plugin
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports BELREDOR.Leave.Admin

Partial Friend Class ReminderActions

#Region "Declaration"

#Region "Variables"

    ''' <summary>
    ''' Calendar portion of the leave settings, filled by LoadLeaveSettings and passed to
    ''' LeaveActions.Weekdays so the Weekdays repeat option can tell whether a date is a working
    ''' day. It stays Nothing if no settings value is stored.
    ''' </summary>
    Private Shared CalendarSettings As CalendarSettings
    ''' <summary>
    ''' Shared repository at OM_DB_PATH that DoReminder, ReminderDisplay, CheckTaskClosed and
    ''' DoOfflineReminder use to read reminders and mark them sent. Init must run before any of
    ''' them, or those calls fail and only get logged.
    ''' </summary>
    Public Shared OMDB As OMRepository

#End Region

#End Region

#Region "Event "

    Public Shared Event DuplicateReminderEvent As DuplicateReminderEventEventHandler
    Public Shared Event AddReminderEvent As AddReminderEventEventHandler

#End Region

#Region "Constants"

    Const LEAVE_NOTIFY_GRACE_DAYS As Int16 = 2
#End Region

#Region "Member Part"

    ''' <summary>
    ''' Opens the shared repository first and then loads the calendar settings. An exception in
    ''' either step is logged, so OMDB or CalendarSettings may be left unset.
    ''' </summary>
    Public Shared Sub Init()
        Try
            OMDB = New OMRepository(OM_DB_PATH)
            LoadLeaveSettings()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the "calendar_user_settings" value from OTDB and deserializes it as UserLeaveSettings.
    ''' Only its Calendar part is kept.
    ''' </summary>
    Private Shared Sub LoadLeaveSettings()
        Try
            Dim oTSettings As New OTSettings
            Dim settingsVal As String = oTSettings.GetSettingValue(OTDB, "calendar_user_settings")

            ' An empty or missing value leaves CalendarSettings unchanged rather than clearing it.
            If String.IsNullOrEmpty(settingsVal) Then Return

            Dim oUserLeaveSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(settingsVal)

            CalendarSettings = oUserLeaveSettings.Calendar
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a reminder as a group-chat message from the current user to the user resolved from
    ''' ukey. ltime travels as the "rtime" attribute and becomes the reminder time on the receiving
    ''' side.
    ''' </summary>
    Private Shared Sub SendReminderMessage(ByVal description As String, ByVal ukey As String, ByVal ltime As String, Optional ByVal title As String = "")
        Try
            Dim msgUserInfo As UserInfo = UserServices.GetUser(UserID(ukey))
            Dim currentUserInfo As UserInfo = UserServices.GetCurrentUser()
            ' An unknown recipient ends the call quietly without sending anything.
            If msgUserInfo Is Nothing Then Return

            ' When only a title is given, it moves into the body so the message is not empty. For
            ' example, description "" and title "Call back" gives body "Call back" and no title
            ' attribute.
            If String.IsNullOrEmpty(description) AndAlso Not String.IsNullOrEmpty(title) Then
                description = title
                title = String.Empty
            End If

            Dim msg As New Message
            msg.Body = description
            msg.Type = MessageType.Groupchat

            ' Command 47 is the attribute ReminderUser's side relies on to treat this message as a
            ' reminder. The title attribute is added only when it is non-empty.
            msg.SetAttribute("cmd", 47)
            msg.SetAttribute("rtime", ltime)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            If Not String.IsNullOrEmpty(title) Then
                msg.SetAttribute("title", title)
            End If
            msg.From = currentUserInfo.JKey
            msg.To = msgUserInfo.JKey

            ' A reminder addressed to the current user is turned into a local popup through
            ' ReminderUser instead of going out over the network.
            If msgUserInfo.UserId = UserServices.GetCurrentUserID() Then
                ReminderUser(msg)
            Else
                UserServices.SendMessage(msg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the current user's own sessions that the reminder message with this id was seen. It
    ''' sends a group-chat message to itself carrying cmd 117 and a Headline "mt" attribute. An
    ''' empty id sends nothing.
    ''' </summary>
    Public Shared Sub SendReminderSeenMessage(messageID As String)
        Try
            If String.IsNullOrEmpty(messageID) Then Return

            Dim msg As protocol.client.Message
            msg = New protocol.client.Message()
            msg.Id = messageID
            msg.Type = protocol.client.MessageType.Groupchat
            msg.From = UserServices.GetCurrentUser().JKey
            msg.To = UserServices.GetCurrentUser().JKey

            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("mt", protocol.client.MessageType.Headline)
            msg.SetAttribute("cmd", 117)
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a new snooze time in the store that owns the reminder. Meeting, Task and OwnTask
    ''' reminders are updated through OTProjectTask, using the meeting id and event source decoded
    ''' from the key. Every other type is updated in its own OMRepository opened at OM_DB_PATH.
    ''' CheckTaskClosed passes 1900-01-01 here, the date the rest of this class treats as "no
    ''' snooze".
    ''' </summary>
    Public Shared Sub UpdateSnoozeTime(ByVal reminderKey As String, ByVal soonzeTime As Date, ByVal reminderType As Int16)
        Try
            Select Case reminderType
                Case ModRemind.ReminderType.Meeting, ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                    Dim oTProjectTask As New OTProjectTask
                    ' meetingDate starts at 0 and is handed to ToMeetingID along with the key. Its
                    ' value is then forwarded to UpdateReminderTime.
                    Dim meetingDate As Long
                    Dim eventSource As String = ToEventSource(reminderKey)
                    oTProjectTask.UpdateReminderTime(OTDB, ToMeetingID(reminderKey, meetingDate), soonzeTime, eventSource, meetingDate)
                Case Else
                    Dim oOMRepository As New OMRepository(OM_DB_PATH)
                    oOMRepository.UpdateReminderSnoozeTime(reminderKey, soonzeTime)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Marks the task behind a reminder key as completed ("C"). It decodes the server task id,
    ''' event source and the value forwarded as the remote server id, then delegates to
    ''' UpdateTaskStatusAndComments.
    ''' </summary>
    Public Shared Sub UpdateTaskStatus(ByVal reminderKey As String)
        Try
            Dim meetingDate As Long
            Dim serverID As Long = ToMeetingID(reminderKey, meetingDate)
            Dim evntsource As String = ToEventSource(reminderKey)
            UpdateTaskStatusAndComments(serverID, evntsource, "C", , meetingDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a status to a task in two stores, in order: first the local OTProjectTask row, then
    ''' I_SYNC_TASK with a PutTaskStatusArg built for the current user. If the task cannot be found
    ''' for this id, source and remote server, nothing is updated.
    ''' </summary>
    Public Shared Sub UpdateTaskStatusAndComments(ByVal serverTaskID As Long, ByVal source As String, ByVal statusType As String, Optional ByVal comments As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim otProjectTask As New OTProjectTask()
            ' Resolves the status code ("C", "P" and so on) to the status id for this source and
            ' remote server before anything is written.
            Dim statusID As Long = (New OTTaskStatus()).GetTaskStatusID(OTDB, statusType, source, remoteServerID)
            Dim projectTaskArgs As OTProjectTaskArgs = otProjectTask.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)
            If projectTaskArgs Is Nothing Then Return
            Dim projectID As Long = projectTaskArgs.ProjectID
            Dim putTaskStatusArg As New PutTaskStatusArg()
            putTaskStatusArg.userid = UserServices.GetCurrentUserID()
            putTaskStatusArg.taskid = serverTaskID
            putTaskStatusArg.source = source
            putTaskStatusArg.taskstatusid = statusID
            ' Only the code "C" sets the closed flag sent to the sync layer.
            putTaskStatusArg.isclosed = CBit(statusType.Equals("C"))
            putTaskStatusArg.projectid = projectID
            putTaskStatusArg.notes = comments

            Dim isStarted As Boolean
            ' Only the code "P" marks the task as started in the local update.
            If statusType = "P" Then isStarted = True
            otProjectTask.UpdateTaskStatus(OTDB, serverTaskID, source, statusID, remoteServerID, "", isStarted)
            I_SYNC_TASK.UpdateTaskStatus(OTDB, putTaskStatusArg, remoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Reminder User"
    ''' <summary>
    ''' Turns an incoming reminder message into a local Reminder and raises it. The user is taken
    ''' from msg.From, and a missing title falls back to that user's name. Each reminder gets a
    ''' fresh unique key, so repeated messages show as separate reminders.
    ''' </summary>
    Public Shared Sub ReminderUser(ByVal msg As protocol.client.Message)
        Try
            Dim usrKey As String = msg.From.ToString

            Dim rcvduserkey As Long = UserID(usrKey)
            Dim rcvduser As UserInfo = UserServices.GetUser(rcvduserkey)
            Dim title As String = msg.GetAttribute("title")

            Dim rtime As String = msg.GetAttribute("rtime")

            If String.IsNullOrEmpty(title) Then
                title = rcvduser.Name
            End If
            'NOTE: convert msg into reminder
            Dim r As New Reminder
            r.Key = GetUniqueAlphaNumericID()
            r.Users = rcvduser.UserId
            r.Type = CStr(ReminderType.Message)
            r.Title = title
            r.Details = msg.Body
            ' The "rtime" attribute set by SendReminderMessage becomes the reminder time as sent,
            ' without parsing.
            r.ReminderTime = rtime
            r.ReminderUserName = rcvduser.Name

            ' The notification popup is opened before the event is raised, so the new reminder has
            ' a place to be shown.
            OpenReminderNotificationPopup()
            EventHandlers.RaiseNewReminder(r)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Reminders Display"
    ''' <summary>
    ''' Acts on one due reminder according to its type, then marks it sent and, for display types,
    ''' raises it in the notification popup. dd is the date key passed on as the reminder time when
    ''' the reminder is forwarded to other users. An empty or unparsable Type falls back to Reminder
    ''' or to 0 respectively.
    ''' </summary>
    Public Shared Sub ReminderDisplay(ByVal itmx As Reminder, ByVal dd As String, ByVal datekey As String)
        Try
            Dim usr As UserInfo
            Dim rcvduser As UserInfo
            Dim currnetUserID As Long = UserServices.GetCurrentUserID()
            Dim rtype As Short

            If String.IsNullOrEmpty(itmx.Type) Then itmx.Type = CStr(ReminderType.Reminder)
            Short.TryParse(itmx.Type, rtype)

            Select Case rtype

                Case ReminderType.Reminder, ReminderType.OwnTask, _
                     ReminderType.Task, ReminderType.Meeting
                    usr = UserServices.GetCurrentUser()
                    ' The user's own reminder types are dropped while the current user is Offline.
                    ' They are also dropped while the user is Online unless
                    ' DISPLAY_MOBILE_STATUS_ONLINE is set. Returning here skips
                    ' UpdateIsSentInReminder, so the reminder is not marked sent.
                    If usr.UserStatus = UserStatus.Offline OrElse _
                                (Not ReminderModule.DISPLAY_MOBILE_STATUS_ONLINE AndAlso usr.UserStatus = UserStatus.Online) Then
                        Return
                    End If
                Case ReminderType.Message
                    ' Adding a trailing ";" makes a single recipient still split into an array.
                    ' For example, "15" becomes "15;" and yields {"15", ""}, and the empty entry
                    ' is skipped.
                    If Not itmx.Users.Contains(";") Then itmx.Users += ";"
                    Dim recipients As String() = Split(itmx.Users, ";")
                    For j As Integer = 0 To UBound(recipients)
                        If Not String.IsNullOrEmpty(recipients(j)) Then
                            Dim tmpu As String
                            ' Recipients written with "@" are keys and are converted to a user id.
                            ' Plain entries are used as ids directly.
                            If (recipients(j).Contains("@")) Then
                                tmpu = UserID(recipients(j))
                            Else
                                tmpu = recipients(j)
                            End If

                            rcvduser = UserServices.GetUser(tmpu)
                            If rcvduser Is Nothing Then Continue For

                            ' Each recipient is filtered by status with the same Offline and
                            ' Online rule used for the current user above.
                            If rcvduser.UserStatus = UserStatus.Offline Then
                                Continue For
                            Else
                                If Not ReminderModule.DISPLAY_MOBILE_STATUS_ONLINE AndAlso rcvduser.UserStatus = UserStatus.Online Then
                                    Continue For
                                End If

                                ' When the current user is a recipient, a copy retyped as a plain
                                ' Reminder is raised locally, so the original message item is not
                                ' changed. Other recipients receive it as a message.
                                If (rcvduser.UserId = currnetUserID) Then
                                    OpenReminderNotificationPopup()

                                    Dim newr As New Reminder
                                    CopyTo(itmx, newr)

                                    newr.Type = CStr(ReminderType.Reminder)
                                    newr.Users = currnetUserID
                                    EventHandlers.RaiseNewReminder(newr)
                                Else
                                    If recipients(j) <> Nothing Then
                                        SendReminderMessage(itmx.Details, recipients(j), dd, itmx.Title)
                                    End If
                                End If

                            End If


                        End If
                    Next
                Case ReminderType.RunApp
                    ' Details holds the program or path to launch.
                    System.Diagnostics.Process.Start(itmx.Details)
                Case ReminderType.RunWebsite
                    Dim rstr As String = itmx.Details
                    If (InStr(UCase(rstr), "HTTP://") = 0 AndAlso InStr(UCase(rstr), "HTTPS://") = 0) Then
                        rstr = "http://" + rstr
                    End If

                    Process.Start(rstr)
            End Select

            ' Every type that reaches this point is marked sent by key, including Message, RunApp
            ' and RunWebsite.
            OMDB.UpdateIsSentInReminder(itmx.Key)
            Dim rtyp As String = itmx.Type
            ' Message reminders are left out here because they were already raised per recipient
            ' above. Computer actions and task or meeting types are raised in the popup.
            Select Case rtype
                Case ReminderType.Reminder, ReminderType.LogOffComputer, ReminderType.ShutdownComputer, ReminderType.RebootComputer, _
                    ReminderType.OwnTask, _
                    ReminderType.Task, ReminderType.Meeting
                    OpenReminderNotificationPopup()
                    EventHandlers.RaiseNewReminder(itmx)
            End Select

            itmx = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Do Reminder"
    ''' <summary>
    ''' Returns today's date at the reminder's hour and minute when the repeat option says the
    ''' reminder falls on today. Otherwise it returns 1900-01-01, which the caller treats as "not
    ''' today". Both sides are reduced to strings and compared. For example, a Yearly reminder on 15
    ''' March at 10:30 gives "0315" on both sides on 15 March, so the result is today at 10:30.
    ''' </summary>
    Private Shared Function GetRepeatTime(ByVal currentTime As Date, ByVal repeatOption As String, ByVal reminderTime As Date) As Date
        Try
            Dim repeatTime As New Date(1900, 1, 1)
            Dim currentTimeStr As String = String.Empty
            Dim reminderTimeStr As String = String.Empty
            Dim reminderDay As Integer
            Dim repeatOpt As Integer

            Integer.TryParse(repeatOption, repeatOpt)
            ' The day used for Monthly and Yearly comes from CheckAndConvertToLastMonthDay for the
            ' current year and month, not directly from reminderTime.Day.
            reminderDay = TaskActions.CheckAndConvertToLastMonthDay(reminderTime, currentTime.Year, currentTime.Month)

            Select Case repeatOpt
                Case RepeatOptions.Daily
                    currentTimeStr = ConvertDateWithoutSeparator(Now)
                    reminderTimeStr = currentTimeStr
                Case RepeatOptions.Weekly
                    ' Weekly compares localized day names from the current UI culture, so both
                    ' sides always use the same culture.
                    currentTimeStr = Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(Now.DayOfWeek)
                    reminderTimeStr = Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(reminderTime.DayOfWeek)
                Case RepeatOptions.Monthly
                    currentTimeStr = Now.Day
                    reminderTimeStr = reminderDay
                Case RepeatOptions.Yearly
                    currentTimeStr = Now.ToString("MMdd", Globalization.CultureInfo.InvariantCulture)
                    reminderTimeStr = reminderTime.ToString("MM", Globalization.CultureInfo.InvariantCulture) _
                     & reminderDay.ToString("00")

                Case RepeatOptions.Weekdays

                    currentTimeStr = ConvertDateWithoutSeparator(currentTime)
                    reminderTimeStr = currentTimeStr
                    ' Weekdays matches every day, then clears the reminder side when
                    ' LeaveActions.Weekdays counts no working day for today. That makes the
                    ' comparison fail and the 1900 date be returned.
                    Dim workingDayCount As Integer = Plugin.LeaveActions.Weekdays(CalendarSettings, currentTime, currentTime, False, False, New Date(1900, 1, 1), New Date(1900, 1, 1))
                    If workingDayCount = 0 Then
                        reminderTimeStr = String.Empty
                    End If
            End Select

            If currentTimeStr = reminderTimeStr Then
                repeatTime = New Date(Now.Year, Now.Month, Now.Day, _
                            reminderTime.Hour, reminderTime.Minute, 0)
            End If


            Return repeatTime
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function
    ''' <summary>
    ''' Called on each scheduler tick. It gathers the current user's stored reminders plus today's
    ''' meetings, then displays each one that is due at the current minute. Times are truncated to
    ''' the minute, so a reminder fires only on the tick whose minute matches. When there is nothing
    ''' to check, the scheduler timer is stopped.
    ''' </summary>
    Public Shared Sub DoReminder()
        Dim snoozetime As Date
        Dim snoozeDateKey As String
        Dim ReminderDateTime As New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)

        Dim StartDT As String = Now
        Dim EndDT As String = Now
        Dim StartMonth As String = Now.Month
        Dim EndMonth As String = Now.Month
        Dim today As Date = Now.Date
        Dim currentTime As New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)

        Try
            Dim reminders As List(Of Reminder) = OMDB.GetReminder(UserServices.GetCurrentUserID(), Now)

            ' Today's meetings are merged into the same list, so they pass through the same
            ' due-time checks as stored reminders.
            Dim meetings As List(Of Reminder) = GetMeetingsForDate("", "", UserServices.GetCurrentUserID(), New Date(1900, 1, 1), New Date(1900, 1, 1), today, Nothing, False, 0)
            If (meetings IsNot Nothing) Then
                If (reminders Is Nothing) Then reminders = New List(Of Reminder)
                reminders.AddRange(meetings)
            End If
            If reminders Is Nothing OrElse reminders.Count = 0 Then
                ReminderScheduler.EndTimer()
                Return
            End If

            Dim dateKey As String = DateKeyFormat(ReminderDateTime)


            For Each ritem In reminders

                If Val(ritem.Type) = ReminderType.Task Then
                    ' Applies to a task with no usable start time (year 1900 or midnight) or whose
                    ' reminder time has already passed. If its end time falls today with a time of
                    ' day, the reminder is moved up to the end time and tagged "TD". The tag later
                    ' triggers a task update message.
                    If (ritem.StartTime.Year <= 1900 OrElse ((ritem.StartTime.Hour = 0 AndAlso ritem.StartTime.Minute = 0) OrElse (ritem.ReminderTime < currentTime))) Then
                        If ritem.EndTime.Date = today Then
                            If (ritem.EndTime.Hour > 0 OrElse ritem.EndTime.Minute > 0) Then
                                If ritem.ReminderTime < ritem.EndTime Then ritem.ReminderTime = ritem.EndTime

                                ritem.ModuleType = "TD"
                            End If

                        End If
                    End If
                End If

                Dim ddateKey As String = DateKeyFormat(ritem.ReminderTime)
                ' A reminder at exactly midnight is treated as having no time and is never fired.
                If (ritem.ReminderTime.Hour = 0 AndAlso ritem.ReminderTime.Minute = 0) Then
                    Continue For
                End If
                ' Reminders dated in a future day are skipped. Past days are still considered for
                ' repeats.
                If Now.Date < ritem.ReminderTime.Date Then Continue For
                Dim reminderTm As Date = New Date(ritem.ReminderTime.Year, ritem.ReminderTime.Month, _
                                    ritem.ReminderTime.Day, ritem.ReminderTime.Hour, ritem.ReminderTime.Minute, 0)
                Dim isRepeatable As Boolean = ritem.Repeat.Equals("1")
                ' A real snooze time (year after 1900) takes precedence. It waits until the snooze
                ' minute has arrived, requires the base reminder or today's repeat to be due, and
                ' then fires only when the snooze date key equals the current one.
                If (ritem.SnoozeTime IsNot Nothing) Then
                    If CToDateTime(ritem.SnoozeTime).Year > 1900 Then
                        snoozetime = CToDateTime(ritem.SnoozeTime)
                        snoozetime = New Date(snoozetime.Year, snoozetime.Month, snoozetime.Day, _
                                        snoozetime.Hour, snoozetime.Minute, 0)
                        If snoozetime > ReminderDateTime Then
                            Continue For
                        End If
                        If isRepeatable Then
                            Dim repeatTime As Date = GetRepeatTime(ReminderDateTime, ritem.Repeat_option, reminderTm)
                            If (repeatTime.Year = 1900) Then
                                Continue For
                            ElseIf (repeatTime > ReminderDateTime) Then
                                Continue For
                            End If
                        Else
                            If (reminderTm > ReminderDateTime) Then
                                Continue For
                            End If
                        End If

                        snoozeDateKey = DateKeyFormat(snoozetime)
                        If dateKey = snoozeDateKey Then
                            If CheckTaskClosed(ritem) Then
                                Continue For
                            End If
                            ReminderDisplay(ritem, dateKey, ddateKey)
                            Continue For
                        End If
                    End If
                End If
                ' For repeating reminders only part of each date key is compared: the second
                ' space-separated token plus the last two characters. Non-repeating reminders
                ' compare the whole key.
                Dim currDate As Object
                Dim recurrDate As Object
                If (isRepeatable) Then
                    currDate = Split(dateKey, " ")(1) & Right(dateKey, 2)
                    recurrDate = Split(ddateKey, " ")(1) & Right(ddateKey, 2)
                Else
                    currDate = dateKey
                    recurrDate = ddateKey
                End If

                Dim currMonthDay As Integer = TaskActions.CheckAndConvertToLastMonthDay(ritem.ReminderTime, ReminderDateTime.Year, ReminderDateTime.Month)
                Dim recurrOption As Integer
                Integer.TryParse(ritem.Repeat_option, recurrOption)

                ' StartDT comes from the reminder and EndDT from now, reduced to the granularity
                ' of the repeat option. For example, Monthly compares day numbers, so a reminder
                ' on the 5th fires on the 5th of each month. Unknown options compare full dates.
                Select Case recurrOption
                    Case RepeatOptions.Daily
                        EndDT = ConvertDateWithoutSeparator(ReminderDateTime)
                        If isRepeatable Then
                            StartDT = EndDT
                        Else
                            StartDT = ConvertDateWithoutSeparator(ritem.ReminderTime)
                        End If
                    Case RepeatOptions.Weekly
                        StartDT = Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(ritem.ReminderTime.DayOfWeek)
                        EndDT = Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(ReminderDateTime.DayOfWeek)
                    Case RepeatOptions.Monthly
                        StartDT = currMonthDay
                        EndDT = ReminderDateTime.Day
                    Case RepeatOptions.Yearly
                        StartDT = ritem.ReminderTime.ToString("MM", Globalization.CultureInfo.InvariantCulture) & currMonthDay.ToString("00")
                        EndDT = ReminderDateTime.ToString("MMdd", Globalization.CultureInfo.InvariantCulture)
                    Case RepeatOptions.Weekdays
                        EndDT = ConvertDateWithoutSeparator(ReminderDateTime)
                        StartDT = EndDT
                        Dim workingDayCount As Integer = Plugin.LeaveActions.Weekdays(CalendarSettings, ReminderDateTime, ReminderDateTime, False, False, New Date(1900, 1, 1), New Date(1900, 1, 1))
                        ' On a non-working day a Weekdays reminder is skipped entirely.
                        If workingDayCount = 0 Then Continue For
                    Case Else
                        EndDT = ConvertDateWithoutSeparator(ReminderDateTime)
                        StartDT = ConvertDateWithoutSeparator(ritem.ReminderTime)
                End Select

                ' The reminder fires when both the repeat-period strings and the date keys match.
                ' A closed "TR" task is skipped instead, and is marked sent by CheckTaskClosed.
                If (EndDT = StartDT) AndAlso currDate = recurrDate Then
                    If CheckTaskClosed(ritem) Then
                        Continue For
                    End If
                    ReminderDisplay(ritem, dateKey, ddateKey)
                    ' Task reminders tagged "TD" earlier also notify the Task plugin to refresh
                    ' that task. The remote server id is sent only when it is positive.
                    If ritem.ModuleType = "TD" Then
                        Dim msg As New Message
                        msg.Id = ritem.ReminderID
                        msg.SetAttribute("updatetask", "1")
                        msg.SetAttribute("source", "")
                        If (ritem.RemoteServerID > 0) Then msg.SetAttribute("rsid", ritem.RemoteServerID)

                        PHost.SendMessageToMyPlugin("Task", msg)
                    End If
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only reminders with ModuleType "TR" are checked. When their task is closed, the reminder is
    ''' marked sent and its snooze is reset to the 1900 "no snooze" date before True is returned.
    ''' Any other module type, or an error, returns False.
    ''' </summary>
    Private Shared Function CheckTaskClosed(ByVal itmx As Reminder) As Boolean
        Try
            If itmx.ModuleType = "TR" Then
                Dim otds As New OTProjectTask
                If otds.CheckTaskClosed(OTDB, itmx.ModuleID, 0) Then
                    OMDB.UpdateIsSentInReminder(itmx.Key)
                    Dim rtype As Short
                    Short.TryParse(itmx.Type, rtype)
                    UpdateSnoozeTime(itmx.Key, New Date(1900, 1, 1), rtype)
                    Return True
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replays reminders that came due while the user was away, limited to those no more than two
    ''' calendar days old. For example, one due three days ago is skipped. The same date key is
    ''' passed for both keys of ReminderDisplay.
    ''' </summary>
    Public Shared Sub DoOfflineReminder()
        Dim dDay As String

        Try
            Dim reminders As List(Of Reminder) = OMDB.GetOfflineReminder(UserServices.GetCurrentUserID())
            If reminders Is Nothing OrElse reminders.Count = 0 Then Exit Sub

            For Each itmx In reminders
                If itmx.ReminderTime <= Now Then
                    If (DateDiff(DateInterval.Day, itmx.ReminderTime.Date, Now.Date) <= 2) Then
                        dDay = DateKeyFormat(itmx.ReminderTime)
                        ReminderDisplay(itmx, dDay, dDay)
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Clear Reminder with Key"
    ''' <summary>
    ''' Removes the reminder with this key from the notification window, if that window currently
    ''' exists.
    ''' </summary>
    Public Shared Sub ClearReminderDisplay(ByVal key As String)
        Try
            If REMINDER_NOTIFICATION IsNot Nothing Then REMINDER_NOTIFICATION.RemoveOldReminderIfExists(key, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#End Region

End Class
