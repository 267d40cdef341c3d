#Region " Imports "

Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports BELREDOR.User

#End Region

Partial Class ReminderActions

#Region "Declaration"

#End Region

#Region "Add/Edit/Delete Events"

#End Region

#Region "Set Reminder Actions"

   Public Shared Sub Init()
      Try
         ' If the repository constructor throws, LoadLeaveSettings is skipped and the error is
         ' only logged, so later callers of OMDB get no signal here.
         OMDB = New OMRepository(OM_DB_PATH)
         LoadLeaveSettings()
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Reads the "calendar_user_settings" value from OTDB, deserializes it into UserLeaveSettings
   ''' and keeps only its Calendar part in CalendarSettings, which repeat option 4 in GetRepeatTime
   ''' and DoReminder passes to LeaveActions.Weekdays. An empty value returns early and leaves
   ''' CalendarSettings as it was.
   ''' </summary>
   Private Shared Sub LoadLeaveSettings()
      Try
         Dim result As String = New OTSettings().GetSettingValue(OTDB, "calendar_user_settings")
         If String.IsNullOrEmpty(result) Then Return
         Dim settings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(result)
         CalendarSettings = settings.Calendar
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Sends a reminder to the user identified by ukey, which is converted with UserID. Unknown
   ''' users are silently ignored. When the description is empty but a title exists, the title
   ''' becomes the body and is cleared, so it is not also sent as a separate attribute.
   ''' </summary>
   Private Shared Sub SendReminderMessage(description As String, ukey As String, ltime As String, Optional title As String = "")
      Try
         Dim lui As UserInfo = UserServices.GetUser(UserID(ukey))
         Dim info = UserServices.GetCurrentUser
         If lui Is Nothing Then Return
         If String.IsNullOrEmpty(description) AndAlso Not String.IsNullOrEmpty(title) Then
            description = title
            title = String.Empty
         End If
         ' Builds a cmd 47 receipt request carrying the caller's time string in "rtime" and the
         ' optional "title". ReminderUser reads exactly these attributes back.
         Dim msg As Message = New Message
         msg.Body = description
         msg.Type = MessageType.ReceiptRequest
         msg.SetAttribute("cmd", 47)
         msg.SetAttribute("rtime", ltime)
         msg.SetAttribute("pluginid", PLUGIN_ID)
         If Not String.IsNullOrEmpty(title) Then
            msg.SetAttribute("title", title)
         End If
         msg.From = info.JKey
         msg.To = lui.JKey
         ' When the target is the current user, the message is handled locally through
         ' ReminderUser instead of being sent.
         If lui.UserId = UserServices.GetCurrentUserID Then
            ReminderUser(msg)
         Else
            UserServices.SendMessage(msg)
         End If
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Sends a cmd 117 / mt 5 receipt request from and to the current user, reusing the given
   ''' message id so it refers to an existing message. An empty id sends nothing.
   ''' </summary>
   Public Shared Sub SendReminderSeenMessage(messageID As String)
      Try
         If String.IsNullOrEmpty(messageID) Then Return
         Dim msg As New Message
         msg.Id = messageID
         msg.Type = MessageType.ReceiptRequest
         msg.From = UserServices.GetCurrentUser.JKey
         msg.To = UserServices.GetCurrentUser.JKey
         msg.SetAttribute("pluginid", PLUGIN_ID)
         msg.SetAttribute("mt", 5)
         msg.SetAttribute("cmd", 117)
         UserServices.SendMessage(msg)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Types 7, 8 and 9 are task reminders, whose key is split into an event source and a task id.
   ''' The same sID variable goes to ToMeetingID and then to UpdateReminderTime as the remote server
   ''' id. Every other type updates the snooze time in a new OMRepository. CheckTaskClosed passes
   ''' 1900-01-01 here, and DoReminder only honours snooze times with a year above 1900.
   ''' </summary>
   Public Shared Sub UpdateSnoozeTime(reminderKey As String, soonzeTime As Date, reminderType As Short)
      Try
         Dim typ = reminderType
         Select Case typ
            Case 7, 8, 9
               'tasks
               Dim sID As Long
               Dim source As String
               Dim otTask As New OTProjectTask
               source = ToEventSource(reminderKey)
               otTask.UpdateReminderTime(OTDB, ToMeetingID(reminderKey, sID), soonzeTime, source, sID)
            Case Else
               Dim repository As New OMRepository(OM_DB_PATH)
               repository.UpdateReminderSnoozeTime(reminderKey, soonzeTime)
         End Select
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Resolves the task id, remote server id and source from the reminder key, then always closes
   ''' the task with status "C" and no comments.
   ''' </summary>
   Public Shared Sub UpdateTaskStatus(reminderKey As String)

      Try
         Dim remoteServerID As Long
         Dim taskID = ToMeetingID(reminderKey, remoteServerID)
         Dim source = ToEventSource(reminderKey)
         'Marking the task C because reminder is repeat, either not repeat or any other repeat reminder
         'final repeat reminder time will close the task
         UpdateTaskStatusAndComments(taskID, source, "C", "", remoteServerID)
      Catch ex As Exception
         LogData(ex)
      End Try

   End Sub

   ''' <summary>
   ''' Looks up the status id for statusType and loads the task, returning without any change if the
   ''' task is not found. The local task record is updated first, then the same change is pushed
   ''' through I_SYNC_TASK as a PutTaskStatusArg.
   ''' </summary>
   Public Shared Sub UpdateTaskStatusAndComments(serverTaskID As Long, source As String, statusType As String, Optional comments As String = "", Optional remoteServerID As Long = 0)
      Try
         Dim task As New OTProjectTask
         Dim statusID As Long = (New OTTaskStatus).GetTaskStatusID(OTDB, statusType, source, remoteServerID)
         Dim taskArg As OTProjectTaskArgs = task.GetProjectTask(OTDB, serverTaskID, source, remoteServerID)
         If taskArg Is Nothing Then Return
         Dim projectID As Long = taskArg.ProjectID
         Dim arg As New PutTaskStatusArg
         arg.userid = UserServices.GetCurrentUserID
         arg.taskid = serverTaskID
         arg.source = source
         arg.taskstatusid = statusID
         ' isclosed is set only for status "C" and isPending only for "P". Any other status leaves
         ' both false.
         arg.isclosed = CBit(New Boolean?(statusType.Equals("C")))
         arg.projectid = projectID
         arg.notes = comments
         Dim isPending As Boolean = False
         If statusType = "P" Then isPending = True
         task.UpdateTaskStatus(OTDB, serverTaskID, source, statusID, remoteServerID, "", isPending)
         I_SYNC_TASK.UpdateTaskStatus(OTDB, arg, remoteServerID)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

#Region "Reminder"

   ''' <summary>
   ''' Handles a cmd 47 message such as SendReminderMessage builds. The sender becomes the
   ''' reminder's user, and the sender's name replaces a missing title. The result is raised as a
   ''' user-type (Type 1) reminder under a fresh key. CDate parses "rtime" with the current culture,
   ''' so an unparsable time string ends in the catch block and nothing is shown.
   ''' </summary>
   Public Shared Sub ReminderUser(msg As Message)
      Try
         Dim lui As UserInfo = UserServices.GetUser(UserID(msg.From.ToString))
         Dim name As String = msg.GetAttribute("title")
         Dim ltime As String = msg.GetAttribute("rtime")
         If String.IsNullOrEmpty(name) Then
            name = lui.Name
         End If
         Dim itm As Reminder = New Reminder
         itm.Key = GetUniqueAlphaNumericID()
         itm.Users = lui.UserId
         itm.Type = 1
         itm.Title = name
         itm.Details = msg.Body
         itm.ReminderTime = CDate(ltime)
         itm.ReminderUserName = lui.Name
         OpenReminderNotificationPopup()
         EventHandlers.RaiseNewReminder(itm)

      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Acts on a reminder by type: 0 text, 1 user, 2 executable, 3 URL, and 7 to 9 tasks. An empty
   ''' type becomes 0, and a non-numeric type also parses to 0.
   ''' </summary>
   Public Shared Sub ReminderDisplay(ByVal itmx As Reminder, ByVal dd As String, datekey As String)
      Try
         Dim currentUserID As Long = UserServices.GetCurrentUserID
         If String.IsNullOrEmpty(itmx.Type) Then itmx.Type = 0
         Dim iType As Short
         Short.TryParse(itmx.Type, iType)
         Select Case iType
            Case 0, 7, 8, 9 '0-text,1-User,2-exe,3-Url
               Dim liu As UserInfo = UserServices.GetCurrentUser
               ' Text and task reminders return here before being marked sent when the current
               ' user is offline. The same happens when the user is mobile-online and
               ' DISPLAY_MOBILE_STATUS_ONLINE is off.
               If liu.UserStatus = UserStatus.Offline OrElse
                  (Not ReminderModule.DISPLAY_MOBILE_STATUS_ONLINE AndAlso liu.UserStatus = UserStatus.MobileOnline) Then
                  Return
               End If
            Case 1
               Dim uuu As String
               ' Users is a semicolon list of ids or "@" addresses. Appending ";" makes a single
               ' entry still split into an array, and empty pieces are skipped. For example,
               ' "12;a@x" yields "12" and "a@x".
               If Not itmx.Users.Contains(";") Then itmx.Users = itmx.Users & ";"
               Dim arru() As String = Split(itmx.Users, ";")
               For k As Integer = 0 To UBound(arru)
                  If Not String.IsNullOrEmpty(arru(k)) Then
                     Dim liu As UserInfo
                     If (arru(k).Contains("@")) Then
                        uuu = UserID(arru(k))
                     Else
                        uuu = arru(k)
                     End If
                     liu = UserServices.GetUser(CLng(uuu))
                     If liu IsNot Nothing AndAlso Not liu.UserStatus = UserStatus.Offline Then
                        If ReminderModule.DISPLAY_MOBILE_STATUS_ONLINE OrElse Not liu.UserStatus = UserStatus.MobileOnline Then
                           ' The current user gets a local copy with Type 0 and Users set to their
                           ' own id. Other online recipients receive a message with dd as the
                           ' time.
                           If liu.UserId = currentUserID Then
                              OpenReminderNotificationPopup()
                              Dim dto As New Reminder
                              CopyTo(itmx, dto)
                              dto.Type = 0
                              dto.Users = currentUserID
                              EventHandlers.RaiseNewReminder(dto)
                           Else
                              If Not arru(k) = Nothing Then
                                 SendReminderMessage(itmx.Details, arru(k), dd, itmx.Title)
                              End If
                           End If
                        End If
                     End If
                  End If
               Next
            Case 2
               Process.Start(itmx.Details)
            Case 3
               Dim stx As String
               stx = itmx.Details
               If Not stx.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                  If Not stx.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then stx = "http://" & stx
               End If
               Dim webUri As Uri = Nothing
               If Uri.TryCreate(stx, UriKind.Absolute, webUri) AndAlso
                  (webUri.Scheme = Uri.UriSchemeHttp OrElse webUri.Scheme = Uri.UriSchemeHttps) Then
                  Process.Start(webUri.AbsoluteUri)
               End If
         End Select

         ' Every reminder that reaches this point is marked sent, whatever its type.
         OMDB.UpdateIsSentInReminder(itmx.Key)

         Dim typ As String = itmx.Type
         ' Types 1 to 3 were already acted on above. Types 0 and 4 to 9 are shown in the
         ' notification popup here.
         Select Case iType
            Case 0, 4, 5, 6, 7, 8, 9
               OpenReminderNotificationPopup()
               EventHandlers.RaiseNewReminder(itmx)
         End Select
         itmx = Nothing
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Returns today at the reminder's hour and minute when today matches the repeat option,
   ''' otherwise the 1900-01-01 sentinel. Option 0 compares a value with itself, so it matches
   ''' daily. Option 1 matches the weekday name, option 2 the day of month, and option 3 month and
   ''' day. Option 4 is daily except when Weekdays counts 0 working days. An unparsable option
   ''' counts as 0. Example: a weekly 09:30 reminder matches on its weekday and returns today at
   ''' 09:30:00.
   ''' </summary>
   Private Shared Function GetRepeatTime(currentTime As Date, repeatOption As String, reminderTime As Date) As Date
      Try
         Dim t = New Date(1900, 1, 1)
         Dim d1 = String.Empty, d2 = String.Empty
         Dim lastMonthDay As Integer
         Dim repeatIndex As Integer
         Integer.TryParse(repeatOption, repeatIndex)
         lastMonthDay = TaskActions.CheckAndConvertToLastMonthDay(reminderTime, currentTime.Year, currentTime.Month)

         Select Case repeatIndex
            Case 0
               d1 = ConvertDateWithoutSeparator(Now)
               d2 = d1
            Case 1
               d1 = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(Now.DayOfWeek)
               d2 = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(reminderTime.DayOfWeek)
            Case 2
               d1 = Now.Day
               d2 = lastMonthDay
            Case 3
               d1 = Now.ToString("MMdd", System.Globalization.CultureInfo.InvariantCulture)
               d2 = reminderTime.ToString("MM", System.Globalization.CultureInfo.InvariantCulture) + lastMonthDay.ToString("00")
            Case 4
               d1 = ConvertDateWithoutSeparator(currentTime)
               d2 = d1
               If LeaveActions.Weekdays(CalendarSettings, currentTime, currentTime, False, False, New Date(1900, 1, 1), New Date(1900, 1, 1)) = 0 Then d2 = String.Empty
         End Select

         If d1 = d2 Then
            t = New Date(Now.Year, Now.Month, Now.Day, reminderTime.Hour, reminderTime.Minute, 0)
         End If
         Return t
      Catch ex As Exception
         LogData(ex)
      End Try
   End Function

   ''' <summary>
   ''' Periodic check that merges the user's stored reminders with today's meeting reminders. When
   ''' there are none, it stops the scheduler timer. All times are truncated to the minute, so
   ''' matching works at minute granularity.
   ''' </summary>
   Public Shared Sub DoReminder()
      Dim d = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
      Dim dd = CStr(Now)
      Dim ddx = CStr(Now)
      Dim d3 = CStr(Now.Month)
      Dim d4 = CStr(Now.Month)

      Dim dt = Now.Date
      Dim tnow = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
      Try
         Dim listItm As List(Of Reminder) = OMDB.GetReminder(UserServices.GetCurrentUserID(), Now)
         Dim certificateForMeeting = GetMeetingsForDate("", "", UserServices.GetCurrentUserID, New Date(1900, 1, 1), New Date(1900, 1, 1), dt, Nothing, False, 0)
         If certificateForMeeting IsNot Nothing Then
            If listItm Is Nothing Then listItm = New List(Of Reminder)
            listItm.AddRange(certificateForMeeting)
         End If
         If listItm Is Nothing OrElse listItm.Count = 0 Then
            ReminderScheduler.EndTimer()
            Return
         End If
         Dim dc As String = DateKeyFormat(d)
         For Each itm As Reminder In listItm
            ' A type 8 item with no usable start time moves its firing time to its end time and is
            ' tagged "TD". No usable start means a year up to 1900, a midnight start, or a
            ' reminder already past. It also must end today at a non-midnight time, and the tag
            ' triggers the Task plugin message below.
            If Val(itm.Type) = 8 Then
               If itm.StartTime.Year <= 1900 OrElse
                  ((itm.StartTime.Hour = 0 AndAlso itm.StartTime.Minute = 0) OrElse itm.ReminderTime < tnow) Then
                  If itm.EndTime.Date = dt Then
                     If itm.EndTime.Hour > 0 OrElse itm.EndTime.Minute > 0 Then
                        If itm.ReminderTime < itm.EndTime Then itm.ReminderTime = itm.EndTime
                        itm.ModuleType = "TD"
                     End If
                  End If
               End If
            End If
            Dim result As String = DateKeyFormat(itm.ReminderTime)
            ' A midnight reminder time is treated as having no time and is skipped. So is a
            ' reminder dated after today.
            If itm.ReminderTime.Hour = 0 AndAlso itm.ReminderTime.Minute = 0 Then
               Continue For
            End If
            If Now.Date < itm.ReminderTime.Date Then
               Continue For
            End If
            Dim tReminderTime As New Date(itm.ReminderTime.Year, itm.ReminderTime.Month, itm.ReminderTime.Day, itm.ReminderTime.Hour, itm.ReminderTime.Minute, 0)
            Dim repeated As Boolean = itm.Repeat.Equals("1")

            Dim snoozeTime As Date = Nothing
            ' A snooze year above 1900 counts as set. A future snooze waits. A repeated reminder
            ' also waits until today's occurrence has come, where the 1900 sentinel means not
            ' today. A one-off waits until its original time has passed. The snoozed reminder
            ' displays only in the exact minute of the snooze, and otherwise falls through to the
            ' normal check.
            If itm.SnoozeTime.HasValue Then
               If CToDateTime(itm.SnoozeTime).Year > 1900 Then
                  snoozeTime = CToDateTime(itm.SnoozeTime)
                  snoozeTime = New Date(snoozeTime.Year, snoozeTime.Month, snoozeTime.Day, snoozeTime.Hour, snoozeTime.Minute, 0)
                  If snoozeTime > d Then
                     Continue For
                  ElseIf repeated Then
                     Dim repeatedSnoozeTime As Date = GetRepeatTime(d, itm.Repeat_option, tReminderTime)
                     If repeatedSnoozeTime.Year = 1900 Then
                        Continue For
                     ElseIf repeatedSnoozeTime > d Then
                        Continue For
                     End If
                  ElseIf tReminderTime > d Then
                     Continue For
                  End If
                  Dim s As String = DateKeyFormat(snoozeTime)
                  If dc = s Then
                     If CheckTaskClosed(itm) Then
                        Continue For
                     End If
                     ReminderDisplay(itm, dc, result)
                     Continue For
                  End If
               End If
            End If

            Dim lalertTime, lrecTime As String
            ' For repeats, the comparison uses only the second space-separated token of the date
            ' key plus its last two characters. This drops the date, and the date match is then
            ' decided by the repeat option below.
            If repeated Then
               lalertTime = Split(dc, " ")(1) & Right(dc, 2)
               lrecTime = Split(result, " ")(1) & Right(result, 2)
            Else
               lalertTime = dc
               lrecTime = result
            End If

            Dim lm As Integer = TaskActions.CheckAndConvertToLastMonthDay(itm.ReminderTime, d.Year, d.Month)

            Dim monthType As Integer
            Dim dateTo As String
            Dim d1 As String
            Integer.TryParse(itm.Repeat_option, monthType)
            ' Builds a pair per repeat option: dateTo from the current minute and d1 from the
            ' reminder. For a repeated option 0 both are today, which gives a daily match. A
            ' one-off option 0 and unknown options compare full dates. Option 4 skips days where
            ' Weekdays returns 0.
            Select Case monthType
               Case 0
                  dateTo = ConvertDateWithoutSeparator(d)
                  If repeated Then
                     d1 = dateTo
                  Else
                     d1 = ConvertDateWithoutSeparator(itm.ReminderTime)
                  End If
               Case 1
                  d1 = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(itm.ReminderTime.DayOfWeek)
                  dateTo = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.GetDayName(d.DayOfWeek)
               Case 2
                  d1 = lm
                  dateTo = d.Day
               Case 3
                  d1 = itm.ReminderTime.ToString("MM", System.Globalization.CultureInfo.InvariantCulture) + lm.ToString("00")
                  dateTo = d.ToString("MMdd", System.Globalization.CultureInfo.InvariantCulture)
               Case 4
                  dateTo = ConvertDateWithoutSeparator(d)
                  d1 = dateTo
                  If LeaveActions.Weekdays(CalendarSettings, d, d, False, False, New Date(1900, 1, 1), New Date(1900, 1, 1)) = 0 Then
                     Continue For
                  End If
               Case Else
                  dateTo = ConvertDateWithoutSeparator(d)
                  d1 = ConvertDateWithoutSeparator(itm.ReminderTime)
            End Select
            ' Fires only when both the date key and the time key match. A run that misses that
            ' minute does not display the reminder here.
            If dateTo = d1 AndAlso lalertTime = lrecTime Then
               If CheckTaskClosed(itm) Then
                  Continue For
               End If
               ReminderDisplay(itm, dc, result)
               Dim ln As String = itm.ModuleType

               ' "TD" items also tell the Task plugin to update the task, sending the reminder id
               ' and "rsid" only when the remote server id is positive.
               If ln = "TD" Then
                  Dim ms As New Message
                  ms.Id = CStr(itm.ReminderID)
                  ms.SetAttribute("updatetask", "1")
                  ms.SetAttribute("source", "")
                  If itm.RemoteServerID > 0 Then ms.SetAttribute("rsid", itm.RemoteServerID)
                  PHost.SendMessageToMyPlugin("Task", ms)
               End If
            End If
         Next


      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Only "TR" items are checked. A closed task marks the reminder sent and clears its snooze with
   ''' the 1900 sentinel, and True makes callers skip it. If ModuleID has no value, the exception is
   ''' logged and False is returned.
   ''' </summary>
   Private Shared Function CheckTaskClosed(itmx As Reminder) As Boolean
      Try
         If itmx.ModuleType = "TR" Then
            If (New OTProjectTask).CheckTaskClosed(OTDB, itmx.ModuleID.Value, 0) Then
               OMDB.UpdateIsSentInReminder(itmx.Key)
               Dim typ As Short
               Short.TryParse(itmx.Type, typ)
               UpdateSnoozeTime(itmx.Key, New Date(1900, 1, 1), typ)
               Return True
            End If
         End If
      Catch ex As Exception
         LogData(ex)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Shows pending offline reminders whose time has passed, but only up to two calendar days back.
   ''' DateDiff counts date boundaries, so a reminder from three days ago (3 &gt; 2) is skipped
   ''' while one from two days ago is shown. The reminder's own key is passed as both date
   ''' arguments.
   ''' </summary>
   Public Shared Sub DoOfflineReminder()
      Try
         Dim listItm As List(Of Reminder) = OMDB.GetOfflineReminder(UserServices.GetCurrentUserID())
         If listItm Is Nothing OrElse listItm.Count = 0 Then Return

         Dim dc As String
         For Each itm As Reminder In listItm
            Dim dt As Date = itm.ReminderTime
            If dt > Now Then Continue For
            If DateDiff(DateInterval.Day, itm.ReminderTime.Date, Now.Date) > 2 Then Continue For
            dc = DateKeyFormat(itm.ReminderTime)
            ReminderDisplay(itm, dc, dc)
         Next
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Removes a shown reminder by key from the notification window. This is a no-op before that
   ''' window exists.
   ''' </summary>
   Public Shared Sub ClearReminderDisplay(key As String)
      Try
         If REMINDER_NOTIFICATION IsNot Nothing Then
            REMINDER_NOTIFICATION.RemoveOldReminderIfExists(key, False)
         End If
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

#End Region

#End Region

End Class
