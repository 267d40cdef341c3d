Imports BELREDOR.User.UserServices
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports DDay.iCal.Serialization.iCalendar
Imports System.Globalization
Imports System.Text
Imports BELREDOR.Plugin
Imports BELREDOR.Common.Func
Imports BELREDOR.Plugin.Func
Imports BELREDOR.User
Imports BELREDOR.Packet
Imports BELREDOR.Reminders.language

Partial Class ReminderActions

#Region "Task"


    ''' <summary>
    ''' Builds the HTML card for a task or meeting notification. The source code picks the captions:
    ''' "" or "ot" gets "Due Date", "Assignee" and a "Description" block, "mt" gets "Date",
    ''' "Organizer" and a "Message" block, and any other source gets "Date" and "Organizer" with no
    ''' description block, because param stays empty. Each section is appended only when its inputs
    ''' are present. On an exception the error is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetTaskNotificationHtml(serverTaskID As Long, apiTitle As String, body As String, source As String, startTime As DateTime, finishDate As DateTime, assignee As String, project As String, modifiedDate As DateTime, modifiedBy As Long, isNewTask As Boolean, assingeeRoom As String,
                                                   Optional perCentageCompleted As String = "", Optional isAssigneeChangedAndTaskNotAvailable As Boolean = False, Optional tPriority As Short = 0, Optional remoteServerID As Long = 0, Optional description As String = "") As String
        Try
            Dim strTitle As String = String.Empty
            ' Passes the literal "Meeting" with the task ID, source and remote server ID to the
            ' host's OpenEvent. It is attached to the title only while the task is still available
            ' to this user.
            Dim opentaskmdeetEvent As String = String.Format("onclick=""window.external.OpenEvent('{0}','{1}','{2}', '{3}')""", "Meeting", serverTaskID, source, remoteServerID)
            Dim param As String = ""
            Dim startFinishDateCaption As String
            Dim assigneeOrganizer As String
            If source = "" Or source = "ot" Then
                startFinishDateCaption = ChangeLanguageForText("Due Date")
                assigneeOrganizer = ChangeLanguageForText("Assignee")
            Else
                startFinishDateCaption = ChangeLanguageForText("Date")
                assigneeOrganizer = ChangeLanguageForText("Organizer")
            End If

            Select Case source
                Case "", "ot"
                    param = ChangeLanguageForText("Description")
                Case "mt"
                    param = ChangeLanguageForText("Message")
            End Select

            Dim sb = New StringBuilder
            sb.Append("<div class='notify_container notify-task'>")
            sb.Append("<div class='notify-detail' style='border-left-color:#dc3545;'>")
            ' {1}{0} puts the title before the body, {2} is the modified time, {3} the click
            ' handler and {4} a cursor style. The two IIf calls are mutually exclusive, so the
            ' title is either clickable or shows a default cursor. The body is inserted as given,
            ' not encoded here; SendNotificationToSameUser passes it through ReplaceHtmlTags
            ' first.
            sb.AppendFormat("<div class='notify-taskname' {3} style='{4}'>{1}{0}<div class='msg_time'>{2}</div></div>",
                            body,
                            strTitle,
                            ToFullDateTimeFormat(modifiedDate),
                            IIf(Not isAssigneeChangedAndTaskNotAvailable, opentaskmdeetEvent, ""),
                            IIf(isAssigneeChangedAndTaskNotAvailable, "cursor:default;", ""))
            ' A year of 1900 or earlier means "no date". The date row appears when at least one of
            ' the two dates is real, for example a placeholder start with a real finish.
            If startTime.Year > 1900 OrElse finishDate.Year > 1900 Then
                sb.AppendFormat("<div class='notify-caption'>{0}</div>", startFinishDateCaption)
                sb.AppendFormat("<div class='notify-text'>{0}</div>", GetDateTimeFormatForNotification(startTime, finishDate))
            End If

            Select Case source
                Case "", "ot"
                    ' Percentage is shown only for task sources. It arrives as text and a "%" is
                    ' appended, so "40" renders as "40%".
                    If Not String.IsNullOrEmpty(perCentageCompleted) Then
                        sb.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Percentage Completed"))
                        sb.AppendFormat("<div class='notify-text'>{0}%</div>", perCentageCompleted)
                    End If
            End Select

            ' The description needs both a caption (set only for "", "ot" or "mt") and non-empty
            ' text. It is trimmed and HTML-encoded, and the white-space-pre class keeps its line
            ' breaks.
            If Not String.IsNullOrEmpty(param) AndAlso Not String.IsNullOrEmpty(description) Then
                sb.AppendFormat("<div class='notify-caption'>{0}</div>", param)
                sb.AppendFormat("<div class='notify-text white-space-pre'>{0}</div>", HttpHtmlEncode(description.Trim))
            End If

            If Not String.IsNullOrEmpty(assignee) Then

                ' The lookup is by display name and is used only to pick the assignee's photo.
                Dim userInfo = GetUserByName(assignee)
                sb.AppendFormat("<div class='notify-caption'>{0}</div>", assigneeOrganizer)
                sb.AppendFormat("<div class='notify-text notify-assignee'><img class='middle' src=""{1}"">{0}</div>", HttpHtmlEncode(assignee), GetUserPhotoPath(userInfo, assignee))
            End If
            ' The project line appears only when no assignee room is given. For an empty source,
            ' the project value is resolved as a chat room to show its name and photo; if no room
            ' is found, the name is cleared and the line is skipped. For other sources, the raw
            ' project text is shown with an empty image source.
            If Not String.IsNullOrEmpty(project) AndAlso String.IsNullOrEmpty(assingeeRoom) Then
                Dim displayName As String = project
                Dim photoPath As String = String.Empty
                ''for personal task / group task get chat room name according to project
                If String.IsNullOrEmpty(source) Then
                    Dim crInfo = GetChatRoom(project)
                    If crInfo IsNot Nothing Then
                        displayName = crInfo.ChatRoomName
                        photoPath = crInfo.PhotoPath
                    Else
                        displayName = String.Empty
                    End If
                End If
                If Not String.IsNullOrEmpty(displayName) Then sb.AppendFormat("<div class='notify-project'><img src='{0}' /> {1}</div>", photoPath, HttpHtmlEncode(displayName))
            End If
            ' Closes notify-detail and then notify_container, followed by a separator.
            sb.Append("</div>")
            sb.Append("</div>")
            sb.Append("<div class='sep'></div>")
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Formats a start/finish pair for display, returning "-" when neither date is real. Same-day
    ''' pairs render as "time range, date". Otherwise each real end renders as an optional "time, "
    ''' before its date, and the two are joined with " - ". Example: start 9:00 on day A and finish
    ''' at midnight on day B give "9:00 AM, A - B" under an en-US culture, because midnight counts
    ''' as date-only.
    ''' </summary>
    Public Shared Function GetDateTimeFormatForNotification(startTime As DateTime, finishTime As DateTime) As String
        Try
            If startTime.Year <= 1900 AndAlso finishTime.Year <= 1900 Then
                Return "-"
            End If
            Dim shortTimePattern As String = CultureInfo.CurrentUICulture.DateTimeFormat.ShortTimePattern
            Dim str As String = String.Empty

            ' Compares calendar days only. If one side is a placeholder and the other is real,
            ' their days differ, so the else branch runs and prints only the real side.
            If DateDiff(DateInterval.Day, startTime.Date, finishTime.Date) = 0 Then
                ' GetTimeFormatForNotification returns "start - finish," or an empty string when
                ' both times are midnight. In the empty case the result is the date after a
                ' leading space.
                str = String.Format("{0} {1}", GetTimeFormatForNotification(startTime, finishTime, ","), ConvertExpandDisplayLeaveDate(startTime, False))
            Else
                If startTime.Year > 1900 Then
                    ' Hour and minute both 0 are treated as "no time", so only the date is printed
                    ' for that end.
                    If startTime.Hour > 0 OrElse startTime.Minute > 0 Then str = String.Format("{0}, ", startTime.ToString(shortTimePattern))
                    str &= ConvertExpandDisplayLeaveDate(startTime, False)
                End If
                If finishTime.Year > 1900 Then
                    ' The " - " joiner is added only if the start part produced text.
                    If Not String.IsNullOrEmpty(str) Then str &= " - "
                    If finishTime.Hour > 0 OrElse finishTime.Minute > 0 Then str &= String.Format("{0}, ", finishTime.ToString(shortTimePattern))
                    str &= ConvertExpandDisplayLeaveDate(finishTime, False)
                End If
            End If

            Return str
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Renders one moment as the current culture's short time, a comma, then the expanded date.
    ''' </summary>
    Public Shared Function GetTimeFirstDateFormat(dt As DateTime) As String
        Try

            Return String.Format("{0}, {1}", dt.ToShortTimeString, ConvertExpandDisplayLeaveDate(dt, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts calendar days from the local date. -1, 0 and 1 give the localized "Yesterday",
    ''' "Today" and "Tomorrow". Any other offset, such as 2, falls to the fixed "dd MMM yyyy"
    ''' pattern, whose month name follows the current culture.
    ''' </summary>
    Public Shared Function GetDateFormatForNotification(dt As DateTime) As String
        Try
            Dim noOfDays As Long = DateDiff(DateInterval.Day, Now.Date, dt.Date)
            Select Case noOfDays
                Case -1
                    Return ChangeLanguageForText("Yesterday")
                Case 0
                    Return ChangeLanguageForText("Today")
                Case 1
                    Return ChangeLanguageForText("Tomorrow")
                Case Else
                    Return dt.ToString("dd MMM yyyy")
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns "start - finish" in the UI culture's short time pattern, or an empty string when
    ''' both times are exactly midnight. postSep is appended only when there is a time, so callers
    ''' never get a lone separator.
    ''' </summary>
    Private Shared Function GetTimeFormatForNotification(startTime As DateTime, finishTime As DateTime, Optional postSep As String = "") As String
        Try

            Dim shortTimePattern As String = CultureInfo.CurrentUICulture.DateTimeFormat.ShortTimePattern
            Dim time As String = String.Empty
            If startTime.Hour > 0 OrElse startTime.Minute > 0 OrElse finishTime.Hour > 0 OrElse finishTime.Minute > 0 Then time = String.Format("{0} - {1}", startTime.ToString(shortTimePattern), finishTime.ToString(shortTimePattern))

            If Not String.IsNullOrEmpty(time) Then time = String.Format("{0}{1}", time, postSep)

            Return time
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Echoes a newly created task or meeting into the current user's own chat. Sources "" and "ot"
    ''' are titled Task and all others Meeting. The card from GetTaskNotificationHtml is wrapped in
    ''' a "my-message" block with the user's name, plus the photo in group chats. It is sent with To
    ''' set to the current user and From set to the chat key, so it shows up inside that
    ''' conversation.
    ''' </summary>
    Public Shared Sub SendNotificationToSameUser(serverTaskID As Long, chatKey As String, content As String, source As String, assigneeName As String, projectName As String, isChatRoom As Boolean, startTime As DateTime, finishTime As DateTime, Optional tPriority As Short = 0, Optional isAlert As Boolean = True, Optional remoteServerID As Long = 0, Optional description As String = "")
        Try
            Dim apiTitle As String
            Select Case source
                Case "", "ot"
                    apiTitle = "Task"
                Case Else
                    apiTitle = "Meeting"
            End Select
            content = ReplaceHtmlTags(content)
            ' projectName is passed both as the project and as the assignee room. One is non-empty
            ' whenever the other is, so the card's project line never appears on this path.
            Dim html As String = GetTaskNotificationHtml(serverTaskID, apiTitle, content, source, startTime, finishTime, assigneeName, projectName, Now, GetCurrentUserID, True, projectName, tPriority:=tPriority, remoteServerID:=remoteServerID, description:=description)
            Dim currentUserInfo = GetCurrentUser()
            Dim sb As New StringBuilder
            ' A chat key containing "conference" marks a group chat. This decides both whether the
            ' photo is shown and the message type.
            Dim isGroupChat = chatKey.Contains("conference")

            Dim userPhotoPath As String = GetUserPhotoPath(currentUserInfo, currentUserInfo.Name)

            sb.Append("<div class='sep'></div>")
            sb.Append("<div class='message my-message nobg'>")



            ' The compact view puts the photo and name in a name-container and adds a bottom
            ' margin to the name when a photo is shown. The normal view uses a message-data header
            ' instead.
            If PHost.GetCompactChatView Then
                Dim usermargin As String = String.Empty
                sb.Append("<div class='name-container'>")
                If isGroupChat Then
                    sb.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>", userPhotoPath)
                    usermargin = "margin-bottom:15px;"
                End If
                sb.AppendFormat("<span class='currentusernickname' style='{1}'>{0}</span>", HttpHtmlEncode(currentUserInfo.Name), usermargin)
                sb.Append("</div>")
            Else
                If isGroupChat Then
                    sb.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>", userPhotoPath)
                End If
                sb.AppendFormat("<div class='message-data align-right'><span class='message-data-name'>{0}</span></div>", HttpHtmlEncode(currentUserInfo.Name))
            End If
            ' The whole phrase ("New Task" or "New Meeting") is localized as one string.
            sb.Append("<div class='notify-banner'>" & ChangeLanguageForText(String.Format("New {0}", apiTitle)) & "</div>")
            sb.Append(html)
            sb.Append("</div>")
            sb.Append("<div class='sep'></div>")

            Dim msg = New client.Message()
            If isGroupChat Then
                msg.Type = client.MessageType.Conference
            Else
                msg.Type = client.MessageType.Chat
            End If
            ' Each echo gets a freshly generated ID rather than the task ID, unlike leave
            ' messages, which use the server task ID.
            msg.Id = GetUniqueAlphaNumericID
            msg.Body = sb.ToString()
            ' "apititle" is "Task" here for both tasks and meetings. "alert" becomes 1 or 0 from
            ' isAlert, and "chatroom" is set only for chat rooms.
            msg.SetAttribute("apititle", "Task")
            msg.To = currentUserInfo.JKey
            msg.From = New Jid(chatKey)
            msg.SetAttribute("notify", "1")
            msg.SetAttribute("otr", 1)
            msg.SetAttribute("alert", IIf(isAlert, 1, 0))
            msg.SetAttribute("task", 1)
            If isChatRoom Then msg.SetAttribute("chatroom", 1)
            PHost.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Leave"
    ''' <summary>
    ''' Turns leave and time-off updates into chat notifications for the current user and sends them
    ''' as one batch. If the calendar user settings for the server are not stored yet and this is
    ''' not a call from the to-do path, the list is parked under "LEAVENOTIFICATION", the settings
    ''' are requested and the method returns. Each item then gets a sender, a banner and a body, or
    ''' is skipped.
    ''' </summary>
    Public Shared Sub ProcessLeaveNotification(oTaskArgs As List(Of OTProjectTaskArgs), source As String, Optional isFromTodo As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            oTaskArgs = TrimLeave(oTaskArgs)
            If oTaskArgs Is Nothing OrElse oTaskArgs.Count = 0 Then Return
            Dim UserSettings As String = (New OTSettings).GetSettingValue(OTDB, TaskActions.GetCalendarUserSettingsKey(remoteServerID))
            If String.IsNullOrEmpty(UserSettings) AndAlso Not isFromTodo Then
                ToDoTask.Add("LEAVENOTIFICATION", oTaskArgs)
                RequestLeaveUserSettings(remoteServerID, False)
                Return
            End If

            Dim currentUserOTDBID = GetCurrentUserID()
            Dim currentUserName = GetCurrentUserDisplayName()
            Dim serverID As Int64 = GetCurrentUser.JKey.Server

            Dim toUserID As Long
            Dim byuserID As Long
            Dim userLeaveSetting As UserLeaveSettings

            Dim currentUserJid As Jid = GetCurrentUser.JKey

            Dim html As String
            Dim fKey As String
            Dim sb As New StringBuilder

            Dim LeaveNotifyCollection As New Queue(Of client.Message)
            Dim msg As client.Message
            Dim leaveRequestedUserName As String
            Dim mySelfID = CLng(currentUserJid.User)
            Dim userInfo As UserInfo
            Dim isApproverChanged As Boolean

            ' The three status icons are embedded once before the loop and reused in every banner.
            Dim thumbsUpImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_fill, "thumbs_up_fill.png", True)
            Dim thumbsDownImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down_fill, "thumbs_down_fill.png", True)
            Dim blockRedImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.block_red, "block_red.png", True)
            Dim isOT = source.Equals("ot")
            userLeaveSetting = ToClassObject(Of UserLeaveSettings)(UserSettings)

            For Each otaskArg In oTaskArgs
                Dim isSelfApprover As Boolean = False
                Dim isTaskCreatedByLoginUser As Boolean = False
                toUserID = otaskArg.AssigneeID
                byuserID = otaskArg.ModifiedBy
                isTaskCreatedByLoginUser = toUserID = otaskArg.CreatedBy
                Dim toUserFullName As String = String.Empty
                Dim toNotifyCurrentUser As Boolean = False
                ' AndAlso binds tighter than OrElse, so the test reads: status 0 with
                ' IS_LEAVE_ACCEPT_NOTIFY, or status 1 when that flag is off or the assignee
                ' created the item or it is new, or status 3. If the current user is also neither
                ' assignee nor creator, the item is marked isSelfApprover and jumps straight to
                ' AddToQueue, skipping the to-do check.
                If (otaskArg.PercentageComplete = 0 AndAlso IS_LEAVE_ACCEPT_NOTIFY OrElse
                    ((otaskArg.PercentageComplete = 1 AndAlso (Not IS_LEAVE_ACCEPT_NOTIFY OrElse isTaskCreatedByLoginUser OrElse otaskArg.IsNewTask)) OrElse otaskArg.PercentageComplete = 3)) Then

                    If toUserID <> currentUserOTDBID AndAlso otaskArg.CreatedBy <> currentUserOTDBID Then
                        isSelfApprover = True
                        GoTo AddToQueue
                    End If
                End If
                If byuserID = currentUserOTDBID OrElse (Not otaskArg.IsAssigneeChangedAndTaskNotAvailable AndAlso (toUserID <> currentUserOTDBID AndAlso otaskArg.AssigneeName <> currentUserName AndAlso otaskArg.CreatedBy <> currentUserOTDBID)) OrElse (otaskArg.IsAssigneeChangedAndTaskNotAvailable AndAlso otaskArg.CreatedBy = currentUserOTDBID) Then
                    If Not ToDoTask.CheckTaskExists(otaskArg.GroupChatKey) Then Continue For
                    toNotifyCurrentUser = True
                End If
AddToQueue:
                ' Every item that reaches here clears its to-do entry, so the gate above lets a
                ' given key through once.
                ToDoTask.Remove(otaskArg.GroupChatKey)

                ' For non-"ot" sources on the local server, the assignee name is refreshed from
                ' the user directory by ID.
                If Not isOT AndAlso toUserID > 0 AndAlso otaskArg.RemoteServerID = 0 Then
                    userInfo = GetUser(toUserID)
                    If userInfo IsNot Nothing Then otaskArg.AssigneeName = userInfo.Name
                End If
                msg = Nothing
                leaveRequestedUserName = String.Empty
                toUserFullName = String.Empty
                sb.Clear()

                ' Later rules override earlier ones. ModifiedBy 0 falls back to the user's own JID
                ' number; a user who is neither creator nor assignee sees the creator;
                ' toNotifyCurrentUser switches to the assignee. Example: creator 5, assignee 7,
                ' current user 9, ModifiedBy 0 gives 9, then 5, and 7 if flagged.
                If byuserID = 0 Then byuserID = mySelfID
                If otaskArg.CreatedBy <> currentUserOTDBID AndAlso otaskArg.AssigneeID <> currentUserOTDBID Then byuserID = otaskArg.CreatedBy
                If toNotifyCurrentUser Then byuserID = otaskArg.AssigneeID

                ' Remote-server users are not looked up locally. The key becomes the current user,
                ' and the shown name comes from ModifiedByName.
                If otaskArg.RemoteServerID = 0 Then
                    userInfo = GetUser(byuserID)
                Else
                    userInfo = Nothing
                    byuserID = currentUserOTDBID
                    leaveRequestedUserName = otaskArg.ModifiedByName
                End If
                fKey = TaskActions.MakeUserKey(byuserID)
                If userInfo IsNot Nothing Then leaveRequestedUserName = userInfo.Name

                Dim title As String
                ' Duration 1 is labelled "Time Off"; any other value "Leave".
                Select Case otaskArg.Duration
                    Case 1
                        title = "Time Off"
                    Case Else
                        title = "Leave"
                End Select

                Dim strRequestType As String
                ' When CheckSelfApproval is true, the type becomes "Notification" and
                ' isApproverChanged is set. That flag drops "was approved" from the status-1
                ' banner.
                If Not CheckSelfApproval(userLeaveSetting, otaskArg) Then
                    strRequestType = "Request"
                    isApproverChanged = False
                Else
                    strRequestType = "Notification"
                    isApproverChanged = True
                End If
                sb.Append("<div class='sep'></div>")
                ' The block's element ID is "le_" plus the server task ID, for example le_42.
                sb.AppendFormat("<div id='le_{1}' class='message {0} nobg'>", "other-message", otaskArg.ServerTaskID)

                ' The header row, showing the name and the current time, appears only when a
                ' requester name is known.
                If Not String.IsNullOrEmpty(leaveRequestedUserName) Then
                    If PHost.GetCompactChatView Then
                        Dim usermargin As String = String.Empty
                        sb.Append("<div class='name-container'>")
                        sb.AppendFormat("<span class='{1}' style='{2}'>{0}</span><span class='msg_time margin-left-10'>{3}</span>", HttpHtmlEncode(leaveRequestedUserName), "nickname", usermargin, ToFullDateTimeFormat(Now))
                        sb.Append("</div>")
                    Else
                        sb.AppendFormat("<div class='message-data {1}'><span class='message-data-name'>{0}</span><span class='message-data-time margin-left-10'>{2}</span></div>", HttpHtmlEncode(leaveRequestedUserName), "", ToFullDateTimeFormat(Now))
                    End If
                End If
                html = GetLeaveNotificationHtml(otaskArg, userLeaveSetting, otaskArg.IsAssigneeChangedAndTaskNotAvailable, toNotifyCurrentUser, isSelfApprover)

                Dim banner As String = String.Empty
                ' Branch order matters. New items without a status change come first, and assignee
                ' changes are silently skipped. Status changes or edits come next, then percentage
                ' changes, then items whose assignee changed away; anything else is not sent.
                If otaskArg.IsNewTask AndAlso Not otaskArg.IsPercentageChanged Then

                    If toNotifyCurrentUser Then
                        banner = ChangeLanguageForText(String.Format("{0} {1} Submitted", title, strRequestType))
                    Else
                        banner = ChangeLanguageForText(String.Format("{0} {1}", title, strRequestType))
                    End If
                ElseIf otaskArg.IsAssigneeChanged Then
                    Continue For
                ElseIf otaskArg.IsStatusChagned OrElse otaskArg.IsModified Then
                    banner = ChangeLanguageForText(String.Format("{0} {1} (Modified)", title, strRequestType))
                ElseIf otaskArg.IsPercentageChanged Then
                    ' A status change on a new item whose finish date is more than two days past
                    ' is dropped. A finish three days ago gives a DateDiff of 3 and is skipped;
                    ' two days ago is still shown.
                    If otaskArg.IsNewTask AndAlso (DateDiff(DateInterval.Day, otaskArg.FinishDate.Date, Now.Date) > 2) Then
                        Continue For
                    End If
                    ' Values outside 1 to 3 match no case and leave the banner empty. For 1 with
                    ' isApproverChanged, the text reads like "Leave notification " rather than
                    ' "Leave request was approved".
                    Select Case otaskArg.PercentageComplete
                        Case 1
                            banner = String.Format("<img src='{0}'> {1}", thumbsUpImg, ChangeLanguageForText(String.Format("{0} {1} {2}", title, strRequestType.ToLower, IIf(Not isApproverChanged, "was approved", ""))))
                        Case 2
                            banner = String.Format("<img src='{0}'> {1}", thumbsDownImg, ChangeLanguageForText(String.Format("{0} request was declined", title)))
                        Case 3
                            banner = String.Format("<img src='{0}'> {1}", blockRedImg, ChangeLanguageForText(String.Format("{0} Cancelled", title)))
                    End Select
                ElseIf otaskArg.IsAssigneeChangedAndTaskNotAvailable Then
                    banner = ChangeLanguageForText(String.Format("{0} Approver Changed", title))
                Else
                    Continue For
                End If
                ' Clicking the banner asks the host to open the leave by its server task ID and
                ' remote server ID.
                Dim leaveMsgClickEvent As String = String.Format("onclick=""window.external.OpenLeave({0},{1})""", otaskArg.ServerTaskID, otaskArg.RemoteServerID)
                sb.AppendFormat("<div class='notify-banner leave-banner' {1}>{0}</div>", banner, leaveMsgClickEvent)
                sb.Append(html)
                sb.Append("</div>")
                sb.Append("<div class='sep'></div>")
                ' FormLeaveMessage returns Nothing after logging a failure, so such items are left
                ' out. The queue is sent in a single call after the loop, and only if it is
                ' non-empty.
                msg = FormLeaveMessage(otaskArg.ServerTaskID, fKey, currentUserJid, sb.ToString)
                If msg IsNot Nothing Then
                    LeaveNotifyCollection.Enqueue(msg)
                End If
            Next
            If LeaveNotifyCollection.Count > 0 Then PHost.SendMessage(LeaveNotifyCollection)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps leave HTML in a Chat message from the sender key to the given JID, with the event ID
    ''' as its Id. The message is tagged as a notification, task and leave. A deleted item forces
    ''' "alert" to 0; otherwise CBit(isAlert) sets it. It returns Nothing after logging any failure.
    ''' </summary>
    Private Shared Function FormLeaveMessage(eventID As Long, fKey As String, tJid As Jid, html As String, Optional isDeleted As Boolean = False,
                              Optional isTooltip As Boolean = False, Optional isAlert As Boolean = True) As client.Message
        Try
            Dim msg = New client.Message()
            msg.Type = client.MessageType.Chat
            msg.Id = eventID
            msg.Body = html
            msg.SetAttribute("apititle", "Leave")
            msg.To = tJid
            msg.From = New Jid(fKey)
            msg.SetAttribute("notify", "1")
            msg.SetAttribute("otr", 1)
            msg.SetAttribute("task", 1)
            msg.SetAttribute("leave", 1)
            If isTooltip Then msg.SetAttribute("tooltip", "1")
            If isDeleted Then
                msg.SetAttribute("deleted", 1)
                msg.SetAttribute("alert", 0)
            Else
                msg.SetAttribute("alert", CBit(isAlert))
            End If
            Return msg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

End Class
