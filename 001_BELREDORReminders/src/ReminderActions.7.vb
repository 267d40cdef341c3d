' Turns leave-related chat messages into HTML notices and drives a short question-and-answer chat
' that lets the current user file a leave request. An incoming leave notice is deserialized by
' ParseUserLeave into an OTProjectTaskArgs, and ProcessUserLeaveNotify renders it either as
' tooltip text or as a full status card. SendQuickLeaveNotification opens the quick-leave dialog
' with attribute Q=1, and ProcessQuickLeave answers each reply according to its Q value (1, 2,
' then 3 or "popup") until the leave is added or opened in the editor. Most methods reread the
' "calendar_user_settings" value from OTDB and deserialize it into UserLeaveSettings. Each method
' catches its own exceptions and logs them with LogData.
Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Common
Imports BELREDOR.Common.Xml.ModXml
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.File
Imports BELREDOR.Leave.Admin
Imports BELREDOR.OMDB.ModOMDB
Imports BELREDOR.Plugin.TaskActions
Imports BELREDOR.User
Imports BELREDOR.Reminders.HtmlHelper

Partial Friend Class ReminderActions

    ''' <summary>
    ''' Deserializes the message body into LimitedLeaveDetailArgs and maps its fields onto an
    ''' OTProjectTaskArgs. Returns Nothing for an empty body, a failed deserialization or any
    ''' exception, and callers treat Nothing as "nothing to show".
    ''' </summary>
    Private Shared Function ParseUserLeave(msg As Message) As OTProjectTaskArgs
        Try

            If String.IsNullOrEmpty(msg.Body) Then Return Nothing

            Dim leaveArg = ToClassObject(Of ReminderActions.LimitedLeaveDetailArgs)(msg.Body)

            If leaveArg Is Nothing Then Return Nothing

            Dim remoteServerID As Long = 0

            ' RemoteServerID stays 0 when the "rsid" attribute is absent, and also when it does
            ' not parse as a Long.
            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)

            ' Each date string is parsed with the converter's culture and then shifted to local
            ' time, so later comparisons with Now and with office hours run in local time. Repeat
            ' is fixed at 0 here.
            Return New OTProjectTaskArgs With {
                            .ServerTaskID = leaveArg.task_id,
                            .StartDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), leaveArg.start_date).ToLocalTime,
                            .FinishDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), leaveArg.finish_date).ToLocalTime,
                            .TaskTypeID = 10,
                            .PercentageComplete = 1,
                            .CreatedBy = leaveArg.created_by,
                            .CreatedByName = leaveArg.created_by_name,
                            .CreatedDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), leaveArg.created_date).ToLocalTime,
                            .Duration = leaveArg.duration,
                            .Repeat = 0,
                            .TaskStatusID = leaveArg.task_status_id,
                            .AssigneeID = leaveArg.assignee_id,
                            .AssigneeName = leaveArg.assignee_name,
                            .ModifiedBy = leaveArg.last_updated_by,
                            .ModifiedByName = leaveArg.last_updated_by_name,
                            .ModifiedDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), leaveArg.last_updated_date).ToLocalTime,
                            .RemoteServerID = remoteServerID,
                            .OriginatedBy = leaveArg.originated_by,
                            .OriginatedByName = leaveArg.originated_by_name,
                            .Description = leaveArg.description,
                            .NotifyMessage = leaveArg.notify_message
                        }
        Catch ex As Exception
            ' A bad date string makes ConvertDateString throw, which ends up here; the whole leave
            ' is dropped, not partly filled.
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the HTML for a leave notice sent by another user and passes it to the host as a
    ''' message from that sender to the current user. It does nothing if the message does not parse
    ''' or if no calendar settings are stored.
    ''' </summary>
    Private Shared Sub ProcessUserLeaveNotify(msg As Message)

        Try

            Dim eventArg As OTProjectTaskArgs = ParseUserLeave(msg)
            If eventArg Is Nothing Then Exit Sub

            Dim clsOTSettings As New OTSettings

            Dim saveValue As String = clsOTSettings.GetSettingValue(OTDB, "calendar_user_settings")
            If String.IsNullOrEmpty(saveValue) Then Exit Sub

            Dim from As String = msg.From.Bare
            Dim sendTo As Jid = UserServices.GetCurrentUser().JKey

            Dim sbInfo As New Text.StringBuilder
            Dim queueMsges As Queue(Of Message) = New Queue(Of Message)
            ' The mere presence of the "tooltip" attribute picks the compact one-line text over
            ' the full status card. It is also passed on to FormLeaveMessage.
            Dim ienToolTip As Boolean = msg.HasAttribute("tooltip")
            Dim totalWorkingDay As String = String.Empty

            Dim uLeaveSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(saveValue)
            Dim leaveOn As String
            If ienToolTip Then ' IF REQUEST FOR TOOL TIP IS ENABLED, THEN RETURN TOOLTIP FOR LEAVE ON

                ' GetLeaveOnHtml fills totalWorkingDay by reference, so the header choice below
                ' depends on this call running first.
                leaveOn = GetLeaveOnHtml(eventArg, uLeaveSettings, totalWorkingDay)

                Dim reason As String = String.Empty
                Dim leaveHeader As String

                ' A working-day text that contains "days" (a multi-day span) gets the "Leave from"
                ' header; anything else gets "On Leave".
                If totalWorkingDay.IndexOf("days") > -1 Then
                    leaveHeader = ChangeLanguageForText("Leave from")
                Else
                    leaveHeader = ChangeLanguageForText("On Leave")
                End If

                ' The free-text description is HTML-encoded before it is appended, because the
                ' tooltip is built as HTML.
                If Not String.IsNullOrEmpty(eventArg.Description) Then reason = String.Format(", {0}", System.Net.WebUtility.HtmlEncode(eventArg.Description))

                sbInfo.AppendFormat("{0} {1}{2}", leaveHeader, leaveOn, reason)

            Else

                ' Suppresses late-day notices for a leave that ends at 9 o'clock. This covers a
                ' Duration 2 leave that starts and ends on the same date at hour 9, or one that
                ' finishes today at hour 9. If an office start time is configured and it is more
                ' than five hours past that start (for example after 14:00 for a 09:00 start), no
                ' message is sent.
                If eventArg.Duration = 2 Then
                    If (eventArg.StartDate.Date = eventArg.FinishDate.Date AndAlso eventArg.StartDate.Hour = 9) OrElse
                        (eventArg.FinishDate.Date = Now.Date AndAlso eventArg.FinishDate.Hour = 9) Then
                        ' IF LEAVE IS FOR ONE DAY LEAVE, WHICH EQUALS TO 9 AM AND IF LEAVE IS EQUALS X PER DAY OR LESS,
                        ' THEN DO NOT DISPLAY NOTIFICATION
                        If Not String.IsNullOrEmpty(uLeaveSettings.Calendar.OfficeStartTime) Then
                            Dim startTime As DateTime = GetOfficeStartTime(uLeaveSettings)

                            If Now > startTime.AddHours(5) Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If

                Dim leaveType = uLeaveSettings.LeaveTypes?.Where(Function(c) c.Id = eventArg.Repeat).FirstOrDefault
                sbInfo.Append("<div class='sep'></div>")
                Dim msgStatus As String
                ' The sender's JID user part is converted to a Long user id; a non-numeric user
                ' part throws and is logged below.
                Dim user As UserInfo = UserServices.GetUser(CType(msg.From.User, Long))

                ' Duration 1 is worded as time off and every other duration as leave. The same
                ' split appears in GetLeaveTitle and ProcessQuickLeave.
                Select Case eventArg.Duration
                    Case 1
                        msgStatus = ChangeLanguageForText("on time-off and may not be available to reply")
                    Case Else
                        msgStatus = ChangeLanguageForText("on leave and may not be available to reply")
                End Select
                msgStatus = String.Format("{0} is {1}", user.Name, msgStatus)

                ' The light-display variant is requested for the card, and it refills
                ' totalWorkingDay for the lines that follow.
                leaveOn = GetLeaveOnHtml(eventArg, uLeaveSettings, totalWorkingDay, True)

                sbInfo.Append("<div class='msg_alertstatus_main leave-notify'>")
                ' The click handler passes the task id and the remote server id to the host's
                ' OpenLeave, so the card can open the matching leave record.
                sbInfo.AppendFormat("<div class='radius_box' onclick='window.external.OpenLeave({0},{1},1)'>", eventArg.ServerTaskID, eventArg.RemoteServerID)
                sbInfo.AppendFormat("<div class='msg_alertstatus'>{0}", msgStatus)

                ' A comma joins the two parts only when both exist; for example "2 days" and a
                ' date range give "2 days, " followed by the range. If only one part exists it is
                ' shown alone.
                If Not String.IsNullOrEmpty(totalWorkingDay) AndAlso Not String.IsNullOrEmpty(leaveOn) Then totalWorkingDay = String.Format("{0}, ", totalWorkingDay)

                If Not String.IsNullOrEmpty(totalWorkingDay) OrElse Not String.IsNullOrEmpty(leaveOn) Then sbInfo.AppendFormat("<br /><span class='notify-text'>{0}{1}</span>", totalWorkingDay, leaveOn)

                ' ReplaceHtmlTags processes the sender's notify message before it is placed in a
                ' pre-formatted span.
                If Not String.IsNullOrEmpty(eventArg.NotifyMessage) Then sbInfo.AppendFormat("<br /><span class='notify-text white-space-pre'>{0}</span>", ReplaceHtmlTags(eventArg.NotifyMessage))
                sbInfo.Append("</div>")
                sbInfo.Append("</div>")
                sbInfo.Append("</div>")
                sbInfo.Append("<div class='sep'></div>")

            End If

            ' The message is enqueued only if FormLeaveMessage returns one, so the host is called
            ' only when there is something to send.
            Dim leaveMessage As Message = FormLeaveMessage(eventArg.ServerTaskID, from, sendTo, sbInfo.ToString(), False, ienToolTip, False)
            If leaveMessage IsNot Nothing Then queueMsges.Enqueue(leaveMessage)

            If queueMsges.Count > 0 Then PHost.SendMessage(queueMsges)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds "&lt;who&gt; - Leave" or "&lt;who&gt; - Time Off". Who is "Me" for the current user,
    ''' the supplied name for a remote record, or the looked-up local user's name. Returns Nothing
    ''' if an exception is logged.
    ''' </summary>
    Public Shared Function GetLeaveTitle(eventStatusList As List(Of OTTaskStatusArgs), createdBy As Long, taskStatusID As Long, duration As Long, Optional remoteServerID As Long = 0, Optional createdName As String = "") As String
        Try

            Dim leaveTitle As String = ChangeLanguageForText("Leave")
            Dim assignee As String = String.Empty
            Dim currentUser As UserInfo = UserServices.GetCurrentUser()

            ' Remote records are matched to the current user by display name, because their
            ' creator id does not come from the local user store.
            If createdBy = currentUser.UserId OrElse (remoteServerID > 0 AndAlso createdName = currentUser.Name) Then
                assignee = "Me"
            ElseIf remoteServerID > 0 AndAlso Not String.IsNullOrEmpty(createdName) Then
                assignee = createdName
            Else
                Dim user As UserInfo = UserServices.GetUser(createdBy)
                ' An unknown local user leaves the name empty, giving a title such as " - Leave".
                If user IsNot Nothing Then assignee = user.Name
            End If


            ' For example, duration 1 created by the current user yields "Me - Time Off".
            If duration = 1 Then leaveTitle = ChangeLanguageForText("Time Off")
            leaveTitle = String.Format("{0} - {1}", assignee, leaveTitle)

            Return leaveTitle
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the plugin's LeaveActions.GetLeaveOnHtml with the temp path and only the
    ''' Calendar part of the settings. totalWorkingDays is passed through by reference for the
    ''' caller. A Nothing settings object throws on .Calendar, and the result is then Nothing.
    ''' </summary>
    Public Shared Function GetLeaveOnHtml(eventArg As OTProjectTaskArgs, leaveSettings As UserLeaveSettings, ByRef totalWorkingDays As String,
                            Optional isLightDisplay As Boolean = False) As String
        Try
            GetLeaveOnHtml = BELREDOR.Plugin.LeaveActions.GetLeaveOnHtml(APP_TEMP_PATH, eventArg, leaveSettings.Calendar, totalWorkingDays, isLightDisplay)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' True only when userID appears in the stored Approvers list. Returns False when no settings
    ''' are stored or when an exception (such as a missing list) is logged.
    ''' </summary>
    Public Shared Function CheckApproverAvailable(userID As Long) As Boolean
        Try

            Dim otSettings As New OTSettings

            Dim leaveSettingsValue = otSettings.GetSettingValue(OTDB, "calendar_user_settings")
            If Not String.IsNullOrEmpty(leaveSettingsValue) Then
                Dim uLeaveSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(leaveSettingsValue)

                Return (uLeaveSettings.Approvers.Where(Function(c) c = userID).Count > 0)
            Else
                Return False
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens the quick-leave dialog: it posts a chat message that appears to come from user toUID
    ''' to the current user. The message carries a leave-type picker, popup and close buttons, and
    ''' the first question with Q=1, which ProcessQuickLeave handles on the reply.
    ''' </summary>
    Public Shared Sub SendQuickLeaveNotification(toUID As Long)
        Try

            Dim otSettings As New OTSettings

            Dim leaveSettings As String = otSettings.GetSettingValue(OTDB, "calendar_user_settings")

            Dim leaveType As LeaveTypeArgs = Nothing

            Dim sbInfo As New Text.StringBuilder

            ' The images are embedded through EmbedImageToSourcePath so the HTML can reference
            ' them by the returned source strings. The two separator images are also swapped by
            ' file name on mouse over.
            Dim closeImage As String = EmbedImageToSourcePath(My.Resources.closegc, "closegc.png", True)
            Dim arrowImage As String = EmbedImageToSourcePath(My.Resources.downarrow2, "downarrow2.png", True)
            Dim sepImage As String = EmbedImageToSourcePath(My.Resources.sep_win_16g, "sep_win_16g.png", True)
            Dim sepImage2 As String = EmbedImageToSourcePath(My.Resources.sep_win_16b, "sep_win_16b.png", True)

            Dim sbleaveTypeDetail As New Text.StringBuilder
            If Not String.IsNullOrEmpty(leaveSettings) Then

                Dim uLeaveSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(leaveSettings)

                If uLeaveSettings.LeaveTypes IsNot Nothing AndAlso uLeaveSettings.LeaveTypes.Count > 0 Then
                    With sbleaveTypeDetail
                        .Append("<select class='leave-types' onchange='changequickleavetypes(this);'>")
                        For Each lType In uLeaveSettings.LeaveTypes
                            ' Each option value packs the leave type id and its color as
                            ' "id_color", so the change handler can update both from one value.
                            .AppendFormat("<option value='{0}_{2}'>{1}</option>", lType.Id, lType.Name, lType.Color)
                        Next
                        .Append("</select>")
                    End With
                    ' The first leave type is the preselected one shown in the combo. It is set
                    ' only when the option list was built, which is why its use below is guarded
                    ' by the list's length.
                    leaveType = uLeaveSettings.LeaveTypes.FirstOrDefault
                End If
            End If

            Dim cuser As UserInfo = UserServices.GetUser(toUID)

            With sbInfo

                .Append("<div class='quick-leave-request'>")

                .AppendFormat("<div class='notify-banner'>{0}</div>", ChangeLanguageForText("Leave Request"))

                ' cuser.Key is handed to the host's QuickLeavePopup and CloseQuickLeave, so the
                ' buttons act on this user's dialog. A toUID with no user throws here and is
                ' logged.
                .AppendFormat("<div class='popup-leave-request' onclick=""window.external.QuickLeavePopup('{1}');""><img src='{0}' onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' mouseoutimg='sep_win_16b.png' mouseinimg='sep_win_16g.png' /></div>", sepImage, cuser.Key)
                .AppendFormat("<div class='close-leave-request' onmouseover='mouseovercloseimage(this)' onmouseout='mouseoutcloseimage(this)' onclick=""window.external.CloseQuickLeave('{1}');""><img src='{0}' /></div>", closeImage, cuser.Key)

                .Append("<div class='notify_container'>")
                .Append("<div class='notify-detail'>")

                If sbleaveTypeDetail.Length > 0 Then
                    .AppendFormat("<div class='notify-caption clear-margin-top leavetype' letypeid='{1}'>{0}</div>", ChangeLanguageForText("Type"), leaveType.Id)
                    .AppendFormat("<div class='notify-text'>")
                    .AppendFormat("<span class='leave-color' style='background-color: {0}'></span>", leaveType.Color)
                    .Append("<div class='leave-types-combo'>")
                    .AppendFormat("<span class='letype-absname'>{0}</span>", leaveType.Name)
                    .AppendFormat("<img class='letype-absarrow' src='{0}' />", arrowImage)
                    .Append(sbleaveTypeDetail.ToString)
                    .Append("</div>")
                    .Append("</div>")
                End If

                .Append("<div class='leave-answers'></div>")

                .Append("</div>")
                .Append("</div>")

                .Append("</div>")

                .Append("<div class='sep'></div>")

            End With

            Dim msg As New Message With {.Type = MessageType.chat, .Id = GetUniqueAlphaNumericID(), .Body = sbInfo.ToString()}
            msg.SetAttribute("apititle", "Task")

            msg.To = UserServices.GetCurrentUser().JKey
            ' To and From are set so the dialog shows in the conversation with toUID, addressed to
            ' the current user.
            msg.From = cuser.JKey

            msg.SetAttribute("notify", "1")
            msg.SetAttribute("otr", 1)
            msg.SetAttribute("alert", 1)
            msg.SetAttribute("task", 1)
            msg.SetAttribute("quickleave", 1)
            msg.SetAttribute("question", "When do you want leave/permission?")
            ' Lists the input formats the date and time parsing is expected to accept, as a hint
            ' shown to the user.
            msg.SetAttribute("example", "Ex: 30m | 1h | t30m | t1h | 5 to 7pm | 5:30 to 7:30pm | t10 to 12pm | fh | sh | today | 1d | 2d | 1.5d | tomorrow | t | t1d | t2d | tfh | tsh | Dec 20 | Dec 20.5 | Dec 20fh | Dec 20sh | Dec 20 to Dec 21 | 28/01 to 29/01")
            ' Q=1 marks the first step; the user's reply comes back to ProcessQuickLeave with this
            ' value.
            msg.SetAttribute("Q", 1)
            PHost.SendMessage(msg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Advances the quick-leave dialog by one step, chosen by the reply's Q attribute. Step 1
    ''' parses the date/time answer and asks for a reason (Q=2); step 2 echoes the reason and asks
    ''' for confirmation (Q=3). Step 3 or "popup" builds the leave from a "||"-separated body and
    ''' either adds it or opens the editor.
    ''' </summary>
    Public Shared Sub ProcessQuickLeave(msg As Message)
        Try

            Dim sbInfo As New Text.StringBuilder

            ' The body starts out empty; each step replaces it after its HTML is built.
            Dim rmsg As New Message With {.Type = MessageType.chat, .Id = GetUniqueAlphaNumericID(), .Body = sbInfo.ToString()}
            rmsg.SetAttribute("apititle", "Task")

            rmsg.To = UserServices.GetCurrentUser().JKey
            ' Replying from the original recipient keeps the answer in the same conversation as
            ' the question.
            rmsg.From = msg.To

            rmsg.SetAttribute("notify", "1")
            rmsg.SetAttribute("otr", 1)
            rmsg.SetAttribute("alert", 1)
            rmsg.SetAttribute("task", 1)
            rmsg.SetAttribute("quickleave", 1)

            Dim currentSequence As String = msg.GetAttribute("Q")
            Select Case currentSequence

                Case "1"

                    Dim sdate As String
                    Dim edate As String
                    Dim stime As String
                    Dim etime As String
                    Dim ienStartHalf As Boolean
                    Dim ienEndHalf As Boolean

                    ' GetStartEndTime fills the dates, times and half-day flags by reference from
                    ' the user's free text.
                    GetStartEndTime(msg.Body, sdate, edate, stime, etime, ienStartHalf, ienEndHalf)

                    Dim totalWorkingDay As String = String.Empty
                    Dim eventArg As New OTProjectTaskArgs

                    ' A single date answer means a one-day range.
                    If String.IsNullOrEmpty(edate) Then edate = sdate

                    ' A time with no half-day flag is treated as time off (Duration 1) with exact
                    ' start and end times. Otherwise it is leave (Duration 2), and a time is
                    ' attached only to an end marked as a half day. For example, a half-day start
                    ' keeps its time while a plain end date keeps only the date.
                    If Not String.IsNullOrEmpty(stime) AndAlso
                        Not ienStartHalf AndAlso
                        Not ienEndHalf Then

                        eventArg.Duration = 1
                        eventArg.StartDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), sdate & " " & stime)
                        eventArg.FinishDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), edate & " " & etime)
                    Else
                        eventArg.Duration = 2
                        If ienStartHalf Then
                            eventArg.StartDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), sdate & " " & stime)
                        Else
                            eventArg.StartDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), sdate)
                        End If

                        If ienEndHalf Then
                            eventArg.FinishDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), edate & " " & etime)
                        Else
                            eventArg.FinishDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), edate)
                        End If
                    End If

                    Dim otSettings As New OTSettings

                    Dim leaveSettings As String = otSettings.GetSettingValue(OTDB, "calendar_user_settings")
                    ' Unlike ProcessUserLeaveNotify, an empty settings value is not checked here;
                    ' a failed deserialization surfaces as a logged exception.
                    Dim uLeaveSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(leaveSettings)

                    Dim leaveOn = GetLeaveOnHtml(eventArg, uLeaveSettings, totalWorkingDay)
                    Select Case eventArg.Duration
                        Case 1
                            ' Time-off entries get "Time Off" appended to the working-day text,
                            ' for example "2 hours Time Off" if that is what the call returned.
                            totalWorkingDay = String.Format("{0} {1}", totalWorkingDay, ChangeLanguageForText("Time Off"))
                    End Select

                    ' The parsed duration, dates and times are kept as attributes on the caption
                    ' div alongside the visible summary.
                    sbInfo.AppendFormat("<div class='notify-caption duration' duration='{1}' sdate='{2}' fdate='{3}' stime='{4}' ftime='{5}'>{0}</div>", totalWorkingDay, eventArg.Duration, sdate, edate, stime, etime)
                    sbInfo.AppendFormat("<div class='notify-text'>{0}</div>", leaveOn)

                    rmsg.SetAttribute("question", "Please enter the reason for leave")
                    rmsg.SetAttribute("example", "")
                    rmsg.SetAttribute("Q", 2)

                    rmsg.Body = sbInfo.ToString

                Case "2"

                    rmsg.SetAttribute("question", "Are you sure to submit?")
                    rmsg.SetAttribute("example", "ex: Y / N")
                    rmsg.SetAttribute("Q", 3)

                    sbInfo.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Reason"))
                    ' The reason is HTML-encoded because the user's raw text is placed into the
                    ' message HTML.
                    sbInfo.AppendFormat("<div class='notify-text reason'>{0}</div>", System.Net.WebUtility.HtmlEncode(msg.Body))

                    rmsg.Body = sbInfo.ToString

                Case "3", "popup"

                    ' The body is expected to hold at least seven "||"-separated fields: status,
                    ' duration, start date, end date, start time, end time and description. With
                    ' fewer fields the indexing throws and the step is only logged.
                    Dim bodyInfo() As String = Split(msg.Body, "||")
                    ' Date and time are joined and then trimmed, so an empty time leaves just the
                    ' date string for parsing.
                    Dim sdate = (bodyInfo(2) & " " & bodyInfo(4)).Trim
                    Dim edate = (bodyInfo(3) & " " & bodyInfo(5)).Trim

                    Dim eventArg As New OTProjectTaskArgs
                    eventArg.ServerTaskID = 0
                    eventArg.Source = "le"
                    eventArg.TaskName = String.Empty
                    ' An empty start defaults to today's short date, and an empty end then copies
                    ' the start.
                    If String.IsNullOrEmpty(sdate) Then sdate = ToShortDate(Now.Date)
                    If String.IsNullOrEmpty(edate) Then edate = sdate
                    eventArg.StartDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), sdate)
                    eventArg.FinishDate = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), edate)
                    ' Val reads only a leading number, so a non-numeric status becomes 0.
                    eventArg.TaskStatusID = Val(bodyInfo(0))
                    eventArg.AssigneeID = msg.To.User
                    eventArg.TempFollowers = UserServices.GetCurrentUserID()
                    eventArg.ReminderDate = #1/1/1900#
                    ' A missing or non-numeric duration parses to 0 and is then defaulted to 2,
                    ' the leave duration.
                    Long.TryParse(bodyInfo(1), eventArg.Duration)

                    If eventArg.Duration = 0 Then eventArg.Duration = 2

                    eventArg.Description = bodyInfo(6)
                    ' The group chat key is derived from the "le" source set above, so Source must
                    ' be assigned before this call.
                    eventArg.GroupChatKey = CreateGroupChatKey(eventArg.Source)
                    eventArg.ProjectID = 0
                    eventArg.ProjectName = String.Empty

                    ' The "popup" reply sets the creator and opens the leave in the meeting editor
                    ' instead of saving it directly.
                    If currentSequence = "popup" Then
                        eventArg.CreatedBy = UserServices.GetCurrentUserID
                        OpenMeeting(0, ReminderType.Leave,
                                    "", "", False, String.Empty,
                                    Nothing, False,
                                    0, 0,
                                    "", 0, "", False, eventArg, 0)

                    Else
                        ToDoTask.Add(eventArg.GroupChatKey, New Client.Message)
                        AddEvent(eventArg)
                    End If

                    ' The final step returns here, so no follow-up question is sent after the
                    ' leave is handled.
                    Exit Sub

            End Select

            ' Steps 1 and 2 send their next question here. Any other Q value sends the base reply
            ' with an empty body and no question.
            PHost.SendMessage(rmsg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns today at 09:00 unless the settings give an office start time, which is then applied
    ''' to today's date. If parsing throws, the result is the default Date value.
    ''' </summary>
    Private Shared Function GetOfficeStartTime(uLeaveSettings As UserLeaveSettings) As DateTime
        Try
            Dim officeStartTime As DateTime = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), String.Format("{0} 09:00 am", Now.ToString("yyyy-MM-dd")))
            If uLeaveSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(uLeaveSettings.Calendar.OfficeStartTime) Then officeStartTime = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), String.Format("{0} {1}", Now.ToString("yyyy-MM-dd"), uLeaveSettings.Calendar.OfficeStartTime))

            Return officeStartTime
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Extracts start and end dates, times and half-day flags from free text using a single regular
    ''' expression, and writes them back by reference.
    ''' </summary>
    Private Shared Sub GetStartEndTime2(content As String, ByRef sDate As String, ByRef eDate As String, ByRef sTime As String, ByRef eTime As String, ByRef isStartHalf As Boolean, ByRef isEndHalf As Boolean)
        Try

            ' The alternatives are: a time range such as "5 to 7pm" (ftime "5", etime "7pm"); a
            ' date or date range made of today/tomorrow or day/month[/year], each end with an
            ' optional "1st half" or "2nd half"; or a lone half marker. For example, "today to
            ' tomorrow" sets fdate "today" and edate "tomorrow". The last alternative can match
            ' empty text, so empty matches occur and simply set nothing.
            Dim reg As New Regex("(?<ftime>\d{1,2}([.|:]\d{1,2})?(am|pm)?)\s*(-|\s|to)\s*(?<etime>\d{1,2}([.|:]\d{1,2})?(am|pm)?)|(((?<fdate>today|tomorrow)|(?<fday>\d{1,2})/(?<fmonth>\d{1,2})(/(?<fyear>\d{1,4}))?)\s*(?<fhalf>(1st\s*half|2nd\s*half))?\s*(((-|\s|to)\s*((?<edate>today|tomorrow)|(?<eday>\d{1,2})/(?<emonth>\d{1,2})(/(?<eyear>\d{1,4}))?)?)\s*(?<ehalf>(1st\s*half|2nd\s*half))?)?)|(?<fhalf>(1st\s*half|2nd\s*half))?", RegexOptions.IgnoreCase)
            Dim mc As MatchCollection = reg.Matches(content)

            Dim sday As String, smonth As String, syear As String
            Dim eday As String, emonth As String, eyear As String

            Dim sdateInfo As String
            Dim edateInfo As String
            Dim sdateTime As DateTime = #1/1/1900#
            Dim edateTime As DateTime = #1/1/1900#

            ' Every match is scanned and a later non-empty group overwrites an earlier one. The
            ' ByRef time values keep the caller's values when no time or half is found.
            For Each rMatch As Match In mc

                If Not String.IsNullOrEmpty(rMatch.Groups("ftime").Value) Then sTime = rMatch.Groups("ftime").Value
                If Not String.IsNullOrEmpty(rMatch.Groups("etime").Value) Then eTime = rMatch.Groups("etime").Value

                If Not String.IsNullOrEmpty(rMatch.Groups("fday").Value) Then sday = rMatch.Groups("fday").Value
                If Not String.IsNullOrEmpty(rMatch.Groups("fmonth").Value) Then smonth = rMatch.Groups("fmonth").Value
                If Not String.IsNullOrEmpty(rMatch.Groups("fyear").Value) Then syear = rMatch.Groups("fyear").Value

                If Not String.IsNullOrEmpty(rMatch.Groups("eday").Value) Then eday = rMatch.Groups("eday").Value
                If Not String.IsNullOrEmpty(rMatch.Groups("emonth").Value) Then emonth = rMatch.Groups("emonth").Value
                If Not String.IsNullOrEmpty(rMatch.Groups("eyear").Value) Then eyear = rMatch.Groups("eyear").Value

                If Not String.IsNullOrEmpty(rMatch.Groups("fdate").Value) Then sdateInfo = rMatch.Groups("fdate").Value
                If Not String.IsNullOrEmpty(rMatch.Groups("edate").Value) Then edateInfo = rMatch.Groups("edate").Value

                ' A half-day marker replaces the time with ConvertToTime's value for that half and
                ' raises the matching flag, so a half marker wins over an explicit time found in
                ' the same match.
                If Not String.IsNullOrEmpty(rMatch.Groups("fhalf").Value) Then
                    sTime = ConvertToTime(rMatch.Groups("fhalf").Value)
                    isStartHalf = True
                End If
                If Not String.IsNullOrEmpty(rMatch.Groups("ehalf").Value) Then
                    eTime = ConvertToTime(rMatch.Groups("ehalf").Value)
                    isEndHalf = True
                End If

            Next

            ' Named days (today/tomorrow) take precedence over a numeric day and month, and with
            ' neither the start falls back to today.
            If Not String.IsNullOrEmpty(sdateInfo) Then
                sdateTime = ConvertToDate(sdateInfo)
            Else
                If Not String.IsNullOrEmpty(sday) Then
                    sdateTime = ConvertToDate(sday, smonth, syear)
                Else
                    sdateTime = Now.Date
                End If
            End If

            sDate = DisplayRomeDateOnlyFormat(sdateTime)

            ' An end date with no end part copies the start, so a single date gives a one-day
            ' range.
            If Not String.IsNullOrEmpty(edateInfo) Then
                edateTime = ConvertToDate(edateInfo)
            ElseIf Not String.IsNullOrEmpty(eday) Then
                edateTime = ConvertToDate(eday, emonth, eyear)
            Else
                edateTime = sdateTime
            End If

            ' Both dates are returned as strings formatted with DisplayRomeDateOnlyFormat.
            eDate = DisplayRomeDateOnlyFormat(edateTime)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
