Imports System.Text
Imports DDay.iCal
Imports BELREDOR.Common
Imports BELREDOR.Leave.Admin
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Globalization
Partial Class ReminderActions

#Region "Task Notification"
    ''' <summary>
    ''' Builds the HTML card for a task or meeting notification and returns it as a string. The
    ''' source value picks the wording: "" and "ot" get the task captions (Due Date, Assignee), and
    ''' any other source gets the meeting captions (Date, Organizer). SendNotificationToSameUser
    ''' puts the result inside its chat bubble. If anything throws, the error is logged through
    ''' LogData.
    ''' </summary>
    Public Shared Function GetTaskNotificationHtml(ByVal serverTaskID As Long, ByVal apiTitle As String, ByVal body As String, ByVal source As String, ByVal startTime As DateTime, ByVal finishDate As DateTime, ByVal assignee As String, ByVal project As String, ByVal modifiedDate As DateTime, ByVal modifiedBy As Long, ByVal isNewTask As Boolean, ByVal assingeeRoom As String, Optional ByVal perCentageCompleted As String = "", Optional ByVal isAssigneeChangedAndTaskNotAvailable As Boolean = False, Optional tPriority As Short = 0, Optional remoteServerID As Long = 0, Optional description As String = "") As String
        Try
            Dim titleName As String = String.Empty

            ' The click handler calls the host's OpenEvent with the literal "Meeting", the server
            ' task ID, the source and the remote server ID. It is attached to the title only when
            ' the task is still available.
            Dim onclick As String = String.Format("onclick=""window.external.OpenEvent('{0}','{1}','{2}', '{3}')""", "Meeting", serverTaskID, source, remoteServerID)
            Dim dateCapt, person As String
            Dim descriptionCapt As String = String.Empty
            Select Case source
                Case "", "ot"
                    dateCapt = ChangeLanguageForText("Due Date")
                    person = ChangeLanguageForText("Assignee")
                Case Else
                    dateCapt = ChangeLanguageForText("Date")
                    person = ChangeLanguageForText("Organizer")
            End Select

            ' Only "", "ot" and "mt" get a description caption. For any other source
            ' descriptionCapt stays empty, so the description block further down is skipped even
            ' when a description is passed.
            Select Case source
                Case "", "ot"
                    descriptionCapt = ChangeLanguageForText("Description")
                Case "mt"
                    descriptionCapt = ChangeLanguageForText("Message")
            End Select


            Dim title As StringBuilder = New StringBuilder()
            title.Append("<div class='notify_container notify-task'>")
            title.Append($"<div class='notify-detail' style='border-left-color:#dc3545;'>")
            ' Placeholder {1} (titleName) is always empty here, so the title shows body followed
            ' by the modified time. When isAssigneeChangedAndTaskNotAvailable is set, the onclick
            ' is left out and the cursor is forced to default, so the title cannot be clicked.
            title.AppendFormat("<div class='notify-taskname' {3} style='{4}'>{1}{0}<div class='msg_time'>{2}</div></div>", body, titleName, ToFullDateTimeFormat(modifiedDate), IIf(isAssigneeChangedAndTaskNotAvailable, "", onclick), IIf(isAssigneeChangedAndTaskNotAvailable, "cursor:default;", ""))

            ' A year of 1900 or earlier means "no date". The date row appears if either end holds
            ' a real date.
            If startTime.Year > 1900 OrElse finishDate.Year > 1900 Then
                title.AppendFormat("<div class='notify-caption'>{0}</div>", dateCapt)
                title.AppendFormat("<div class='notify-text'>{0}</div>", GetDateTimeFormatForNotification(startTime, finishDate))
            End If
            Select Case source
                Case "", "ot" 'Task
                    ' The percentage row is only for task sources, and only when a non-empty
                    ' string was given. A "%" is added to the value, so "40" shows as "40%".
                    If Not String.IsNullOrEmpty(perCentageCompleted) Then
                        title.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Percentage Completed"))
                        title.AppendFormat("<div class='notify-text'>{0}%</div>", perCentageCompleted)
                    End If
            End Select
            If (Not String.IsNullOrEmpty(descriptionCapt) AndAlso Not String.IsNullOrEmpty(description)) Then
                title.AppendFormat("<div class='notify-caption'>{0}</div>", descriptionCapt)
                ' The description is trimmed and HTML-encoded. The white-space-pre class keeps its
                ' line breaks.
                title.AppendFormat("<div class='notify-text white-space-pre'>{0}</div>", HttpHtmlEncode(description.Trim()))
            End If
            If Not String.IsNullOrEmpty(assignee) Then
                ' The assignee is looked up by name only to find a photo. Both the lookup result
                ' and the raw name go to GetUserPhotoPath.
                Dim userInfo As UserInfo = UserServices.GetUserByName(assignee)
                title.AppendFormat("<div class='notify-caption'>{0}</div>", person)
                title.AppendFormat("<div class='notify-text notify-assignee'><img class='middle' src=""{1}"">{0}</div>", HttpHtmlEncode(assignee), UserServices.GetUserPhotoPath(userInfo, assignee))
            End If
            ' The project row is shown only when assingeeRoom is empty. SendNotificationToSameUser
            ' passes projectName as both project and assingeeRoom, so from that caller the row
            ' never appears when a project is given.
            If Not String.IsNullOrEmpty(project) AndAlso String.IsNullOrEmpty(assingeeRoom) Then
                Dim projectName As String = project
                Dim projectImgPath As String = String.Empty
                ' Only for an empty source is project treated as a chat room key and resolved to
                ' the room's name and photo. If the room is not found the name is cleared and the
                ' row is dropped. For other sources the raw project text is shown with an empty
                ' image source.
                If String.IsNullOrEmpty(source) Then
                    Dim oChatRoomInfo As ChatRoomInfo = UserServices.GetChatRoom(project)
                    If oChatRoomInfo IsNot Nothing Then
                        projectName = oChatRoomInfo.ChatRoomName
                        projectImgPath = oChatRoomInfo.PhotoPath
                    Else
                        projectName = String.Empty
                    End If
                End If
                If Not String.IsNullOrEmpty(projectName) Then
                    title.AppendFormat("<div class='notify-project'><img src='{0}' /> {1}</div>", projectImgPath, HttpHtmlEncode(projectName))
                End If
            End If
            ' Closes notify-detail, then notify_container, and adds a separator.
            title.Append("</div>")
            title.Append("</div>")
            title.Append("<div class='sep'></div>")
            Return title.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Formats a start/finish pair for display and returns "-" when neither has a real date. On the
    ''' same calendar day the result is "start - end, date", for example "9:00 AM - 5:00 PM, " plus
    ''' the expanded date. On different days each real end is shown as an optional time plus its
    ''' date, and the two are joined with " - ".
    ''' </summary>
    Public Shared Function GetDateTimeFormatForNotification(ByVal startTime As DateTime, ByVal finishTime As DateTime) As String
        Try
            If startTime.Year <= 1900 AndAlso finishTime.Year <= 1900 Then Return "-"
            Dim shortTimeFormat As String = System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortTimePattern
            Dim duration As String = String.Empty
            ' DateDiff by day on the .Date parts compares calendar days, not elapsed hours. A
            ' start of 23:00 and a finish of 01:00 the next day therefore count as different days.
            If DateDiff(DateInterval.Day, startTime.Date, finishTime.Date) = 0 Then
                duration = $"{GetTimeFormatForNotification(startTime, finishTime, ",")} {BELREDOR.Plugin.ConvertExpandDisplayLeaveDate(startTime)}"
            Else
                If startTime.Year > 1900 Then
                    ' Midnight counts as "no time", so a start at 00:00 shows only its date. A
                    ' start at 14:30 shows "2:30 PM, " (in the UI culture's pattern) before the
                    ' date.
                    If startTime.Hour > 0 OrElse startTime.Minute > 0 Then
                        duration = $"{startTime.ToString(shortTimeFormat)}, "
                    End If
                    duration += BELREDOR.Plugin.ConvertExpandDisplayLeaveDate(startTime)
                End If

                If finishTime.Year > 1900 Then
                    ' The " - " separator is added only if the start part wrote something. A
                    ' finish-only range therefore shows just the finish.
                    If Not String.IsNullOrEmpty(duration) Then duration += " - "
                    If finishTime.Hour > 0 OrElse finishTime.Minute > 0 Then
                        duration += $"{finishTime.ToString(shortTimeFormat)}, "
                    End If
                    duration += BELREDOR.Plugin.ConvertExpandDisplayLeaveDate(finishTime)
                End If
            End If
            Return duration
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Puts the culture's short time first, then the expanded date from
    ''' ConvertExpandDisplayLeaveDate.
    ''' </summary>
    Public Shared Function GetTimeFirstDateFormat(ByVal dt As DateTime) As String
        Try
            Return $"{dt.ToShortTimeString()}, {ConvertExpandDisplayLeaveDate(dt)}"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gives a relative label by comparing calendar days with the local Now. A difference of -1, 0
    ''' or 1 becomes Yesterday, Today or Tomorrow. Any other value, such as a date two days ahead,
    ''' uses "dd MMM yyyy" with the current culture's month abbreviation.
    ''' </summary>
    Public Shared Function GetDateFormatForNotification(ByVal dt As DateTime) As String
        Try
            Dim timeDiff As Long = DateDiff(DateInterval.Day, Now.Date, dt.Date)
            Select Case timeDiff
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
    ''' Returns "start - end" plus postSep only when at least one of the four hour/minute values is
    ''' non-zero. A midnight-to-midnight pair gives an empty string with no separator, so the caller
    ''' shows the date alone.
    ''' </summary>
    Private Shared Function GetTimeFormatForNotification(ByVal startTime As DateTime, ByVal finishTime As DateTime, Optional ByVal postSep As String = "") As String
        Try
            Dim shortTimeFormat As String = System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortTimePattern
            Dim duration As String = String.Empty
            If startTime.Hour > 0 OrElse startTime.Minute > 0 OrElse finishTime.Hour > 0 OrElse finishTime.Minute > 0 Then
                duration = $"{startTime.ToString(shortTimeFormat)} - {finishTime.ToString(shortTimeFormat)}"
            End If
            If Not String.IsNullOrEmpty(duration) Then
                duration = $"{duration}{postSep}"
            End If
            Return duration
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows a new task or meeting to the current user only. It wraps GetTaskNotificationHtml in a
    ''' "my message" bubble and sends it to the current user's own JID, with chatKey as the sender,
    ''' so the card appears inside that conversation. HTML tags are removed from content before it
    ''' is embedded.
    ''' </summary>
    Public Shared Sub SendNotificationToSameUser(ByVal serverTaskID As Long, ByVal chatKey As String, ByVal content As String, ByVal source As String, ByVal assigneeName As String, ByVal projectName As String, ByVal isChatRoom As Boolean, ByVal startTime As DateTime, ByVal finishTime As DateTime, Optional tPriority As Short = 0, Optional isAlert As Boolean = True, Optional remoteServerID As Long = 0L, Optional description As String = "")
        Try
            Dim apiTitle As String
            Select Case source
                Case "", "ot"
                    apiTitle = "Task"
                Case Else
                    apiTitle = "Meeting"
            End Select
            content = ReplaceHtmlTags(content)
            ' The modified time is Now and isNewTask is True. projectName is passed again in the
            ' assingeeRoom slot, which hides the project row.
            Dim notifyContent As String = GetTaskNotificationHtml(serverTaskID, apiTitle, content, source, startTime, finishTime, assigneeName, projectName, Now, UserServices.GetCurrentUserID(), True, projectName, , , tPriority, remoteServerID, description)
            Dim cUser = UserServices.GetCurrentUser()
            Dim html As New StringBuilder()
            ' A chat key containing "conference" is treated as a group chat. That choice decides
            ' both whether a photo is shown and whether the message is groupchat or chat.
            Dim isGroupChat As Boolean = chatKey.Contains("conference")
            Dim uPhoto As String = UserServices.GetUserPhotoPath(cUser, cUser.Name)
            html.Append("<div class='sep'></div>")
            html.Append("<div class='message my-message nobg'>")
            ' Compact and standard views use different name markup. In the compact view a group
            ' chat also adds the photo and a bottom margin under the name.
            If PHost.GetCompactChatView() Then
                Dim cpmStyle = String.Empty
                html.Append("<div class='name-container'>")
                If isGroupChat Then
                    html.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>", uPhoto)
                    cpmStyle = "margin-bottom:15px;"
                End If
                html.AppendFormat("<span class='currentusernickname' style='{1}'>{0}</span>", HttpHtmlEncode(cUser.Name), cpmStyle)
                html.Append("</div>")
            Else
                If isGroupChat Then
                    html.AppendFormat("<div class='uphoto'><img src=""{0}"" class='middle' /></div>", uPhoto)
                End If
                html.AppendFormat("<div class='message-data align-right'><span class='message-data-name'>{0}</span></div>", HttpHtmlEncode(cUser.Name))
            End If
            ' The banner reads "New Task" or "New Meeting", localized through
            ' ChangeLanguageForText.
            html.Append("<div class='notify-banner'>" & ChangeLanguageForText($"New {apiTitle}") & "</div>")
            html.Append(notifyContent)
            html.Append("</div>")
            html.Append("<div class='sep'></div>")
            Dim msg As Message = New Message()

            If isGroupChat Then
                msg.Type = MessageType.groupchat
            Else
                msg.Type = MessageType.chat
            End If
            ' Each notification gets a fresh unique ID. The apititle attribute is "Task" for both
            ' tasks and meetings; apiTitle only changes the banner and caption text.
            msg.Id = GetUniqueAlphaNumericID()
            msg.Body = html.ToString()
            msg.SetAttribute("apititle", "Task")
            msg.To = cUser.JKey
            msg.From = New Jid(chatKey)
            msg.SetAttribute("notify", "1")
            msg.SetAttribute("otr", 1)
            ' isAlert becomes 1 or 0 here, so callers can deliver the card without an alert. The
            ' chatroom attribute is set only when isChatRoom is true.
            msg.SetAttribute("alert", If(isAlert, 1, 0))
            msg.SetAttribute("task", 1)
            If isChatRoom Then msg.SetAttribute("chatroom", 1)
            PHost.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each leave item, this decides how it is presented and who it appears to come from. It
    ''' builds a banner plus the GetLeaveNotificationHtml details, turns each into a message through
    ''' FormLeaveMessage, and sends all queued messages in one call at the end. Items that match no
    ''' banner case are skipped.
    ''' </summary>
    Public Shared Sub ProcessLeaveNotification(ByVal oTaskArgs As List(Of OTProjectTaskArgs), ByVal source As String, Optional isFromTodo As Boolean = False, Optional remoteServerID As Long = 0L)
        Try
            ' TrimLeave filters the list first. A Nothing or empty result means nothing is sent.
            oTaskArgs = TrimLeave(oTaskArgs)
            If oTaskArgs Is Nothing OrElse oTaskArgs.Count = 0 Then Exit Sub
            Dim settings As OTSettings = New OTSettings()
            Dim settingValue As String = settings.GetSettingValue(OTDB, BELREDOR.Plugin.TaskActions.GetCalendarUserSettingsKey(remoteServerID))
            If String.IsNullOrEmpty(settingValue) AndAlso Not isFromTodo Then
                ToDoTask.Add("LEAVENOTIFICATION", oTaskArgs)
                RequestLeaveUserSettings(remoteServerID, False)
                Exit Sub
            End If
            Dim loggedUserID As Long = UserServices.GetCurrentUserID()
            Dim loggedUserName As String = UserServices.GetCurrentUserDisplayName()

            Dim loggedUserKey As String = UserServices.GetCurrentUser().JKey.Server
            Dim assigneeUserID As Long
            Dim modifiedBy As Long
            Dim toMsgKey As String
            Dim fromUser As Jid = UserServices.GetCurrentUser().JKey
            Dim sbDetail As New StringBuilder()
            Dim msgQueue As New Queue(Of Message)
            Dim msg As Message
            Dim title As String
            Dim modifiedByName As String
            Dim userInfo As UserInfo
            Dim modifiedByKey As String
            Dim isNotSupported As Boolean
            ' The user part of the current JID must convert to a Long. If it does not, the outer
            ' Catch logs the error and the whole batch is dropped.
            Dim fromId As Long = CType(fromUser.User, Long)
            Dim isThumbUp As Boolean
            ' The three status icons are embedded once, before the loop, and reused for every
            ' item.
            Dim thumbUpImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_fill, "thumbs_up_fill.png", True)
            Dim thumbDownImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down_fill, "thumbs_down_fill.png", True)
            Dim ignoreImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.block_red, "block_red.png", True)
            ' The "ot" source marks the leave-admin path, which skips refreshing the assignee's
            ' name from the local directory.
            Dim isLeaveAdmin As Boolean = source.Equals("ot")
            ' The deserialized settings are shared by CheckSelfApproval and
            ' GetLeaveNotificationHtml for every item.
            Dim calSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(settingValue)
            For Each oTaskArg As OTProjectTaskArgs In oTaskArgs
                Dim toIsAssignee As Boolean = False
                Dim isCreatorSendToSelf As Boolean = False
                assigneeUserID = oTaskArg.AssigneeID
                modifiedBy = oTaskArg.ModifiedBy
                isCreatorSendToSelf = (assigneeUserID = oTaskArg.CreatedBy)
                Dim toMsg As String = String.Empty
                isThumbUp = False
                ' toIsAssignee is set when one of these holds: PercentageComplete 0 with
                ' IS_LEAVE_ACCEPT_NOTIFY on; PercentageComplete 1 when that flag is off, the
                ' creator is the assignee, or the item is new; or PercentageComplete 3. In each
                ' case the current user must be neither the assignee nor the creator.
                If (oTaskArg.PercentageComplete = 0 AndAlso IS_LEAVE_ACCEPT_NOTIFY) OrElse
                    (oTaskArg.PercentageComplete = 1 AndAlso (Not IS_LEAVE_ACCEPT_NOTIFY OrElse isCreatorSendToSelf OrElse oTaskArg.IsNewTask)) OrElse
                    oTaskArg.PercentageComplete = 3 Then
                    If assigneeUserID <> loggedUserID AndAlso oTaskArg.CreatedBy <> loggedUserID Then
                        toIsAssignee = True
                    End If
                End If
                If Not toIsAssignee AndAlso (modifiedBy = loggedUserID OrElse
                    (((Not oTaskArg.IsAssigneeChangedAndTaskNotAvailable AndAlso assigneeUserID <> loggedUserID AndAlso oTaskArg.AssigneeName <> loggedUserName AndAlso oTaskArg.CreatedBy <> loggedUserID) OrElse
                    (oTaskArg.IsAssigneeChangedAndTaskNotAvailable AndAlso oTaskArg.CreatedBy = loggedUserID)))) Then

                    If Not ToDoTask.CheckTaskExists(oTaskArg.GroupChatKey) Then Continue For
                    isThumbUp = True
                End If
                ToDoTask.Remove(oTaskArg.GroupChatKey)
                ' The assignee's name is refreshed from the local directory only for non-admin
                ' items with an assignee on the local server (RemoteServerID 0).
                If Not isLeaveAdmin AndAlso assigneeUserID > 0 AndAlso oTaskArg.RemoteServerID = 0 Then
                    userInfo = UserServices.GetUser(assigneeUserID)
                    If userInfo IsNot Nothing Then
                        oTaskArg.AssigneeName = userInfo.Name()
                    End If
                End If
                ' These variables live outside the loop, so they are reset for each item. Clearing
                ' sbDetail is what stops one item's HTML from leaking into the next message.
                msg = Nothing
                modifiedByName = String.Empty
                toMsgKey = String.Empty
                sbDetail.Clear()
                ' The sender is chosen by later rules overriding earlier ones. Example: with
                ' creator 5, assignee 7, logged-in user 9 and isThumbUp set, modifiedBy first
                ' becomes 5 (user 9 is neither creator nor assignee) and then 7.
                If modifiedBy = 0 Then modifiedBy = fromId
                If oTaskArg.CreatedBy <> loggedUserID AndAlso oTaskArg.AssigneeID <> loggedUserID Then
                    modifiedBy = oTaskArg.CreatedBy
                End If
                If isThumbUp Then
                    modifiedBy = oTaskArg.AssigneeID
                End If
                ' For remote items the sender is the current user, shown under the name carried in
                ' the arguments, and no local lookup is done.
                If oTaskArg.RemoteServerID = 0 Then
                    userInfo = UserServices.GetUser(modifiedBy)
                Else
                    modifiedBy = loggedUserID
                    modifiedByName = oTaskArg.ModifiedByName
                    userInfo = Nothing
                End If
                ' modifiedByKey becomes the message's From address, which puts the card in the
                ' conversation with that user.
                modifiedByKey = BELREDOR.Plugin.TaskActions.MakeUserKey(modifiedBy)
                If userInfo IsNot Nothing Then
                    modifiedByName = userInfo.Name()
                End If
                Dim leaveCaption As String
                Dim isNotificiationOnly As Boolean
                Dim apiTitle As String
                ' A Duration of 1 is captioned "Time Off"; every other value is captioned "Leave".
                Select Case oTaskArg.Duration
                    Case 1
                        leaveCaption = "Time Off"
                    Case Else
                        leaveCaption = "Leave"
                End Select
                ' When CheckSelfApproval passes, the item is worded as a Notification rather than
                ' a Request. isNotSupported then removes the "was approved" wording from the
                ' status banner.
                If Not CheckSelfApproval(calSettings, oTaskArg) Then
                    apiTitle = "Request"
                    isNotSupported = False
                Else
                    apiTitle = "Notification"
                    isNotSupported = True
                End If
                sbDetail.Append("<div class='sep'></div>")
                ' The bubble gets the ID le_ plus the ServerTaskID, so each leave has its own
                ' element.
                sbDetail.AppendFormat("<div id='le_{1}' class='message {0} nobg'>", "other-message", oTaskArg.ServerTaskID)
                If Not String.IsNullOrEmpty(modifiedByName) Then
                    If PHost.GetCompactChatView() Then
                        Dim cpmStyle = String.Empty
                        sbDetail.Append("<div class='name-container'>")
                        sbDetail.AppendFormat("<span class='{1}' style='{2}'>{0}</span><span class='msg_time margin-left-10'>{3}</span>", HttpHtmlEncode(modifiedByName), "nickname", cpmStyle, ToFullDateTimeFormat(Now))
                        sbDetail.Append("</div>")
                    Else
                        sbDetail.AppendFormat("<div class='message-data {1}'><span class='message-data-name'>{0}</span><span class='message-data-time margin-left-10'>{2}</span></div>", HttpHtmlEncode(modifiedByName), "", ToFullDateTimeFormat(Now))
                    End If
                End If
                title = GetLeaveNotificationHtml(oTaskArg, calSettings, oTaskArg.IsAssigneeChangedAndTaskNotAvailable, isThumbUp, toIsAssignee)
                Dim leaveAction As String = String.Empty
                Dim actionOnClick As String = String.Empty
                ' The banner is chosen in this order. A new item with no percentage change is a
                ' request, or "Submitted" when isThumbUp. A changed assignee is skipped. A status
                ' change or modification is "(Modified)". A percentage change gives a status icon.
                ' A task that is no longer available is "Approver Changed". Anything else is
                ' skipped.
                If oTaskArg.IsNewTask AndAlso Not oTaskArg.IsPercentageChanged Then
                    If isThumbUp Then
                        leaveAction = ChangeLanguageForText($"{leaveCaption} {apiTitle} Submitted")
                    Else
                        leaveAction = ChangeLanguageForText($"{leaveCaption} {apiTitle}")
                    End If
                ElseIf oTaskArg.IsAssigneeChanged Then
                    Continue For
                ElseIf oTaskArg.IsStatusChagned OrElse oTaskArg.IsModified Then
                    leaveAction = ChangeLanguageForText($"{leaveCaption} {apiTitle} (Modified)")
                Else
                    If oTaskArg.IsPercentageChanged Then
                        ' Percentage changes whose reference date is more than two days old are
                        ' skipped, so old approvals do not raise new banners.
                        If IsOldLeaveStatusChange(oTaskArg) Then
                            Continue For
                        End If
                        Select Case oTaskArg.PercentageComplete
                            Case 1
                                ' For a request this gives, for example, "Leave request was
                                ' approved". For a self-approved notification the trailing phrase
                                ' is empty, leaving "Leave notification ".
                                leaveAction = String.Format("<img src='{0}'> {1}", thumbUpImg, ChangeLanguageForText($"{leaveCaption} {apiTitle.ToLower()} {IIf(isNotSupported, "", "was approved")}"))
                            Case 2
                                leaveAction = String.Format("<img src='{0}'> {1}", thumbDownImg, ChangeLanguageForText($"{leaveCaption} request was declined"))
                            Case 3
                                leaveAction = String.Format("<img src='{0}'> {1}", ignoreImg, ChangeLanguageForText($"{leaveCaption} Cancelled"))
                        End Select
                    Else
                        If oTaskArg.IsAssigneeChangedAndTaskNotAvailable Then
                            leaveAction = ChangeLanguageForText($"{leaveCaption} Approver Changed")
                        Else
                            Continue For
                        End If
                    End If

                End If

                ' Clicking the banner asks the host to open the leave by its server task ID and
                ' remote server ID.
                actionOnClick = String.Format("onclick=""window.external.OpenLeave({0},{1})""", oTaskArg.ServerTaskID, oTaskArg.RemoteServerID)
                sbDetail.AppendFormat("<div class='notify-banner leave-banner' {1}>{0}</div>", leaveAction, actionOnClick)
                sbDetail.Append(title)
                sbDetail.Append("</div>")
                sbDetail.Append("<div class='sep'></div>")
                ' The message goes to the current user from modifiedByKey: not deleted, not a
                ' tooltip, with an alert.
                msg = FormLeaveMessage(oTaskArg.ServerTaskID, modifiedByKey, fromUser, sbDetail.ToString(), False, False, True)
                If msg IsNot Nothing Then msgQueue.Enqueue(msg)
            Next
            ' Everything queued is sent in one batch, and only if at least one message was built.
            If msgQueue.Count > 0 Then
                PHost.SendMessage(msgQueue)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the later of FinishDate and a valid CreatedDate as the reference day. It returns True
    ''' when that day is more than two days before today. Example: finish 5 days ago and created 10
    ''' days ago gives a reference of 5 days ago, and 5 &gt; 2 returns True. A reference with no
    ''' real date, or an error, returns False.
    ''' </summary>
    Private Shared Function IsOldLeaveStatusChange(ByVal oTaskArg As OTProjectTaskArgs) As [Boolean]
        Try
            Dim leaveApprvDate As DateTime = oTaskArg.FinishDate.Date
            If (oTaskArg.CreatedDate.Year > 1900 AndAlso oTaskArg.CreatedDate.Date > leaveApprvDate) Then
                leaveApprvDate = oTaskArg.CreatedDate.Date
            End If
            If leaveApprvDate.Year <= 1900 Then Return False
            Return (DateDiff(DateInterval.Day, leaveApprvDate, Now.Date) > 2)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds a leave chat message whose ID is the event ID, tagged with apititle "Leave" and the
    ''' notify, otr, task and leave flags. A deleted message always has alert 0. Otherwise alert
    ''' follows isAlert, and tooltip is added only on request.
    ''' </summary>
    Private Shared Function FormLeaveMessage(ByVal eventID As Long, ByVal fKey As String, ByVal tJid As Jid, ByVal html As String, Optional ByVal isDeleted As Boolean = False, Optional ByVal isTooltip As Boolean = False, Optional isAlert As Boolean = True) As Message
        Try
            Dim msg As Message = New Message
            msg.Type = MessageType.chat
            msg.Id = eventID
            msg.Body = html
            msg.SetAttribute("apititle", "Leave")
            msg.To = tJid
            msg.From = New Jid(fKey)
            msg.SetAttribute("notify", "1")
            msg.SetAttribute("otr", 1)
            msg.SetAttribute("task", 1)
            msg.SetAttribute("leave", 1)
            If isTooltip Then
                msg.SetAttribute("tooltip", "1")
            End If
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
