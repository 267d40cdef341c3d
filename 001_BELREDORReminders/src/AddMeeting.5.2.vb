' Loads a saved meeting or task into the form's embedded web page, driving the page only through
' its script functions. LoadMeeting sets the form's project and chat-key state from the argument,
' clears and refills the project header, and sends the formatted dates, repeat settings and text
' fields in one "assigntaskvalues" call. It then splits the stored task users by their Type code
' and adds each kind through repeated "addfollowertolist" calls, followed by attachments and the
' assignee. Last it works out edit permission, which may clear _isDirectEdit, and picks the edit
' form or the read-only display. FocusEventName and SetReminderTitle are single script calls that
' log any failure instead of raising it.
Imports System.IO
Imports DDay.iCal
Imports Newtonsoft.Json
Imports BELREDOR.Common.Func
Imports BELREDOR.Leave.Admin
Imports BELREDOR.OMDB.ModMain
Imports BELREDOR.OMDB.ModParam
Imports BELREDOR.Packet.Audio
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.User.UserServices
Imports OMLite.Leave

Partial Public Class AddMeeting
    Inherits Details

#Region "Properties"

#End Region

#Region "Functions"

    Private Sub LoadMeeting(ByVal pTaskArg As OTProjectTaskArgs)
        Try
            Dim mPTask As New OTProjectTask()
            Dim mProjObj As New OTProject()
            Dim mPTaskUsersObj As New OTProjectTaskUsers()
            Dim mUserObj As UserInfo
            Dim hasTimeZone As Boolean
            Dim evName As String
            Dim evTime As String
            Dim userIdList As New List(Of Long)
            Dim ccUserList As New List(Of Long)
            Dim followerList(-1) As String
            Dim departmentList(-1) As String
            Dim mProject As OTProjectArgs
            Dim mTaskUsers As List(Of OTProjectTaskUserArgs)
            Dim otFollowerList As List(Of OTProjectTaskUserArgs) = Nothing
            Dim mCreatedByName As String
            Dim modFlag As String = String.Empty
            Dim userID As Long = GetCurrentUserID
            Dim startDateVal As String
            Dim startTimeVal As String
            Dim finishDateVal As String
            Dim finishTimeVal As String
            Dim createdBy As String
            ' Workflow handling, which sets the bcc flag per follower and hides the current user,
            ' applies only to Leave reminders.
            Dim isWorkFlow As Boolean = (_reminderType = ModRemind.ReminderType.Leave)
            Dim repeatDay As Short
            Dim repeatMinutes As Short
            Dim repeatType As Short
            Dim bcc As Short

            Me.ProjectName = String.Empty
            Me._eventArg = pTaskArg
            Me.GroupChatKey = pTaskArg.GroupChatKey

            ' The header is blanked first so a task without a project, or with a project that no
            ' longer loads, shows no leftover header.
            webMeeting.Document.InvokeScript("setprojectheader", (New String() {String.Empty, String.Empty, String.Empty}))

            If pTaskArg.ProjectID > 0 Then
                mProject = mProjObj.GetProject(OTDB, pTaskArg.Source, pTaskArg.ProjectID, Me._remoteServerID)

                If mProject IsNot Nothing Then
                    Me.ProjectName = mProject.ProjectName
                    ' The Boolean from SetProjectHeader becomes hasTimeZone; when it is True the
                    ' permission check further down is skipped and the event stays directly
                    ' modifiable.
                    hasTimeZone = SetProjectHeader(evName, evTime)
                End If
            End If

            Me.ProjectID = pTaskArg.ProjectID
            ' Task users are looked up by the form's _serverMeetingID, not by any id carried on
            ' pTaskArg.
            mTaskUsers = mPTaskUsersObj.GetProjectTaskUsers(OTDB, New Long() {Me._serverMeetingID}, Me._source, Me._remoteServerID)

            startDateVal = String.Empty
            finishDateVal = String.Empty
            startTimeVal = String.Empty
            finishTimeVal = String.Empty

            ' A year of 1900 or earlier counts as no date, so DateTime.MinValue (year 1) leaves
            ' both the date and time strings empty.
            If pTaskArg.StartDate.Year > 1900 Then
                startDateVal = DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(pTaskArg.StartDate)

                ' A time is shown only when the value is not exactly midnight: 09:30 yields a
                ' formatted time, while 00:00 leaves the time box empty.
                If pTaskArg.StartDate.Hour > 0 OrElse pTaskArg.StartDate.Minute > 0 Then
                    startTimeVal = TaskActions.DisplayRomeTimeFormat(pTaskArg.StartDate)
                End If
            End If

            If pTaskArg.FinishDate.Year > 1900 Then
                finishDateVal = DATE_CONVERTOR.DisplayRomeDateOnlyFormatFromGregorian(pTaskArg.FinishDate)

                If pTaskArg.FinishDate.Hour > 0 OrElse pTaskArg.FinishDate.Minute > 0 Then
                    finishTimeVal = TaskActions.DisplayRomeTimeFormat(pTaskArg.FinishDate)
                End If
            End If

            createdBy = String.Empty

            ' CBit of a non-empty Repeat gives the repeat flag; Val reads the leading number, so
            ' "15" gives 15, "15x" gives 15 and "x" gives 0. A number too large for a Short throws
            ' and ends up in the Catch below.
            repeatDay = CBit(Not String.IsNullOrEmpty(pTaskArg.Repeat))
            repeatMinutes = Val(pTaskArg.Repeat)
            ' Duration is sent twice to the page, once as the repeat type and once as the
            ' duration.
            repeatType = pTaskArg.Duration
            bcc = 0

            ' The results are written back onto pTaskArg, so every later use of these three fields
            ' in this method sees the processed text.
            pTaskArg.TaskName = ReminderActions.ReplaceHtmlTags(pTaskArg.TaskName)
            pTaskArg.Description = ReminderActions.ReplaceHtmlTags(pTaskArg.Description)
            pTaskArg.NotifyMessage = ReminderActions.ReplaceHtmlTags(pTaskArg.NotifyMessage)

            ' The creator line is built only for sources that are not OT tasks. Remote events use
            ' the name carried on the argument, and local events look up the creator's user
            ' record.
            If Not ModRemind.IsOTTask(pTaskArg.Source) Then
                If Me._remoteServerID > 0 Then
                    mCreatedByName = pTaskArg.CreatedByName
                Else
                    mUserObj = GetUser(pTaskArg.CreatedBy)
                    If mUserObj IsNot Nothing Then
                        mCreatedByName = mUserObj.Name
                    End If
                End If

                ' A meeting with no server id shows no creator, whatever name was found.
                If Me._serverMeetingID = 0 Then
                    mCreatedByName = String.Empty
                End If

                If Not String.IsNullOrEmpty(mCreatedByName) Then
                    createdBy = GetCreatedByHtml(mCreatedByName, pTaskArg.CreatedDate)
                End If
            End If

            LoadLeaveDetails()

            ' The array order must match the parameter order of the page's assigntaskvalues
            ' function; numeric and Boolean values are converted to strings when the array is
            ' built.
            webMeeting.Document.InvokeScript("assigntaskvalues", (New String() {ConvertSourceToType(pTaskArg.Source), pTaskArg.TaskName, startDateVal, startTimeVal,
                                                                        finishDateVal, finishTimeVal, pTaskArg.TaskStatusID, pTaskArg.PercentageComplete,
                                                                        pTaskArg.TaskPriority, Me.ProjectName, createdBy, pTaskArg.Description, repeatDay, repeatMinutes,
                                                                        repeatType, pTaskArg.Duration, pTaskArg.NotifyMessage, CBit(pTaskArg.IsWorkflow)}))

            If mTaskUsers IsNot Nothing AndAlso mTaskUsers.Count > 0 Then
                ' Task users are sorted by Type: an empty type with a positive id goes to the user
                ' list, "M" with a positive id to the cc list, and "C" and "D" keys to the
                ' follower and department lists. "OT" records are kept whole, and any other type
                ' is ignored.
                userIdList = mTaskUsers.Where(Function(tu) tu.UserID > 0 AndAlso String.IsNullOrEmpty(tu.Type)).Select(Function(tu) tu.UserID).ToList
                ccUserList = mTaskUsers.Where(Function(tu) tu.UserID > 0 AndAlso tu.Type = "M").Select(Function(tu) tu.UserID).ToList
                followerList = mTaskUsers.Where(Function(tu) tu.Type = "C").Select(Function(tu) tu.Key).ToArray
                departmentList = mTaskUsers.Where(Function(tu) tu.Type = "D").Select(Function(tu) tu.Key).ToArray

                otFollowerList = mTaskUsers.Where(Function(tu) tu.Type = "OT").Select(Function(tu) tu).ToList
            End If

            If followerList IsNot Nothing AndAlso followerList.Count > 0 Then
                Dim chatRoomList As List(Of ChatRoomInfo) = UserServices.GetChatRooms
                ' Chat rooms are shown only when they are not deleted, are not channels, and their
                ' key is among the "C" keys.
                chatRoomList = chatRoomList.Where(Function(cr) cr.IsDeletedUser = False AndAlso cr.GroupType <> ChatRoomInfo.ChatRoomType.Channel AndAlso
                                                  followerList.Contains(cr.ChatRoomKey)).ToList

                For Each chatRoom As ChatRoomInfo In chatRoomList
                    webMeeting.Document.InvokeScript("addfollowertolist", New String() {chatRoom.ChatRoomName, chatRoom.ChatRoomKey, chatRoom.PhotoPath,
                                                     "C", 0})
                Next
            End If

            If departmentList IsNot Nothing AndAlso departmentList.Count > 0 Then
                Dim groupList As List(Of GroupInfo) = GetGroupList()
                Dim userGroupPath As String = UserServices.GetDepartmentImagePath

                ' Departments are matched by group name. In workflow mode the bcc flag comes from
                ' IsDefaultNotifyUser with user id 0 and the group name.
                groupList = groupList.Where(Function(g) g.IsDeletedUser = False AndAlso departmentList.Contains(g.Groupname)).ToList

                For Each group As GroupInfo In groupList
                    bcc = 0
                    If isWorkFlow Then
                        bcc = CBit(IsDefaultNotifyUser(pTaskArg.AssigneeID, 0, group.Groupname))
                    End If

                    webMeeting.Document.InvokeScript("addfollowertolist", New String() {group.Groupname, group.Groupname, userGroupPath,
                                                     "D", bcc})
                Next
            End If

            If isWorkFlow Then
                ' List.Remove drops only the first occurrence of the current user's id.
                userIdList.Remove(userID) 'remove current user in list
            End If

            If userIdList IsNot Nothing AndAlso userIdList.Count > 0 Then
                ' For a remote server no local user directory is consulted; name, id and photo
                ' come from the task-user record whose UserID matches.
                If _remoteServerID > 0 Then
                    For Each uID As Long In userIdList
                        Dim mUser As OTProjectTaskUserArgs
                        mUser = mTaskUsers.Where(Function(tu) tu.UserID = uID).FirstOrDefault

                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {
                                                         mUser.Key, mUser.UserID, GetUserPhotoPath(Nothing, mUser.Key), String.Empty, 0})
                    Next
                Else
                    Dim userList() As UserInfo

                    ' Locally, only users that exist and are not deleted are shown, so ids with no
                    ' matching user are silently skipped here.
                    userList = (From u In GetAllUsers()
                                Where u.IsDeletedUser = False AndAlso userIdList.Contains(u.UserId)
                                Select u).ToArray

                    If userList IsNot Nothing AndAlso userList.Count > 0 Then
                        For Each user As UserInfo In userList
                            bcc = 0
                            If isWorkFlow Then
                                bcc = CBit(IsDefaultNotifyUser(pTaskArg.AssigneeID, user.UserId, ""))
                            End If

                            webMeeting.Document.InvokeScript("addfollowertolist", New String() {
                                                         user.Name, user.UserId, GetUserPhotoPath(user, ""), String.Empty, bcc})
                        Next
                    End If

                    'get blocked users
                    Dim acfBlockedUsers() As Long

                    ' Ids that IsDeletedUser reports as deleted are passed on together; the False
                    ' argument marks them as assignee-side users, while the cc list below passes
                    ' True.
                    acfBlockedUsers = userIdList.Where(Function(tID) IsDeletedUser(tID)).ToArray

                    If acfBlockedUsers IsNot Nothing AndAlso acfBlockedUsers.Count > 0 Then
                        RequestDeniedUser(acfBlockedUsers, False)
                    End If
                End If
            End If

            If ccUserList IsNot Nothing AndAlso ccUserList.Count > 0 Then
                ' Only positive ids reach ccUserList, so any non-empty cc list sets modFlag to
                ' "M", which is later passed to HavePermissionToEdit.
                If ccUserList.Where(Function(cc) cc > 0).Count > 0 Then
                    modFlag = "M"
                End If

                Dim userList() As UserInfo

                userList = (From u In GetAllUsers()
                            Where u.IsDeletedUser = False AndAlso ccUserList.Contains(u.UserId)
                                Select u).ToArray

                If userList IsNot Nothing AndAlso userList.Count > 0 Then
                    For Each user As UserInfo In userList
                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {
                                                         user.Name, user.UserId, GetUserPhotoPath(user, ""), "M", 0})
                    Next
                End If

                'get blocked users
                Dim acfBlockedUsers() As Long

                acfBlockedUsers = ccUserList.Where(Function(tID) IsDeletedUser(tID)).ToArray

                If acfBlockedUsers IsNot Nothing AndAlso acfBlockedUsers.Count > 0 Then
                    RequestDeniedUser(acfBlockedUsers, True)
                End If
            End If

            If otFollowerList IsNot Nothing AndAlso otFollowerList.Count > 0 Then
                For Each tu As OTProjectTaskUserArgs In otFollowerList
                    webMeeting.Document.InvokeScript("addfollowertolist", New String() {
                                                     tu.Key, tu.UserID, GetUserPhotoPath(Nothing, tu.Key), "OT", 0})
                Next
            End If

            If Not String.IsNullOrEmpty(pTaskArg.AttachmentFiles) Then
                ' Attachment names are separated by semicolons with empty entries dropped, so
                ' "a.pdf;;b.doc;" gives two files, looked up in a folder under CALENDAR_PATH named
                ' by the chat key.
                Dim fileList() As String = pTaskArg.AttachmentFiles.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

                AddAttachments(fileList, False, Path.Combine(ModRemind.CALENDAR_PATH, pTaskArg.GroupChatKey), False)
            End If

            SetAssignee(pTaskArg.AssigneeID, pTaskArg.AssigneeName, pTaskArg.Source)
            FocusEventName()

            ' With a time zone present the event stays modifiable; otherwise the permission result
            ' both drives the page's save button and decides directModify.
            Dim directModify As Boolean = Not hasTimeZone
            If Not hasTimeZone Then
                Dim havePermission As Boolean
                havePermission = ReminderActions.HavePermissionToEdit(pTaskArg.AssigneeID, pTaskArg.CreatedBy, pTaskArg.Source, pTaskArg.PercentageComplete, modFlag, 0, pTaskArg.StatusType, pTaskArg.ModifiedBy, pTaskArg.AssigneeID, pTaskArg.IsApprovalRequested)
                webMeeting.Document.InvokeScript("togglesave", New String() {CBit(havePermission)})
                directModify = havePermission
            End If

            ' This step can only clear _isDirectEdit, never set it, so a prior False stays False.
            If Not directModify Then
                Me._isDirectEdit = False
            End If

            DisplayReminderTime()

            If IsRemoteServerSingleUserEvent Then
                webMeeting.Document.InvokeScript("disabledeleteassigneefollowers")
            End If

            ' Outside month view, a direct edit shows the edit form and returns before
            ' ShowEventDisplay and ResetFormHeight. A Leave reminder without direct edit returns
            ' without showing either view, and every other case falls through to the read-only
            ' display.
            If Not _isFromMonthView Then
                Dim isShowUpdateButton As Boolean = False

                If Me._isDirectEdit Then
                    isShowUpdateButton = True
                End If

                If Not isShowUpdateButton Then
                    Select Case _reminderType
                        Case ModRemind.ReminderType.Leave
                            Return
                    End Select
                End If

                If isShowUpdateButton Then
                    webMeeting.Document.InvokeScript("toggleeventdisplay", (New String() {"0"}))
                    SetHeaderTitle()

                    Return
                End If
            End If

            ShowEventDisplay(directModify, evName, evTime)

            ResetFormHeight()
        Catch ex As Exception
            ' Any failure is logged and the remaining steps are skipped, so the page may be left
            ' partly filled.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts keyboard focus on the task name field by calling the page's tasknamefocus function;
    ''' errors are logged, not raised.
    ''' </summary>
    Public Sub FocusEventName()
        Try
            webMeeting.Document.InvokeScript("tasknamefocus")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' msg is untyped and is converted to a string when the argument array is built before it
    ''' reaches the page's setremindertitle function.
    ''' </summary>
    Public Sub SetReminderTitle(ByVal msg)
        Try
            webMeeting.Document.InvokeScript("setremindertitle", New String() {msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
