' Keeps a meeting, task or leave form in step with its embedded web page, webMeeting. Most output
' goes into that page through Document.InvokeScript, using HTML strings built here. Sync callbacks
' check _serverMeetingID, _source and _remoteServerID so they only act on this form's item, then
' use BeginInvoke to reload or close the form on the UI thread. Attachments, the reminder time,
' the activity history and the leave options are each rendered as markup and pushed into the page.
' Leave options need ULeaveSettings first: LoadLeaveDetails either uses the stored settings or
' requests them, and OnLeaveUserSettings then finishes the same rendering in
' LoadLeaveDetailsAfterUserSettings.
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports System.Data.SqlClient
Imports BELREDOR.User
Imports System.IO
Imports System.Text
Imports BELREDOR.OMDB.DTO
Imports OM.Packet.protocol.client
Imports OM.Packet
Imports System.Web.HttpUtility
Imports OM.Group
Imports BELREDOR.Common.Forms
Imports BELREDOR.Common.Actions
Imports BELREDOR.Leave.Admin
Imports BELREDOR.Common.Common
Imports Newtonsoft.Json

Partial Public Class AddMeeting
    Inherits BELREDOR.Plugin.Details


#Region "For Task or event"

    ''' <summary>
    ''' Reloads only when the batch contains this form's meeting, with the same server task ID and
    ''' source, and came from this form's server. The reload is queued with BeginInvoke so
    ''' LoadMeeting runs on the UI thread, whichever thread raised the event.
    ''' </summary>
    Private Sub OnReloadTasks(ByVal oTasks As List(Of OTProjectTaskArgs), ByVal noNeedSorting As Boolean, remoteServerID As Long)
        Try
            If Not Me.Created Then Exit Sub
            Dim oTask = (From t In oTasks Where t.ServerTaskID = _serverMeetingID AndAlso t.Source = _source).Count
            If oTask = 0 OrElse _remoteServerID <> remoteServerID Then Exit Sub

            Me.BeginInvoke(Sub()
                               LoadMeeting()
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the discussion chats of the tasks about to be deleted, with no filtering by meeting,
    ''' source or server.
    ''' </summary>
    Private Sub OnBeforeDeletedTasks(ByVal taskIDs() As Long, ByVal source As String, ByVal remoteServerID As Long)
        Try
            TaskActions.CloseDiscussionChat(PHost, OTDB, taskIDs, source)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the form without reloading only if the deleted IDs include this meeting and the
    ''' source matches. Unlike OnReloadTasks, the remote server ID is not compared.
    ''' </summary>
    Private Sub OnDeletedTasks(ByVal taskIDs() As Long, ByVal source As String, ByVal remoteServerID As Long)
        Try
            Dim oTask = (From t In taskIDs Where t = _serverMeetingID).Count
            If oTask = 0 OrElse source <> _source Then Exit Sub

            Me.BeginInvoke(Sub()
                               CloseForm(False)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnDeleteReminders(ByVal mID As String)
        Try
            ' An empty or null mID closes every live form that gets this event. A non-empty mID
            ' closes only the form whose MessageID matches it.
            If Me.IsDisposed OrElse (Not String.IsNullOrEmpty(mID) AndAlso MessageID <> mID) Then Exit Sub
            Me.BeginInvoke(Sub()
                               CloseForm(False)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub OnAddResponse(ByVal success As Boolean, ByVal pTaskArg As PostTaskArg, ByVal errorMessage As String)
        Try
            ' Responses are ignored until Save has been pressed. For an existing meeting (ID > 0),
            ' a response naming another task is also ignored, while a null pTaskArg still reloads.
            ' For a new meeting (ID 0), any response reloads.
            If Not IsSavePressed OrElse (_serverMeetingID > 0 AndAlso pTaskArg IsNot Nothing AndAlso pTaskArg.taskid <> _serverMeetingID) Then Exit Sub
            Me.BeginInvoke(Sub()
                               LoadMeeting()
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Private Sub RequestDeniedUser(ByVal userIDs() As Long, Optional ByVal isManager As Boolean = False)
        Try
            userIDs = (From u In userIDs Distinct).ToArray()

            For Each uid In userIDs
                If isManager Then
                    ToDoTask.Add("DENIEDMANAGERUSER_" & uid, New Message())
                End If
                PHost.RequestDeniedUser(uid, AddressOf AddDeniedUser, "")
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Callback from PHost.RequestDeniedUser; it hands the message to OnUserLeave on the UI thread
    ''' unless the form is already disposed.
    ''' </summary>
    Private Sub AddDeniedUser(ByVal m As Message)
        Try
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(Sub() OnUserLeave(m))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddDeniedUserForLeave(ByVal uInfo As BELREDOR.User.UserInfo)
        Try
            Dim _uid As Long
            ' The assignee comes from the page script. A value that does not parse as Long leaves
            ' _uid at 0, which ends the method.
            Long.TryParse(CStr(webMeeting.Document.InvokeScript("getassignee")), _uid)
            If _uid = 0 Then Exit Sub
            ' For an existing meeting whose assignee has not changed, no follower is added.
            If ServerMeetingID > 0 AndAlso _eventArg.AssigneeID = _uid Then Exit Sub

            Dim fu = (From u In ULeaveSettings.NotifyUsers Where u.ReminderType = ReminderType AndAlso u.Users IsNot Nothing).ToList

            If fu Is Nothing OrElse fu.Count = 0 Then Exit Sub

            For Each nu As NotifyUsersArgs In fu
                Dim userIds As New List(Of String)
                Dim uids As New List(Of Long)

                ' ConvertNotifyUsers fills uids from the notify entry. The user is added as a
                ' follower once, as soon as an entry lists any ID other than the user's own. For
                ' example, uids {5, 7} with UserId 5 adds the follower, while uids {5} alone moves
                ' on to the next entry.
                ConvertNotifyUsers(nu.Users, userIds, uids)
                If uids IsNot Nothing AndAlso uids.Count > 0 Then
                    If (From u In uids Where u <> uInfo.UserId).Count > 0 Then
                        webMeeting.Document.InvokeScript("addfollowertolist", {uInfo.Name, uInfo.UserId, GetUserPhotoPath(uInfo, ""), String.Empty, 0})
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Announces that this item's tab became active, keyed by meeting ID, server and reminder type;
    ''' the handler below announces the opposite.
    ''' </summary>
    Private Sub TaskDetail_ActivePluginForm(ByVal key As String) Handles Me.ActivePluginForm
        TaskEventHandlers.RaiseSelectTab(ServerMeetingID, _remoteServerID, ReminderType)
    End Sub

    Private Sub TaskDetail_DeactivePluginForm(ByVal key As String) Handles Me.DeactivePluginForm
        TaskEventHandlers.RaiseUnselectTab(ServerMeetingID, _remoteServerID, ReminderType)
    End Sub


    Private Sub OnThemeChange()
        Try


            ' Colours are reapplied before the stylesheet, and the page is asked to repaint only
            ' once its document exists.
            SetBGColor()
            AppendStyleSheet(webMeeting)
            If webMeeting.Document IsNot Nothing Then
                webMeeting.Document.InvokeScript("repaintbody")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetBGColor()
        ' In month view the form gets custom padding of 2 and an active border colour around the
        ' background. Otherwise it uses the plain active background with no border colour.
        If _isFromMonthView Then
            IS_CUSTOM_PADDING = True
            MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BORDER_COLOR, POPUP_INACTIVE_BG_COLOR, FromColor(ACTIVE_BG_COLOR2))
            Me.Padding = New Padding(2)
        Else
            MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BG_COLOR2, POPUP_INACTIVE_BG_COLOR, "")
        End If
    End Sub

    Public Function OpenAttachment()
        Try
            Dim ofd As New OpenFileDialog()
            ofd.Multiselect = True
            ' Each selected full path is passed as a new attachment. The root path stays empty, so
            ' Path.Combine leaves every path unchanged.
            If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                AddAttachments(ofd.FileNames, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each name is joined to rootPath, so "C:\files" with "plan.pdf" gives "C:\files\plan.pdf".
    ''' With displayOnly the markup is returned without close buttons and the page is not touched.
    ''' Otherwise the items are appended in the page through addattachment.
    ''' </summary>
    Private Function AddAttachments(attachFiles() As String, Optional ByVal isNew As Boolean = False, Optional ByVal rootPath As String = "", Optional ByVal displayOnly As Boolean = False) As String
        Try
            Dim closeImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_w, "close_w.png", True)
            Dim sb As New StringBuilder()

            For Each a In attachFiles
                sb.Append(GetAttachmentLiHtml(IO.Path.Combine(rootPath, a), closeImg, isNew, Not displayOnly))
            Next

            If displayOnly Then
                Return sb.ToString()
            End If
            webMeeting.Document.InvokeScript("addattachment", {sb.ToString()})


        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetAttachmentLiHtml(fileFullPath As String, closeImg As String, Optional ByVal isNew As Boolean = False, Optional ByVal needCloseImg As Boolean = True) As String
        Try
            ' The path lands in single-quoted attributes and script arguments, so single quotes
            ' are escaped after the file check and the URI have used the raw path.
            fileFullPath = fileFullPath.Trim()
            ' The URI is built from the raw trimmed path, then ConvertApostrophe is applied to its
            ' AbsoluteUri so the URL can sit inside the quoted script arguments.
            Dim fileURL = BELREDOR.Plugin.ConvertApostrophe((New System.Uri(fileFullPath, True)).AbsoluteUri)

            Dim fileNotExists = String.Empty

            ' A file missing on disk still gets a list item, but with class "nofile" so the page
            ' can show it differently.
            If (Not System.IO.File.Exists(fileFullPath)) Then
                fileNotExists = "nofile"
            End If
            fileFullPath = EscapeSingleQuotes(fileFullPath)

            Dim sb As New System.Text.StringBuilder()

            ' Placeholders: {0} is the escaped full path, {1} and {3} are the file name, {2} is
            ' the new flag as a bit, {4} is the file URL, {5} is GroupChatKey and {6} is the
            ' missing-file class. A click passes the key and the URL to the host's
            ' OpenOrDownloadFile.
            sb.AppendFormat("<li class='{6}' fpath='{0}' fname='{3}' isnew='{2}'><span onclick=""window.external.OpenOrDownloadFile('{5}','{4}')"">{1}</span> ", fileFullPath, Path.GetFileName(fileFullPath), CBit(isNew), IO.Path.GetFileName(fileFullPath), fileURL, GroupChatKey, fileNotExists)

            If needCloseImg Then
                sb.AppendFormat("<img src=""{0}"" onclick='javascript: removeattachment(this)' />", closeImg)
            End If

            ' Every item ends with an empty file-progress span, whether or not a close button was
            ' added.
            sb.Append("<span class='file-progress'></span>")
            sb.Append("</li>")
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function CollectFiles() As String
        Try
            Dim ss As New System.Text.StringBuilder()
            ' The script result is appended as text. When it is not empty, its final character is
            ' dropped before returning; an empty result returns an empty string.
            ss.Append(webMeeting.Document.InvokeScript("collectattachments"))
            If ss.Length > 0 Then
                ss.Remove(ss.Length - 1, 1)
            End If
            Return ss.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub mnuAttachmentOpen_Click(sender As System.Object, e As System.EventArgs) Handles mnuAttachmentOpen.Click
        Try
            ' Opening the file or its folder needs Tag to name a file that exists locally.
            If String.IsNullOrEmpty(mnuAttachment.Tag) OrElse Not System.IO.File.Exists(mnuAttachment.Tag) Then Exit Sub
            ReminderActions.OpenURL(mnuAttachment.Tag)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuAttachmentOpenFolder_Click(sender As Object, e As System.EventArgs) Handles mnuAttachmentOpenFolder.Click
        Try
            If String.IsNullOrEmpty(mnuAttachment.Tag) OrElse Not System.IO.File.Exists(mnuAttachment.Tag) Then Exit Sub
            ReminderActions.OpenURL(Path.GetDirectoryName(mnuAttachment.Tag))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuAttachmentDownload_Click(sender As System.Object, e As System.EventArgs) Handles mnuAttachmentDownload.Click
        Try
            ' Download only needs a non-empty Tag, because the file may not exist locally. Only
            ' its file name is sent, together with GroupChatKey and the server ID.
            If String.IsNullOrEmpty(mnuAttachment.Tag) Then Exit Sub
            EventFileWorker.SendDownloadFileRequest(GroupChatKey, Path.GetFileName(mnuAttachment.Tag), False, _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the menu captions keep their designer text.
            If PHost.LanguageCount() = 0 Then Exit Sub
            mnuAttachmentOpen.Text = ChangeLanguageForText("Open")
            mnuAttachmentOpenFolder.Text = ChangeLanguageForText("Open Folder")
            mnuAttachmentDownload.Text = ChangeLanguageForText("Download")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DisplayReminderTime()

        Try
            ' Items whose source is "mt" get no reminder display.
            If _source = "mt" Then Exit Sub


            Dim mID = TaskActions.GetReminderKey(_serverMeetingID, _remoteServerID)

            ' The reminder is looked up by a key built from the meeting ID and server ID. Only a
            ' reminder whose IsDeleted is explicitly False supplies a time. A missing reminder, or
            ' a null or True flag, leaves rDate at its default, which the overload shows as blank.
            Dim r = OMDB.GetReminderByMessageID(mID)

            Dim rDate As Date
            If r IsNot Nothing AndAlso r.IsDeleted?.Equals(False) Then
                rDate = r.ReminderTime
            End If

            Me.DisplayReminderTime(rDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Display reminder value based on given date
    ''' </summary>
    ''' <param name="reminderTime"></param>
    ''' <remarks></remarks>
    Public Sub DisplayReminderTime(ByVal reminderTime As Date)
        Try
            Dim rDate As String = String.Empty
            Dim rtime = String.Empty
            ' Any date in or before 1900, including the default date, shows as empty. The time is
            ' added only when it is not midnight: 09:30 shows date and time, while 00:00 shows the
            ' date alone.
            If reminderTime.Year > 1900 Then
                rDate = DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(reminderTime)

                If reminderTime.Hour > 0 OrElse reminderTime.Minute > 0 Then
                    rtime = TaskActions.DisplayRomeTimeFormat(reminderTime)
                End If
            End If
            webMeeting.Document.InvokeScript("displayreminder", {rDate, rtime})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsOTTask() As Boolean
        ' A null _source is replaced in the field itself, so later string comparisons on it are
        ' not made against Nothing.
        If _source Is Nothing Then _source = String.Empty
        Return ModRemind.IsOTTask(_source)
    End Function

    Private Function GetActivityHtml(notes As String) As String
        Try

            If String.IsNullOrEmpty(notes) Then Return String.Empty
            ' notes holds a serialized list of TaskActionArgs. Empty notes, or a list that
            ' deserializes to null or empty, produce no activity block.
            Dim activities = BELREDOR.Plugin.Func.ToClassObject(Of List(Of TaskActionArgs))(notes)

            If activities Is Nothing OrElse activities.Count = 0 Then Return String.Empty

            Dim sb As New System.Text.StringBuilder()

            With sb
                .Append("<div class='task-activity'>")

                ' Toggle button (arrow)
                .Append("<div class='activity-title' onclick='toggleActivities()'>")
                .AppendFormat("<span class='activity-title-text'>{0}</span>", ChangeLanguageForText("Activity"))
                .Append("<span id='activityToggleIcon'>▼</span>")
                .Append("</div>")

                ' Activity List
                .Append("<ul id='activityList' class='activity-list'>")

                ' The list is reversed in place, so the last stored action is listed first.
                activities.Reverse()

                For Each activity In activities
                    ' Val turns ActionBy into a number, so non-numeric text becomes 0. When no
                    ' user is found, the name is left blank.
                    Dim actBy = UserServices.GetUser(Val(activity.ActionBy))

                    Dim msg As String = String.Empty

                    ' Any other action type leaves msg empty, so the row shows only the user's
                    ' name, the comment and the time.
                    Select Case activity.ActionType
                        Case "SubmitForApproval"
                            msg = ChangeLanguageForText("submitted task for approval")
                        Case "Approve"
                            msg = ChangeLanguageForText("approved and closed task")
                        Case "Reject"
                            msg = ChangeLanguageForText("rejected the task and reopened it")
                    End Select

                    ' Items start hidden; the title's toggleActivities handler is the only control
                    ' shown here for them.
                    .Append("<li class='activity-item' style='display:none;'>")
                    .Append("<div class='activity-icon status'></div>")

                    .Append("<div class='activity-content'>")
                    .Append("<div class='activity-text'>")
                    ' The user's name and the comment are HTML-encoded, but msg is inserted as-is
                    ' from ChangeLanguageForText.
                    .AppendFormat("<b>{0}</b> {1}", System.Web.HttpUtility.HtmlEncode(If(actBy IsNot Nothing, actBy.Name, String.Empty)), msg)
                    .Append("</div>")

                    If Not String.IsNullOrEmpty(activity.Comment) Then
                        .Append("<div class='activity-comment'>")
                        .Append(System.Web.HttpUtility.HtmlEncode(activity.Comment))
                        .Append("</div>")
                    End If

                    ' ActionOn is converted to a DateTime and shifted to local time before
                    ' formatting.
                    .AppendFormat("<div class='activity-time'>{0}</div>", ToFullDateTimeFormat2(ToDateTime(activity.ActionOn).ToLocalTime()))
                    .Append("</div>") ' end content
                    .Append("</li>")
                Next

                .Append("</ul>")
                .Append("</div>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub LoadLeaveDetails()
        Try


            Dim needLeaveUserSettings As Boolean
            ' Leave settings are read from local storage under a per-server key. They are
            ' requested from the server when absent, or when the event's leave type (TaskStatusID)
            ' is not among the stored LeaveTypes. For example, TaskStatusID 3 with stored IDs {1,
            ' 2} triggers a request.
            Dim uLeaveSettingsStr = (New OTSettings()).GetSettingValue(OTDB, TaskActions.GetCalendarUserSettingsKey(_remoteServerID))

            If String.IsNullOrEmpty(uLeaveSettingsStr) Then
                needLeaveUserSettings = True
            Else
                ULeaveSettings = ToClassObject(Of UserLeaveSettings)(uLeaveSettingsStr)
                If _eventArg IsNot Nothing Then
                    Dim lp = (From l In ULeaveSettings.LeaveTypes Where l.Id = _eventArg.TaskStatusID).Count
                    If lp = 0 Then
                        needLeaveUserSettings = True
                    End If
                End If
            End If

            If needLeaveUserSettings Then
                ' After a request, rendering continues only when OnLeaveUserSettings receives the
                ' reply.
                ReminderActions.RequestLeaveUserSettings(_remoteServerID, False)
            Else

                LoadLeaveDetailsAfterUserSettings()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLeaveUserSettings(ByVal leaveSettings As UserLeaveSettings, ByVal needRefresh As Boolean, ByVal remoteServerID As Long)
        Try
            ' Replies for another server, or arriving before the form is created or after it is
            ' disposed, are dropped. The settings are stored before the UI-thread render is
            ' queued.
            If Not Me.Created OrElse Me.IsDisposed OrElse remoteServerID <> _remoteServerID Then Exit Sub
            ULeaveSettings = leaveSettings
            Me.BeginInvoke(Sub()
                               LoadLeaveDetailsAfterUserSettings()
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub LoadLeaveDetailsAfterUserSettings()
        Try
            Dim sba As New StringBuilder()

            Dim greenIconSrc = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_fill, "thumbs_up_fill.png", True)
            Dim redIconSrc = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down_fill, "thumbs_down_fill.png", True)
            Dim rejectIconSrc = HtmlHelper.EmbedImageToSourcePath(My.Resources.block_red, "block_red.png", True)

            ' Leave types become "id^name" pairs joined by ";". For example, (1, Sick) and (2,
            ' Annual) give "1^Sick;2^Annual", because the trailing ";" is removed.
            For Each l In ULeaveSettings.LeaveTypes
                sba.AppendFormat("{0}^{1};", l.Id, l.Name)
            Next

            If sba.Length > 0 Then
                sba.Remove(sba.Length - 1, 1)
            End If
            webMeeting.Document.InvokeScript("setleavetypeoptions", {sba.ToString})

            If _eventArg IsNot Nothing Then
                If _reminderType = ModRemind.ReminderType.Leave Then
                    ' The leave options are preselected only while the leave is 0% complete and is
                    ' either new or created by the current user. An existing leave in that state
                    ' also gets the event display, and then the method returns. All other leaves
                    ' go straight to the event display below.
                    If _eventArg.PercentageComplete = 0 AndAlso (_serverMeetingID = 0 OrElse _eventArg.CreatedBy = UserServices.GetCurrentUserID()) Then
                        Dim fStart As Short
                        Dim fEnd As Short
                        Dim moreThanOneDay As Boolean
                        Select Case _eventArg.Duration
                            ' A PERMISSION duration leaves both half-day flags at 0 and
                            ' moreThanOneDay False.
                            Case LeaveDuration.PERMISSION
                            Case LeaveDuration.Leave
                                ' Year 1900 marks an unset date. Copying the other date makes a
                                ' single given date count as a one-day leave.
                                If _eventArg.StartDate.Year = 1900 Then
                                    _eventArg.StartDate = _eventArg.FinishDate
                                End If

                                If _eventArg.FinishDate.Year = 1900 Then
                                    _eventArg.FinishDate = _eventArg.StartDate
                                End If

                                ' On a single day, a start hour of 0 means a full day. A start at
                                ' the Morning hour sets fStart, and any other non-zero start hour
                                ' sets fEnd.
                                If DateTime.Compare(_eventArg.StartDate.Date, _eventArg.FinishDate.Date) = 0 Then 'one day
                                    If _eventArg.StartDate.Hour > 0 Then
                                        If _eventArg.StartDate.Hour = LeaveDayTime.Morning Then
                                            fStart = 1
                                        Else
                                            fEnd = 1
                                        End If
                                    End If

                                Else 'more than a day
                                    moreThanOneDay = True

                                    ' Over several days, a start at the Afternoon hour sets fStart
                                    ' and a finish at the Morning hour sets fEnd. For example,
                                    ' starting one afternoon and finishing two mornings later
                                    ' gives moreThanOneDay True, fStart 1 and fEnd 1.
                                    If _eventArg.StartDate.Hour > 0 AndAlso _eventArg.StartDate.Hour = LeaveDayTime.Afternoon Then
                                        fStart = 1
                                    End If

                                    If _eventArg.FinishDate.Hour > 0 AndAlso _eventArg.FinishDate.Hour = LeaveDayTime.Morning Then
                                        fEnd = 1
                                    End If
                                End If

                        End Select

                        webMeeting.Document.InvokeScript("selectleaveoptions", {_eventArg.TaskStatusID, _eventArg.Duration, fStart, fEnd, CBit(moreThanOneDay)})

                        If _serverMeetingID > 0 Then
                            ShowEventDisplay(True, "", "")
                        End If


                        Exit Sub
                    End If

                    ShowEventDisplay(True, "", "")
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one caption and value row. The id attribute is added only for a non-empty valueID;
    ''' for example, "evDate" gives " id='evDate'". The caption and valueHtml are inserted
    ''' unencoded, so callers pass ready-made markup.
    ''' </summary>
    Private Function DisplayRow(iconClass As String, caption As String, valueHtml As String, Optional ByVal valueID As String = "", Optional ByVal valueClass As String = "") As String
        Dim vid = String.Empty
        If Not String.IsNullOrEmpty(valueID) Then
            vid = String.Format(" id='{0}'", valueID)
        End If
        Return String.Format("<div class='ev-row {0}'><span class='ev-cap'>{1}</span><div class='ev-val {4}'{3}>{2}</div></div>", iconClass, caption, valueHtml, vid, valueClass)
    End Function

End Class
