' Converts between project-task records and reminder records, fetches meetings for a date range,
' and turns incoming meeting updates into HTML chat notifications. ConvertToReminder and
' ConvertReminderToTask map fields in each direction, and ConvertArrayToString flattens followers
' into a semicolon list. GetMeetingsForDate resolves room users through GetRoomUsers, queries the
' task store, loads the users of the returned tasks and hands both lists to ConvertToReminder.
' ProcessTaskNotification runs leave notifications first, narrows the list with TrimMeetings,
' builds HTML per recipient and sends all messages in one batch. The query, filter and
' notification members catch and log exceptions rather than throwing them.
Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports BELREDOR.Plugin
Imports System.Text
Partial Class ReminderActions

    ''' <summary>
    ''' Mutates the argument as well as reading it: Source may become empty, and UserRole and
    ''' RemoteServerID may be overwritten, so the caller sees those changes on n afterwards.
    ''' </summary>
    Public Shared Function ConvertToReminder(n As OTProjectTaskArgs, curUID As Long,
                                             Optional remoteServerID As Long = 0) As BELREDOR.OMDB.DTO.Reminder
        If n Is Nothing Then Return Nothing
        ' Normalising a null Source lets the ToLower and Trim calls below run without a null
        ' check.
        If n.Source Is Nothing Then n.Source = String.Empty
        Dim sourceType As String
        ' Matching is case-insensitive and ignores surrounding spaces, so " MT " maps to Meeting;
        ' any unknown or empty source falls through to Task.
        Select Case n.Source.ToLower().Trim()
            Case "mt" : sourceType = ReminderType.Meeting
            Case "le" : sourceType = ReminderType.Leave
            Case "ot" : sourceType = ReminderType.OwnTask
            Case Else : sourceType = ReminderType.Task
        End Select

        ' UserRole comes from the first follower whose UserID equals curUID; if no follower
        ' matches, FirstOrDefault yields the default value of the Type property. When Followers is
        ' null, the existing UserRole is kept.
        If n.Followers IsNot Nothing Then
            n.UserRole = (From u In n.Followers
                          Where u.UserID = curUID
                          Select u.Type).FirstOrDefault()
        End If

        ' A nonzero remoteServerID only fills an empty RemoteServerID and never replaces one
        ' already set. This must run before the object below is built, because the Key and
        ' RemoteServerID fields read n.RemoteServerID.
        If remoteServerID > 0 AndAlso n.RemoteServerID = 0 Then
            n.RemoteServerID = remoteServerID
        End If

        ' IsSent is always True and IsDeleted always False on the returned reminder. Repeat is 1
        ' only when the repeat text is non-empty, and IsAllDay is true only when Duration equals
        ' 1. Organizer compares Source exactly with "ot", unlike the case-insensitive type mapping
        ' above, so a source of "OT" gives Type OwnTask but Organizer AssigneeID rather than
        ' MapAssigneeID.
        Return New BELREDOR.OMDB.DTO.Reminder() With
            {
                .ReminderID = n.ServerTaskID,
                .ReminderTime = n.ReminderDate,
                .SortTime = n.StartDate,
                .StartTime = n.StartDate,
                .EndTime = n.FinishDate,
                .Details = n.Description,
                .Key = ModRemind.ToMeetingKey(n.ServerTaskID, n.Source, n.RemoteServerID),
                .Title = n.TaskName,
                .Type = sourceType,
                .IsSent = True,
                .Users = ConvertArrayToString(n.Followers),
                .Repeat = IIf(String.IsNullOrEmpty(n.Repeat), 0, 1),
                .Repeat_option = n.Repeat,
                .IsDeleted = False,
                .ModuleType = "",
                .ModuleID = n.PercentageComplete,
                .SnoozeTime = New DateTime(599266080000000000),
                .Organizer = IIf(n.Source = "ot", n.MapAssigneeID, n.AssigneeID),
                .CreatedBy = n.CreatedBy,
                .ProjectName = n.ProjectName,
                .IsAllDay = IIf(n.Duration = 1, True, False),
                .TaskStatusID = n.TaskStatusID,
                .Duration = n.Duration,
                .UserRole = n.UserRole,
                .RemoteServerID = n.RemoteServerID,
                .CreatedName = n.CreatedByName,
                .AssigneeName = n.AssigneeName,
                .OriginatedBy = n.OriginatedBy,
                .OriginatedByName = n.OriginatedByName,
                .LastModifiedBy = n.ModifiedBy,
                .IsApprovalRequested = n.IsApprovalRequested
               }
    End Function

    ''' <summary>
    ''' This is not an inverse of ConvertToReminder. ReminderTime lands in CreatedDate, the reminder
    ''' Key becomes GroupChatKey, HostIp becomes DuplicateGroupChatKey, and the flat Users string
    ''' goes into TempFollowers.
    ''' </summary>
    Public Shared Function ConvertReminderToTask(n As BELREDOR.OMDB.DTO.Reminder) As OTProjectTaskArgs
        If n Is Nothing Then Return Nothing
        Dim sourceKey As String
        ' Source is set to "oc" only for OwnCalendar reminders; for every other type the variable
        ' keeps the String default of Nothing.
        If n.Type = ReminderType.OwnCalendar Then sourceKey = "oc"
        Return New OTProjectTaskArgs() With
           {
               .ServerTaskID = n.ReminderID,
               .CreatedDate = n.ReminderTime,
               .StartDate = n.StartTime,
               .FinishDate = n.EndTime,
               .Description = n.Details,
               .GroupChatKey = n.Key,
               .TaskName = n.Title,
               .Source = sourceKey,
               .CreatedBy = n.CreatedBy,
               .Notes = n.ReminderUserName,
               .TempFollowers = n.Users,
               .DuplicateGroupChatKey = n.HostIp
           }
    End Function

    ''' <summary>
    ''' Joins follower IDs in list order, so followers 3, 7 and 12 produce "3;7;12". A null list
    ''' gives an empty string, and an empty list also joins to an empty string.
    ''' </summary>
    Private Shared Function ConvertArrayToString(meetingUsers As List(Of OTProjectTaskUserArgs)) As String
        If meetingUsers Is Nothing Then Return String.Empty
        Return String.Join(";", meetingUsers.Select(Function(u) u.UserID).ToArray())
    End Function

    Public Shared Sub OnBeforeSendMessage(pluginID As String, type As String, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Select Case type
                Case "ADDTASK"
                    ToDoTask.Add(msg.Id, msg)
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every argument is optional and is passed straight through to GetMeetingList together with
    ''' the room users and the current user's display name. Returns Nothing when the query returns
    ''' Nothing or any step throws, because the catch block logs and falls through without a return
    ''' value.
    ''' </summary>
    Public Shared Function GetMeetingsForDate(Optional taskMode As String = "", Optional taskKey As String = "", Optional userID As Long = 0,
                                            Optional startDate As DateTime = #1/1/1900#, Optional finishDate As DateTime = #1/1/1900#, Optional reminderDate As DateTime = #1/1/1900#,
                                            Optional source() As String = Nothing, Optional needTodayClosedTasks As Boolean = True, Optional duration As Short = Nothing) As List(Of BELREDOR.OMDB.DTO.Reminder)
        Try
            Dim oTask As New OTProjectTask
            Dim oTaskUsers As New OTProjectTaskUsers
            Dim oTaskArgs As List(Of OTProjectTaskArgs)
            Dim userArgs As List(Of OTProjectTaskUserArgs)
            Dim taskID() As Long

            Dim oMeetings As List(Of BELREDOR.OMDB.DTO.Reminder) = Nothing
            ' Room users are resolved before the query so that chat and board modes can scope the
            ' meeting list to the members of that room.
            Dim roomUsers = GetRoomUsers(taskMode, taskKey)

            oTaskArgs = oTask.GetMeetingList(OTDB, source, taskMode, taskKey, userID, startDate, finishDate, reminderDate, "", needTodayClosedTasks, duration, UserServices.GetCurrentUserDisplayName(), roomUsers)
            If oTaskArgs IsNot Nothing Then
                ' Null entries are skipped when collecting ServerTaskIDs, and the resulting IDs
                ' are used to load the "mt" user rows for all returned tasks in a single call.
                taskID = oTaskArgs.Where(Function(m) m IsNot Nothing).Select(Function(m) m.ServerTaskID).ToArray
                userArgs = oTaskUsers.GetProjectTaskUsers(OTDB, taskID, "mt", 0)

                ' Passes the task list together with the user rows to ConvertToReminder, which
                ' returns the reminder list.
                oMeetings = ConvertToReminder(oTaskArgs, userArgs)
            End If
            Return oMeetings
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only modes "C" and "B" look up room members by taskKey; any other mode returns an empty
    ''' array. On an exception the function logs and returns Nothing instead of an array.
    ''' </summary>
    Public Shared Function GetRoomUsers(taskMode As String, taskKey As String) As Long()
        Try
            Dim users As Long() = New Long() {}
            Select Case taskMode
                Case "C", "B"
                    Dim chatRoomUsers = UserServices.GetChatRoomFullUserList(taskKey)
                    If chatRoomUsers IsNot Nothing Then
                        users = chatRoomUsers.Select(Function(ru) ru.ServerUserID).ToArray()
                    End If
            End Select

            ' Guarantees callers receive an empty array rather than Nothing on the normal path.
            If users Is Nothing Then users = New Long() {}
            Return users
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The comparison is exact and case-sensitive, so only sources written as "mt" are kept; "MT"
    ''' is dropped even though ConvertToReminder would treat it as a meeting. A null list is
    ''' returned as is, and if filtering throws, the unfiltered input is returned.
    ''' </summary>
    Public Shared Function TrimMeetings(oMeetings As List(Of OTProjectTaskArgs)) As List(Of OTProjectTaskArgs)
        Try
            If oMeetings IsNot Nothing Then
                Return oMeetings.Where(Function(m) m.Source = "mt").ToList()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return oMeetings
    End Function

    ''' <summary>
    ''' Same filter as TrimMeetings but for "le" sources, with the same null and exception
    ''' behaviour.
    ''' </summary>
    Public Shared Function TrimLeave(oLeaves As List(Of OTProjectTaskArgs)) As List(Of OTProjectTaskArgs)
        Try
            If oLeaves IsNot Nothing Then
                Return oLeaves.Where(Function(m) m.Source = "le").ToList()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return oLeaves
    End Function

    Public Shared Sub ProcessTaskNotification(oTaskArgs As List(Of OTProjectTaskArgs), source As String, remoteServerID As Long)
        Try
            ' Leave notifications are processed from the full list before it is narrowed to
            ' meetings, so leave entries are handled even though they are filtered out next.
            ProcessLeaveNotification(oTaskArgs, source, False, remoteServerID)

            oTaskArgs = TrimMeetings(oTaskArgs)

            If oTaskArgs Is Nothing OrElse oTaskArgs.Count = 0 Then Return

            Dim newTasksHtml As New StringBuilder
            Dim taskAddedHtml As New StringBuilder
            Dim taskDetailsHtml As New StringBuilder
            Dim assignedByUserHtml As New StringBuilder

            Dim oTaskStatus As New OTTaskStatus
            Dim taskStatusList = oTaskStatus.GetTaskStatusList(OTDB, source, remoteServerID)
            Dim notificationusers As New List(Of BELREDOR.Plugin.NotificationUser)

            Dim currentUser As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetCurrentUser()
            Dim currentUserID As Long = currentUser.UserId
            Dim currentUsername As String = currentUser.Name
            Dim newTaskCount As Short = 0
            ' Server meetings, those whose source is exactly "ot", skip the local assignee-name
            ' lookup below.
            Dim isServerMeeting As Boolean = source.Equals("ot")
            ' Declared outside the loop. The photo lookup further down receives the user resolved
            ' for that recipient, if any.
            Dim asigeeUser As BELREDOR.User.UserInfo = Nothing
            For Each oTaskArg As OTProjectTaskArgs In oTaskArgs
                Dim assigneeID As Long = oTaskArg.AssigneeID
                Dim modifiedBy As Long = oTaskArg.ModifiedBy
                Dim AssignedTo As String = String.Empty
                ' Changes made by the current user produce no notification. Only an assignee
                ' change is pushed to the plugin group chat, after which the loop moves on to the
                ' next meeting.
                If modifiedBy = currentUserID Then
                    If oTaskArg.IsAssigneeChanged Then
                        PHost.UpdateInPluginGroupChat(ToGroupChatKey(oTaskArg.GroupChatKey), "Assignee", oTaskArg.AssigneeID, "")
                    End If
                    Continue For
                End If

                Dim newTask As String = String.Empty
                Dim roomKey As String = String.Empty
                Dim projectName As String = String.Empty

                projectName = oTaskArg.ProjectName
                If projectName Is Nothing Then projectName = String.Empty

                If Not isServerMeeting AndAlso assigneeID > 0 AndAlso remoteServerID = 0 Then
                    asigeeUser = UserServices.GetUser(assigneeID)
                    If asigeeUser IsNot Nothing Then oTaskArg.AssigneeName = asigeeUser.Name
                End If

                ' For remote-server items without a project name, the notification is attributed
                ' to the current user and labelled with the creator's name. When the current user
                ' is also the creator, the creator is resolved by name and their ID is used
                ' instead, with the label cleared.
                If remoteServerID > 0 AndAlso String.IsNullOrEmpty(projectName) Then
                    modifiedBy = currentUserID
                    AssignedTo = oTaskArg.CreatedByName
                    If (modifiedBy = oTaskArg.CreatedBy) Then
                        asigeeUser = UserServices.GetUserByName(oTaskArg.CreatedByName)
                        If asigeeUser IsNot Nothing Then
                            modifiedBy = asigeeUser.UserId
                            AssignedTo = String.Empty
                        End If
                    End If
                End If

                ' Task names pass through ReplaceHtmlTags before being embedded in the
                ' notification HTML.
                oTaskArg.TaskName = ReplaceHtmlTags(oTaskArg.TaskName)
                If oTaskArg.IsNewTask Then
                    newTask = String.Format("<b>{0}</b>", oTaskArg.TaskName)
                    ' newTaskCount counts new meetings across the whole batch, not per recipient,
                    ' and later decides the plural banner text for every recipient.
                    newTaskCount += 1
                ElseIf oTaskArg.IsAssigneeChanged Then
                    newTask = oTaskArg.TaskName
                ElseIf oTaskArg.IsAssigneeChangedAndTaskNotAvailable Then
                    newTask = oTaskArg.TaskName
                End If
                Dim taskNotification = GetTaskNotificationHtml(oTaskArg.ServerTaskID, "Meeting", newTask, source,
                                                               oTaskArg.StartDate, oTaskArg.FinishDate, oTaskArg.AssigneeName, oTaskArg.ProjectName,
                                                               oTaskArg.ModifiedDate, modifiedBy, oTaskArg.IsNewTask,
                                                               projectName, roomKey, oTaskArg.IsAssigneeChangedAndTaskNotAvailable,
                                                               oTaskArg.TaskPriority, remoteServerID, oTaskArg.Description)
                ' New meetings fall into four cases: created today with an assignee, created today
                ' without one, older and assigned to the current user, or older and assigned to
                ' someone else. Each case passes the HTML in a different argument position of
                ' AddNotificationUser.
                If oTaskArg.IsNewTask Then
                    If oTaskArg.CreatedDate.Date = Now.Date Then
                        If assigneeID > 0 Then
                            TaskActions.AddNotificationUser(notificationusers, modifiedBy, projectName, taskNotification, "", "", "", "", "", "", "", remoteServerID, AssignedTo, "", "", oTaskArg, False)
                        Else
                            TaskActions.AddNotificationUser(notificationusers, modifiedBy, projectName, "", "", "", "", "", taskNotification, "", "", remoteServerID, AssignedTo, "", "", oTaskArg, False)
                        End If
                    Else
                        If assigneeID = currentUserID Then
                            TaskActions.AddNotificationUser(notificationusers, modifiedBy, projectName, "", "", "", "", "", "", taskNotification, "", remoteServerID, AssignedTo, "", "", oTaskArg, False)
                        Else
                            TaskActions.AddNotificationUser(notificationusers, modifiedBy, projectName, "", "", "", "", "", "", "", taskNotification, remoteServerID, AssignedTo, "", "", oTaskArg, False)
                        End If
                    End If
                ElseIf oTaskArg.IsAssigneeChanged Then
                    PHost.UpdateInPluginGroupChat(ToGroupChatKey(oTaskArg.GroupChatKey), "Assignee", oTaskArg.AssigneeID, "")
                ElseIf oTaskArg.IsAssigneeChangedAndTaskNotAvailable Then
                    TaskActions.AddNotificationUser(notificationusers, modifiedBy, projectName, "", "", "", "", taskNotification, "", "", "", remoteServerID, AssignedTo, "", "", oTaskArg, False)
                End If
            Next

            ' AddNotificationUser has grouped the HTML per recipient; each entry now becomes one
            ' message in the outgoing queue.
            If notificationusers.Count > 0 Then

                Dim server = UserServices.GetCurrentUser().JKey.Server
                Dim jid As Jid = UserServices.GetCurrentUser().JKey

                Dim sb = New StringBuilder
                Dim messages = New Queue(Of client.Message)
                Dim cuid As Long = jid.User
                Dim nickName As String = String.Empty
                Dim userPhoto As String = String.Empty
                Dim isCurrentUser As Boolean
                Dim fromJid As String
                For Each nUser In notificationusers
                    nickName = String.Empty
                    userPhoto = String.Empty
                    asigeeUser = Nothing
                    Dim msg = New client.Message

                    ' A recipient ID of zero is treated as the current user, whose ID comes from
                    ' the current JID.
                    If nUser.UserID = 0 Then nUser.UserID = cuid

                    ' A room key makes the message a chatroom message sent from the room. For
                    ' remote servers, the nickname is the recipient's display name in that room.
                    ' Without a room key, the message is a direct chat from the recipient's user
                    ' key.
                    If Not String.IsNullOrEmpty(nUser.RoomKey) Then
                        fromJid = nUser.RoomKey
                        msg.SetAttribute("chatroom", 1)
                        msg.Type = client.MessageType.Chatroom

                        If remoteServerID > 0 Then
                            Dim cur = BELREDOR.User.UserServices.GetChatRoomFullUserList(nUser.RoomKey)
                            If cur IsNot Nothing Then
                                nickName = (From ru In cur
                                            Where ru.ServerUserID = nUser.UserID
                                            Select ru.UserDisplayName).FirstOrDefault()
                            End If
                        End If
                    Else
                        fromJid = TaskActions.MakeUserKey(nUser.UserID)
                        msg.Type = client.MessageType.Chat
                    End If

                    isCurrentUser = nUser.UserID.Equals(currentUserID)

                    ' For direct chats from a remote server, the nickname is the creator's name,
                    ' and the message is styled as another user's whenever that name differs from
                    ' the current user's name, even if the IDs matched.
                    If String.IsNullOrEmpty(nUser.RoomKey) Then
                        If remoteServerID > 0 Then
                            nickName = nUser.CreatedByName
                            If currentUsername <> nickName Then
                                isCurrentUser = False
                            End If
                        Else
                            asigeeUser = UserServices.GetUser(nUser.UserID)
                            If asigeeUser IsNot Nothing Then nickName = asigeeUser.Name
                        End If
                    End If

                    sb.Append("<div class='sep'></div>")
                    sb.AppendFormat("<div class='message {0} nobg'>", IIf(isCurrentUser, "my-message", "other-message"))

                    ' The name header is added only when a nickname was found. The compact view
                    ' and the normal view use different markup, and the photo is added only for
                    ' chatroom messages. The nickname is HTML-encoded in both views.
                    If Not String.IsNullOrEmpty(nickName) Then
                        If (PHost.GetCompactChatView()) Then
                            Dim AddStyleIfUserName As String = String.Empty
                            sb.Append("<div class='name-container'>")
                            If msg.Type = client.MessageType.Chatroom Then
                                userPhoto = UserServices.GetUserPhotoPath(asigeeUser, nickName)
                                sb.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>", userPhoto)
                                AddStyleIfUserName = "margin-bottom:15px;"
                            End If
                            sb.AppendFormat("<span class='{1}' style='{2}'>{0}</span><span class='msg_time margin-left-10'>{3}</span>", System.Net.WebUtility.HtmlEncode(nickName), IIf(isCurrentUser, "currentusernickname", "nickname"), AddStyleIfUserName, ToFullDateTimeFormat(Now))
                            sb.Append("</div>")
                        Else
                            If msg.Type = client.MessageType.Chatroom Then
                                userPhoto = UserServices.GetUserPhotoPath(asigeeUser, nickName)
                                sb.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>", userPhoto)
                            End If
                            sb.AppendFormat("<div class='message-data {1}'><span class='message-data-name'>{0}</span><span class='message-data-time margin-left-10'>{2}</span></div>", System.Net.WebUtility.HtmlEncode(nickName), IIf(isCurrentUser, "align-right", ""), ToFullDateTimeFormat(Now))
                        End If
                    End If

                    If nUser.NewTasksHtml.Length > 0 Then
                        ' The suffix "s" is appended when more than one new meeting occurred in
                        ' the batch, so two new meetings produce "New Meetings" for every
                        ' recipient that has new-meeting HTML.
                        sb.AppendFormat("<div class='notify-banner'>" + ChangeLanguageForText("New Meeting") + "{0}</div>", IIf(newTaskCount > 1, "s", ""))
                        sb.Append(nUser.NewTasksHtml.ToString())
                    End If

                    If nUser.NewTaskAddedHtml.Length > 0 Then
                        sb.Append("<div class='notify-banner'>" + ChangeLanguageForText("Meeting Added") + "</div>")
                        sb.Append(nUser.NewTaskAddedHtml.ToString())
                    End If

                    If nUser.NewTaskAssignedHtml.Length > 0 Then
                        sb.Append("<div class='notify-banner'>" + ChangeLanguageForText("Meeting Organizer") + "</div>")
                        sb.Append(nUser.NewTaskAssignedHtml.ToString())
                    End If

                    If nUser.NewTaskFollowerHtml.Length > 0 Then
                        sb.Append("<div class='notify-banner'>" + ChangeLanguageForText("Meeting Attendees") + "</div>")
                        sb.Append(nUser.NewTaskFollowerHtml.ToString())
                    End If

                    If nUser.AssigneeAndTaskNotAvailableHtml.Length > 0 Then
                        sb.Append("<div class='notify-banner'>" + ChangeLanguageForText("Meeting Organizer Changed") + "</div>")
                        sb.Append(nUser.AssigneeAndTaskNotAvailableHtml.ToString())
                    End If

                    sb.Append("</div>")
                    sb.Append("<div class='sep'></div>")

                    ' Each message is addressed to the current user's own JID, with From set to
                    ' the room or user key, so the notification appears in the current user's
                    ' client as coming from that room or person.
                    msg.Id = GetUniqueAlphaNumericID()
                    msg.Body = sb.ToString()
                    msg.SetAttribute("apititle", "Task")
                    msg.To = jid
                    msg.From = New Jid(fromJid)
                    msg.SetAttribute("notify", "1")
                    msg.SetAttribute("otr", 1)
                    msg.SetAttribute("alert", 1)
                    msg.SetAttribute("task", 1)
                    messages.Enqueue(msg)
                    ' The builder is reused across recipients, so clearing it here keeps one
                    ' recipient's HTML out of the next message.
                    sb.Clear()
                Next
                ' All messages are handed to the host in a single SendMessage call, not one call
                ' per recipient.
                If messages.Count > 0 Then
                    PHost.SendMessage(messages)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
