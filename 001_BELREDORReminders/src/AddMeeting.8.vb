Imports System.Text
Imports System.IO
Imports BELREDOR.User
Imports BELREDOR.Plugin
Imports BELREDOR.Common

Partial Public Class AddMeeting
    Inherits Plugin.Details
#Region "Variables"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Runs only for OT tasks when an OT user is configured. It asks the sync task for the
    ''' project's users, then loads this meeting's stored task record to find who created it. It
    ''' looks up the creator's name among those users and pushes the "created by" HTML into the page
    ''' through the selcreatedby_task script.
    ''' </summary>
    Public Sub SetProjectUsers()
        Try
            If Not IsOTTask() OrElse ModRemind.OT_USER_ID = 0 Then Exit Sub
            Dim tm As ITaskSync = TaskActions.GetOTSyncTask(ModRemind.PHost, ModRemind.PLUGIN_ID, ModRemind.OT_URL, ModRemind.OT_TOKEN, ModRemind.OT_USER_ID)
            If tm IsNot Nothing Then
                ' _projectUsers is replaced only when a sync task is returned; otherwise it keeps
                ' whatever value it held before.
                _projectUsers = tm.SyncProjectUsersWithServer(ProjectID, "")
            End If
            ' Stops if there are no users, if the meeting has no server ID yet (0 means not
            ' saved), or if the form was closed while the sync ran.
            If _projectUsers Is Nothing OrElse _serverMeetingID = 0 OrElse Me.IsDisposed Then Exit Sub

            Dim ot As OTProjectTaskArgs = CType(New OTProjectTask().GetProjectTask(ModRemind.OTDB, _serverMeetingID, _source, 0), OTProjectTaskArgs)

            Dim createdByID As Long = ot.CreatedBy
            ' A creator ID of 0 means no creator is recorded, so the "created by" line is left
            ' untouched.
            If createdByID = 0 Then Exit Sub
            ' FirstOrDefault yields Nothing when the creator is not among the project users, and
            ' that Nothing is still passed on to GetCreatedByHtml.
            Dim createdBy As String = _projectUsers.Where(Function(u) u.assignee_id = createdByID).Select(Function(u) u.assignee_name).FirstOrDefault()

            Dim createdByH As String = GetCreatedByHtml(createdBy, ot.CreatedDate)

            ' BeginInvoke queues the script call on the form's UI thread, which the WebBrowser
            ' document requires. The page is updated after this method has already returned.
            Me.BeginInvoke(DirectCast(Sub()
                                          Me.webMeeting.Document.InvokeScript("selcreatedby_task", New String() {createdByH})
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the meeting only when the reloaded batch contains this meeting with the same source
    ''' and the same remote server. For example, with _serverMeetingID 42 and source "ot", a batch
    ''' holding task 42 with source "mt" is ignored.
    ''' </summary>
    Private Sub OnReloadTasks(oTasks As List(Of OTProjectTaskArgs), noNeedSorting As Boolean, remoteServerID As Long)
        Try
            ' Before the form's handle is created, BeginInvoke cannot be used, so early events are
            ' dropped.
            If Not Me.Created Then Exit Sub
            If oTasks.Where(Function(t) t.ServerTaskID = _serverMeetingID AndAlso t.Source = _source).Count = 0 Then Exit Sub
            If _remoteServerID <> remoteServerID Then Exit Sub

            Me.BeginInvoke(DirectCast(Sub()
                                          LoadMeeting()
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the discussion chat for every ID in the batch, not just this meeting, before the
    ''' tasks are removed.
    ''' </summary>
    Private Sub OnBeforeDeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
        Try
            TaskActions.CloseDiscussionChat(ModRemind.PHost, ModRemind.OTDB, taskIDs, source)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnDeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
        Try
            ' Closes this form only if its meeting ID is in the deleted list and the source
            ' matches; remoteServerID is not compared here.
            If taskIDs.Where(Function(t) t = _serverMeetingID).Count = 0 Then Exit Sub
            If source <> _source Then Exit Sub
            Me.BeginInvoke(DirectCast(Sub()
                                          Me.CloseForm(False)
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnDeleteReminders(mID As String)
        Try
            ' A null or empty mID closes any open form. A non-empty mID closes only the form whose
            ' MessageID equals it.
            If Me.IsDisposed OrElse (Not String.IsNullOrEmpty(mID) AndAlso MessageID <> mID) Then Exit Sub
            Me.BeginInvoke(DirectCast(Sub()
                                          Me.CloseForm(False)
                                      End Sub, MethodInvoker))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnAddResponse(success As Boolean, pTaskArg As PostTaskArg, errorMessage As String)
        Try
            ' Status is reported only after Save was pressed. A saved meeting ignores responses
            ' that carry another task ID. A new meeting (ID 0), or a response with no pTaskArg,
            ' accepts any response.
            If Not IsSavePressed OrElse (_serverMeetingID > 0 AndAlso pTaskArg IsNot Nothing AndAlso pTaskArg.taskid <> _serverMeetingID) Then Exit Sub
            Me.BeginInvoke(DirectCast(Sub()
                                          ' IIf evaluates both branches, so both translations are
                                          ' looked up. The status reads like "<MT_TITLE> Sent -
                                          ' Success" or "<MT_TITLE> Sent - Error".
                                          UpdateStatus(String.Format(ChangeLanguageForText("{0} Sent - {1}"), ModRemind.MT_TITLE, IIf(success, ChangeLanguageForText("Success"), ChangeLanguageForText("Error"))))
                                          ' Item counts are refreshed only after a successful
                                          ' send.
                                          If success Then ListItemCounts()
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The label is always updated through BeginInvoke, so this can be called from any thread. Even
    ''' on the UI thread the change is deferred rather than immediate.
    ''' </summary>
    Public Sub UpdateStatus(msg As String)
        Try
            Me.BeginInvoke(DirectCast(Sub()
                                          lblStatus.Text = msg
                                      End Sub, MethodInvoker))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub RequestDeniedUser(ByVal userIDs() As Long, Optional isManager As Boolean = False)
        Try
            userIDs = userIDs.Distinct().ToArray()
            For Each uid In userIDs
                If isManager Then
                    ' For managers, an entry keyed "DENIEDMANAGERUSER_<uid>" is stored before the
                    ' request goes out, so it already exists when the reply arrives.
                    ToDoTask.Add("DENIEDMANAGERUSER_" & uid, New BELREDOR.Packet.protocol.client.Message)
                End If
                ' Each reply is delivered to AddDeniedUser, which adds that user to the page's
                ' follower list.
                PHost.RequestDeniedUser(uid, AddressOf Me.AddDeniedUser, "")
            Next
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddDeniedUser(m As BELREDOR.Packet.protocol.client.Message)
        Try
            If Me.IsDisposed Then Exit Sub
            ' Adds the user to the follower list with status "Deleted" and a final argument of 1.
            ' AddDeniedUserForLeave uses an empty status and 0 instead.
            Me.BeginInvoke(DirectCast(Sub()
                                          Dim createdByH As String = GetCreatedByHtml(m.DeniedUserInfo.Name, 0)
                                          Me.webMeeting.Document.InvokeScript("addfollowertolist", New String() {m.DeniedUserInfo.Name, m.DeniedUserInfo.UserId, UserServices.GetUserPhotoPath(m.DeniedUserInfo), "Deleted", 1})
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddDeniedUserForLeave(uInfo As UserInfo)
        Try
            Dim assignee As Long
            ' The page returns an Object. If it does not parse as a Long, assignee stays 0 and the
            ' method exits on the next line.
            Long.TryParse(Me.webMeeting.Document.InvokeScript("getassignee"), assignee)
            If assignee = 0 Then Exit Sub
            ' For an existing meeting whose selection still equals the saved AssigneeID, there is
            ' nothing new to add.
            If Me.ServerMeetingID > 0 AndAlso _eventArg.AssigneeID = assignee Then Exit Sub

            ' The value read from getassignee is matched against LeaveTypeID, so only notify
            ' groups for that leave type are considered.
            Dim notifyUsers As List(Of NotifyUsersArgs) = ULeaveSettings.NotifyUsers.Where(Function(u) u.LeaveTypeID = assignee).ToList()
            If notifyUsers Is Nothing OrElse notifyUsers.Count = 0 Then Exit Sub

            For Each ng As NotifyUsersArgs In notifyUsers
                Dim groupNames As List(Of String) = New List(Of String)
                ' The lists are created fresh for each group, so whatever ConvertNotifyUsers puts
                ' in them belongs to that group alone.
                Dim groupIDs As List(Of Long) = New List(Of Long)

                ConvertNotifyUsers(ng.Users, groupNames, groupIDs)
                If groupIDs IsNot Nothing AndAlso groupIDs.Count > 0 AndAlso groupIDs.Where(Function(uid) uid = uInfo.UserId).Count > 0 Then
                    ' This call is not wrapped in BeginInvoke, so the method must already be
                    ' running on the UI thread. Only the first matching group adds the user; the
                    ' method then exits.
                    Me.webMeeting.Document.InvokeScript("addfollowertolist", New String() {uInfo.Name, uInfo.UserId, UserServices.GetUserPhotoPath(uInfo, ""), String.Empty, 0})
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_ActivePluginForm(key As String) Handles Me.ActivePluginForm
        ' Activating or deactivating this form tells other listeners which meeting tab is
        ' selected, identified by meeting ID, remote server and reminder type.
        TaskEventHandlers.RaiseSelectTab(ServerMeetingID, _remoteServerID, ReminderType)
    End Sub

    Private Sub TaskDetail_DeactivePluginForm(key As String) Handles Me.DeactivePluginForm
        TaskEventHandlers.RaiseUnselectTab(ServerMeetingID, _remoteServerID, ReminderType)
    End Sub

    Private Sub OnThemeChange()
        Try
            SetBGColor()
            AppendStyleSheet(webMeeting)
            ' SetBGColor and the style sheet are always reapplied, but repaintbody runs only once
            ' a document is loaded.
            If Me.webMeeting.Document IsNot Nothing Then
                Me.webMeeting.Document.InvokeScript("repaintbody")
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Overloads Sub SetBGColor()
        ' Month-view popups get a custom border colour and 2-pixel padding. The other branch does
        ' not reset Padding.
        If _isFromMonthView Then
            IS_CUSTOM_PADDING = True
            MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BORDER_COLOR, POPUP_INACTIVE_BG_COLOR, Modcommon.FromColor(ACTIVE_BG_COLOR2))
            Me.Padding = New Padding(2)
            Exit Sub
        End If
        MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BG_COLOR2, POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    Public Overloads Function OpenAttachment()
        Try
            ' Multiselect lets several files be chosen at once. They are added as new attachments
            ' with remove icons.
            Using ofdMeeting As New OpenFileDialog
                ofdMeeting.Multiselect = True

                If (ofdMeeting.ShowDialog() = DialogResult.OK) Then
                    AddAttachments(ofdMeeting.FileNames, True)
                End If
            End Using
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one list item per file. In display-only mode it returns the HTML without remove icons
    ''' and leaves the page untouched; otherwise it sends the HTML to addattachment. With rootPath
    ''' "C:\a" and name "b.txt", the item points at "C:\a\b.txt". An empty rootPath leaves each name
    ''' unchanged.
    ''' </summary>
    Private Function AddAttachments(attachFiles() As String, Optional isNew As Boolean = False, Optional rootPath As String = "", Optional displayOnly As Boolean = False) As String
        Try
            ' The close image is embedded once and reused for every item in the batch.
            Dim closeImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_w, "close_w.png", True)

            Dim sb As New StringBuilder
            For Each a As String In attachFiles
                sb.Append(GetAttachmentLiHtml(Path.Combine(rootPath, a), closeImg, isNew, Not displayOnly))
            Next

            If displayOnly Then Return sb.ToString()

            Me.webMeeting.Document.InvokeScript("addattachment", New String() {sb.ToString()})
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetAttachmentLiHtml(fileFullPath As String, closeImg As String, Optional isNew As Boolean = False, Optional needCloseImg As Boolean = True) As String
        Try
            ' The path is trimmed first, so the existence check and every attribute see the same
            ' value.
            fileFullPath = fileFullPath.Trim()

            Dim ncStr As String = String.Empty
            ' Existence is checked on the unescaped path, before EscapeSingleQuotes changes it.
            ' Missing files get the "nofile" class.
            If Not IO.File.Exists(fileFullPath) Then
                ncStr = "nofile"
            End If

            fileFullPath = EscapeSingleQuotes(fileFullPath)

            ' The clickable link uses the absolute URI built from the escaped path, while fpath
            ' keeps the escaped plain path.
            Dim filePath As String = ConvertApostrophe(New Uri(fileFullPath, True).AbsoluteUri)

            Dim strA As New StringBuilder
            ' Placeholder mapping: {0} is fpath, {1} is the visible file name, {2} is isnew as a
            ' bit, {3} is fname, {4} is the URI, {5} is the group chat key and {6} is the class.
            strA.AppendFormat("<li class='{6}' fpath='{0}' fname='{3}' isnew='{2}'><span onclick=""window.external.OpenOrDownloadFile('{5}','{4}')"">{1}</span> ", fileFullPath, IO.Path.GetFileName(fileFullPath), CBit(isNew), IO.Path.GetFileName(fileFullPath), filePath, Me.GroupChatKey, ncStr)

            If needCloseImg Then
                strA.AppendFormat("<img src=""{0}"" onclick='javascript: removeattachment(this)' />", closeImg)
            End If
            ' An empty progress span is always present, so every item has a place to show
            ' progress.
            strA.Append("<span class='file-progress'></span>")
            strA.Append("</li>")

            Return strA.ToString()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function CollectFiles() As String
        Try
            Dim sb As New StringBuilder
            ' A Nothing result appends nothing, so an empty string is returned.
            sb.Append(Me.webMeeting.Document.InvokeScript("collectattachments"))

            If sb.Length > 0 Then
                ' Drops the last character of the script's result; an empty result is returned as
                ' is.
                sb.Remove(sb.Length - 1, 1)
            End If
            Return sb.ToString()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub mnuAttachmentOpen_Click(sender As Object, e As EventArgs) Handles mnuAttachmentOpen.Click
        Try
            ' The menu's Tag holds the attachment's full path. Opening requires the file to exist
            ' locally.
            If String.IsNullOrEmpty(mnuAttachment.Tag) OrElse Not IO.File.Exists(mnuAttachment.Tag) Then Exit Sub

            ReminderActions.OpenURL(mnuAttachment.Tag)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuAttachmentOpenFolder_Click(sender As Object, e As EventArgs) Handles mnuAttachmentOpenFolder.Click
        Try
            If String.IsNullOrEmpty(mnuAttachment.Tag) OrElse Not IO.File.Exists(mnuAttachment.Tag) Then Exit Sub

            ReminderActions.OpenURL(Path.GetDirectoryName(mnuAttachment.Tag))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuAttachmentDownload_Click(sender As Object, e As EventArgs) Handles mnuAttachmentDownload.Click
        Try
            If String.IsNullOrEmpty(mnuAttachment.Tag) Then Exit Sub

            ' Download does not require a local copy. Only the file name is sent, together with
            ' the group chat key and remote server.
            EventFileWorker.SendDownloadFileRequest(Me.GroupChatKey, Path.GetFileName(mnuAttachment.Tag), False, _remoteServerID)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the menu keeps its designer text.
            If PHost.LanguageCount() = 0 Then Exit Sub

            mnuAttachmentOpen.Text = ModRemind.ChangeLanguageForText("Open")
            mnuAttachmentOpenFolder.Text = ModRemind.ChangeLanguageForText("Open Folder")
            mnuAttachmentDownload.Text = ModRemind.ChangeLanguageForText("Download")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub DisplayReminderTime()
        Try
            ' Meetings with source "mt" show no reminder here.
            If _source = "mt" Then Exit Sub

            Dim mKey As String = TaskActions.GetReminderKey(_serverMeetingID, _remoteServerID)
            Dim reminder As BELREDOR.OMDB.DTO.Reminder = Me.OMDB.GetReminderByMessageID(mKey)
            Dim reminderTime As Date
            ' A missing or deleted reminder leaves reminderTime at the default Date, which the
            ' overload shows as blank.
            If reminder IsNot Nothing AndAlso reminder.IsDeleted = False Then
                reminderTime = reminder.ReminderTime
            End If
            DisplayReminderTime(reminderTime)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisplayReminderTime(reminderTime As Date)
        Try
            Dim strDate As String = String.Empty
            Dim strTime As String = String.Empty
            ' Years up to 1900 count as "no reminder". A reminder at 00:00 shows only the date,
            ' while one at 09:30 shows both date and time.
            If reminderTime.Year > 1900 Then
                strDate = DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(reminderTime)
                If reminderTime.Hour > 0 OrElse reminderTime.Minute > 0 Then
                    strTime = TaskActions.DisplayRomeTimeFormat(reminderTime)
                End If
            End If

            Me.webMeeting.Document.InvokeScript("displayreminder", New String() {strDate, strTime})
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function IsOTTask() As Boolean
        If _source Is Nothing Then
            ' Writes the empty string back into _source, so the normalisation persists for later
            ' uses of the field.
            _source = String.Empty
        End If
        Return ModRemind.IsOTTask(_source)
    End Function

    Private Function GetActivityHtml(notes As String) As String
        Try
            If String.IsNullOrEmpty(notes) Then Return String.Empty

            ' Notes are deserialized into a list of actions. An empty or unparsable result yields
            ' no activity section.
            Dim activities As List(Of TaskActionArgs) = Plugin.Func.ToClassObject(Of List(Of TaskActionArgs))(notes)

            If activities Is Nothing OrElse activities.Count = 0 Then Return String.Empty

            Dim user As UserInfo
            Dim strAction As String
            Dim sb As New StringBuilder

            With sb
                .Append("<div class='task-activity'>")

                .Append("<div class='activity-title' onclick='toggleActivities()'>")
                .AppendFormat("<span class='activity-title-text'>{0}</span>", ChangeLanguageForText("Activity"))
                ' Every item starts hidden; toggleActivities on the title is what shows them.
                .Append("<span id='activityToggleIcon'>▼</span>")
                .Append("</div>")

                .Append("<ul id='activityList' class='activity-list'>")

                ' Reverse reorders the freshly deserialized list in place, so items appear
                ' opposite to their stored order.
                activities.Reverse()

                For Each a As TaskActionArgs In activities
                    ' Val reads a leading number, so "12abc" gives 12 and non-numeric text gives
                    ' 0. An unknown user shows an empty name.
                    user = UserServices.GetUser(CLng(Val(a.ActionBy)))
                    strAction = String.Empty
                    ' Action types other than the three listed still produce a row, with no action
                    ' text after the name.
                    Select Case a.ActionType
                        Case "SubmitForApproval"
                            strAction = ChangeLanguageForText("submitted task for approval")
                        Case "Approve"
                            strAction = ChangeLanguageForText("approved and closed task")
                        Case "Reject"
                            strAction = ChangeLanguageForText("rejected the task and reopened it")
                    End Select

                    ' Activity Item
                    .Append("<li class='activity-item' style='display:none;'>")

                    ' Icon
                    .Append("<div class='activity-icon status'></div>")

                    ' Content wrapper
                    .Append("<div class='activity-content'>")

                    ' Title line: User + update summary
                    .Append("<div class='activity-text'>")
                    ' The user name and comment are HTML-encoded; the translated action text is
                    ' inserted as is.
                    .AppendFormat("<b>{0}</b> {1}", System.Net.WebUtility.HtmlEncode(If(user IsNot Nothing, user.Name, String.Empty)), strAction)
                    .Append("</div>")

                    ' Comment (optional, if exists)
                    If Not String.IsNullOrEmpty(a.Comment) Then
                        .Append("<div class='activity-comment'>")
                        .Append(System.Net.WebUtility.HtmlEncode(a.Comment))
                        .Append("</div>")
                    End If

                    ' Time
                    .AppendFormat("<div class='activity-time'>{0}</div>", ModRemind.ToFullDateTimeFormat2(ModRemind.ToDateTime(a.ActionOn).ToLocalTime()))

                    .Append("</div>") ' end activity-content
                    .Append("</li>") ' end activity-item
                Next

                .Append("</ul>")
                .Append("</div>")
            End With

            Return sb.ToString()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub LoadLeaveDetails()
        Try
            ' Leave settings are cached in the OT database under a key per remote server.
            Dim settingsInDB As String = New OTSettings().GetSettingValue(ModRemind.OTDB, TaskActions.GetCalendarUserSettingsKey(_remoteServerID))

            Dim reload As Boolean

            If String.IsNullOrEmpty(settingsInDB) Then
                reload = True
            Else
                ULeaveSettings = ToClassObject(Of UserLeaveSettings)(settingsInDB)

                ' If the cache lacks the leave type of the current event's TaskStatusID, it is
                ' treated as stale and fetched again.
                If _eventArg IsNot Nothing AndAlso ULeaveSettings.LeaveTypes.Where(Function(l) l.Id = _eventArg.TaskStatusID).Count = 0 Then
                    reload = True
                End If
            End If

            If reload Then
                ' Fresh settings arrive later through OnLeaveUserSettings, which then runs
                ' LoadLeaveDetailsAfterUserSettings.
                ReminderActions.RequestLeaveUserSettings(_remoteServerID, False)
            Else
                LoadLeaveDetailsAfterUserSettings()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnLeaveUserSettings(leaveSettings As UserLeaveSettings, needRefresh As Boolean, remoteServerID As Long)
        Try
            ' Replies for other remote servers, or for a form that is not yet created or already
            ' disposed, are ignored.
            If Not Me.Created OrElse Me.IsDisposed OrElse remoteServerID <> _remoteServerID Then Exit Sub
            ' ULeaveSettings is stored on the calling thread, before the UI-thread load is queued.
            ULeaveSettings = leaveSettings

            Me.BeginInvoke(DirectCast(Sub()
                                          LoadLeaveDetailsAfterUserSettings()
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

End Class
