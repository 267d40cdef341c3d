Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports BELREDOR.User

''' <summary>
''' window.external of the task list, task detail and submit-for-approval pages: the methods their scripts call.
''' Script passes every argument as text; a function answers the page with text ("1"/"0" for yes/no).
''' Each instance serves the one window it was made with.
''' </summary>
<ComVisible(True), PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class TaskScriptHelper
    Private ReadOnly _taskList As TaskList
    Private ReadOnly _taskDetail As TaskDetail
    Private ReadOnly _approval As TaskSubmitForApproval

    Public Sub New(list As TaskList)
        _taskList = list
    End Sub
    Public Sub New(detail As TaskDetail)
        _taskDetail = detail
    End Sub
    Public Sub New(approval As TaskSubmitForApproval)
        _approval = approval
    End Sub

#Region "Task list"
    Public Sub ChangeTaskType(mode As String, key As String, searchVal As String)
        Try
            _taskList.ChangeTaskType(mode, key, searchVal)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SearchTask(searchVal As String)
        Try
            _taskList.SearchTask(searchVal)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub LoadTaskChatRoom(searchVal As String, key As String, mode As String)
        ChangeTaskType(mode, key, searchVal)
    End Sub

    Public Sub SearchTaskUserGroup(searchVal As String, key As String, mode As String)
        ChangeTaskType(mode, key, searchVal)
    End Sub

    ''' <summary>"@name" in the search box: the users whose name holds the text, to pick a user's tasks.</summary>
    Public Sub SearchTaskUser(searchVal As String, exclude As String)
        ListUsers(_taskList.webTask, "clearuserlist", "addsearchusertolist", searchVal, exclude, False, True)
    End Sub

    ''' <summary>"#name" in the search box: the chat rooms whose name holds the text.</summary>
    Public Sub SearchTaskChatRoom(searchVal As String, exclude As String)
        ListUsers(_taskList.webTask, "clearuserlist", "addsearchusertolist", searchVal, exclude, True, True)
    End Sub

    Public Sub OpenTask(taskID As String, source As String, remoteServerID As String)
        Try
            _taskList.OpenTask(CLng(Val(taskID)), source, CLng(Val(remoteServerID)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function HavePermissionToEdit(taskID As String, source As String, remoteServerID As String) As String
        Try
            Dim task = New OTProjectTask().GetProjectTask(OTDB, CLng(Val(taskID)), source, CLng(Val(remoteServerID)))
            If task IsNot Nothing AndAlso _taskList.HavePermissionToEdit(task.AssigneeID, task.CreatedBy) Then Return "1"
        Catch ex As Exception
            LogData(ex)
        End Try
        Return "0"
    End Function

    Public Function GetCurUserID() As String
        Return CStr(UserServices.GetCurrentUserID())
    End Function

    Public Sub OpenTaskSubmitApprovalForm(taskID As String, source As String, remoteServerID As String)
        Try
            _taskList.AddTaskSubmitApproval(CLng(Val(taskID)), source, CLng(Val(remoteServerID)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>status is "C" (close) or "O" (open). "1" once the change is stored and sent, "0" when not signed in or it failed.</summary>
    Public Function UpdateTaskStatus(taskID As String, source As String, status As String, remoteServerID As String) As String
        Try
            If Not PLUGIN_HOST.IsAuthenticated() Then Return "0"
            If Actions.UpdateTaskStatus(CLng(Val(taskID)), source, status, CLng(Val(remoteServerID))) IsNot Nothing Then Return "1"
        Catch ex As Exception
            LogData(ex)
        End Try
        Return "0"
    End Function

    ''' <summary>Approve or Reject from the task list's approval icons.</summary>
    Public Sub UpdateTaskSubmitApproval(taskID As String, source As String, remoteServerID As String, actionType As String)
        Try
            Actions.SaveTaskSubmitApproval(CLng(Val(taskID)), source, CLng(Val(remoteServerID)), actionType, String.Empty)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The order after a drag, as the page sends it ("taskid:order,..."), to the server.</summary>
    Public Sub UpdateTaskSortOrder(taskIDSortOrder As String)
        Try
            I_SYNC_TASK.UpdateTaskSortOrder(New PutTaskSortOrderArg With {.userid = UserServices.GetCurrentUserID(), .source = String.Empty, .arg1 = taskIDSortOrder})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RefreshTask()
        Try
            _taskList.OnRefreshTasks()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowContextMenu()
        _taskList.ShowContextMenu()
    End Sub

    Public Sub ShowMoreTask()
        _taskList.ShowMoreTask()
    End Sub

    Public Sub OpenTaskBoard()
        _taskList.OpenTaskBoard()
    End Sub

    Public Sub OpenWorkflow()
        Actions.OpenWorkflow()
    End Sub

    Public Sub Login(userName As String, password As String)
        Try
            Actions.SaveOTLoginName(userName)
            I_SYNC_TASK.Login(New LoginRequestArg With {.userid = UserServices.GetCurrentUserID(), .username = userName, .password = password})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OTSignout()
        Actions.OTSignout()
    End Sub

    Public Sub OTRefresh()
        Actions.OTRefresh()
    End Sub

    Public Sub DebugPrint(message As String)
        LogData(New Exception(message))
    End Sub
#End Region

#Region "Task detail"
    ''' <summary>
    ''' Saves the task of the detail page: sends it to the server (which answers through the add response),
    ''' keeping what the page does not show (project, attachments, repeat ...) from the stored task.
    ''' </summary>
    Public Sub AddTask(taskName As String, startDate As String, startTime As String, endDate As String, endTime As String,
                       sAssigneeID As String, followers As String, taskStatusID As String, percentage As String, priority As String,
                       projectName As String, description As String, isClosed As String, assigneeName As String, reminderTime As String)
        Try
            Dim currentUserID As Long = UserServices.GetCurrentUserID()
            Dim assigneeID As Long
            Long.TryParse(sAssigneeID, assigneeID)
            If followers Is Nothing Then followers = String.Empty
            ' No assignee: the task is the current user's, unless it is given to a chat room.
            If assigneeID = 0 AndAlso Not followers.Contains("||C") Then
                assigneeID = currentUserID
                assigneeName = UserServices.GetCurrentUserDisplayName()
            End If
            Dim task = If(_taskDetail.ServerTaskID > 0, New OTProjectTask().GetProjectTask(OTDB, _taskDetail.ServerTaskID, _taskDetail.Source), Nothing)
            If task Is Nothing Then task = New OTProjectTaskArgs With {.Source = _taskDetail.Source, .GroupChatKey = TaskActions.CreateGroupChatKey(_taskDetail.Source)}
            Dim errorMessage As String = String.Empty
            I_SYNC_TASK.AddTask(OTDB, currentUserID, _taskDetail.ServerTaskID, task.Source, Left(If(taskName, String.Empty), 250),
                                TaskActions.UTCFormatDate(ToDate(startDate, startTime)), TaskActions.UTCFormatDate(ToDate(endDate, endTime)),
                                CLng(Val(taskStatusID)), assigneeID, followers, task.ProjectID, If(projectName, String.Empty),
                                CShort(Val(percentage)), CShort(Val(priority)), If(description, String.Empty),
                                CShort(If(isClosed = "1" OrElse String.Equals(isClosed, "true", StringComparison.OrdinalIgnoreCase), 1, 0)), errorMessage,
                                assigneeName, task.GroupChatKey, task.AttachmentFiles, task.Repeat, task.Duration,
                                TaskActions.UTCFormatDate(ToDate(reminderTime, String.Empty)), String.Empty, task.RemoteServerID, task.CreatedBy,
                                task.NotifyMessage, String.Empty)
            If Not String.IsNullOrEmpty(errorMessage) Then _taskDetail.UpdateStatus(errorMessage)
        Catch ex As Exception
            LogData(ex)
            _taskDetail.UpdateStatus(ex.Message)
        End Try
    End Sub

    Public Sub SearchAssigneeUser(searchVal As String, exclude As String, projectName As String)
        ListUsers(_taskDetail.webTask, "clearassigneeuserlist", "addassigneesearchusertolist", searchVal, exclude, False, False)
    End Sub

    Public Sub SearchFollowerUser(searchVal As String, exclude As String, projectName As String)
        ListUsers(_taskDetail.webTask, "clearfolloweruserlist", "addfollowersearchusertolist", searchVal, exclude, True, False)
    End Sub

    ''' <summary>Inline completion: the first user whose name starts with the text, as "id||name||photo||".</summary>
    Public Function SearchUser(searchVal As String, type As String, exclude As String, projectName As String) As String
        Try
            If String.IsNullOrEmpty(searchVal) Then Return String.Empty
            Dim skip = Excluded(exclude)
            Dim u = UserServices.GetUserList().Where(Function(x) x.Name.StartsWith(searchVal, StringComparison.CurrentCultureIgnoreCase) AndAlso Not skip.Contains(CStr(x.UserId))).FirstOrDefault()
            If u IsNot Nothing Then Return String.Format("{0}||{1}||{2}||", u.UserId, u.Name, UserServices.GetUserPhotoPath(u, ""))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    Public Sub SetReminderTime(minutes As String)
        Try
            _taskDetail.webTask.Document.InvokeScript("setremindervalue", New Object() {DateFormat(Now.AddMinutes(Val(minutes)), True)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SaveReminder(value As String, taskName As String)
        ' The page keeps the reminder time and sends it with AddTask.
    End Sub

    ''' <summary>Marks the task's reminder deleted.</summary>
    Public Sub DeleteReminder()
        Try
            Dim rp As New OMRepository(OM_DB_PATH)
            Dim rd = rp.GetReminderByModuleID("TR", _taskDetail.ServerTaskID)
            If rd Is Nothing Then rd = rp.GetReminderByMessageID(GetReminderKey(_taskDetail.ServerTaskID))
            If rd Is Nothing Then Return
            rd.IsDeleted = True
            rp.UpdateReminder(UserServices.GetCurrentUserID(), rd.Key, rd)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetCurrentDate() As String
        Return DateFormat(Today, False)
    End Function

    ''' <summary>The start date moved from oldStart to start: the due date moves as far, and is never before the start.</summary>
    Public Function GetBigDate(start As String, finish As String, oldStart As String) As String
        Dim s = ToDate(start, ""), f = ToDate(finish, ""), o = ToDate(oldStart, "")
        If o.Year > 1900 Then f = f.AddDays((s - o).TotalDays)
        Return DateFormat(If(f < s, s, f), False)
    End Function

    ''' <summary>The due date moved: the start is never after it.</summary>
    Public Function GetSmallDate(start As String, finish As String) As String
        Dim s = ToDate(start, ""), f = ToDate(finish, "")
        Return DateFormat(If(s > f, f, s), False)
    End Function

    ''' <summary>The start time changed: a due time not after it becomes an hour later ("date||time", date empty when it stays).</summary>
    Public Function ValidateEndTime(start As String, finish As String, startTime As String, finishTime As String, oldStartTime As String) As String
        Dim s = ToDate(start, startTime), f = ToDate(finish, finishTime)
        If f > s Then Return "||" & finishTime
        Dim n = s.AddHours(1)
        Return If(n.Date = f.Date, "", DateFormat(n, False)) & "||" & n.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
    End Function

    ''' <summary>The due time changed on the start day: a start not before it becomes an hour earlier.</summary>
    Public Function ValidateStartTime(finish As String, startTime As String, finishTime As String) As String
        Dim s = ToDate(finish, startTime), f = ToDate(finish, finishTime)
        If s < f Then Return "||" & startTime
        Dim n = f.AddHours(-1)
        Return If(n.Date = s.Date, "", DateFormat(n, False)) & "||" & n.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
    End Function

    Public Sub CloseMe()
        _taskDetail.CloseForm()
    End Sub
#End Region

#Region "Submit for approval"
    Public Sub SaveTaskSubmitApproval(comments As String)
        Try
            Actions.SaveTaskSubmitApproval(_approval.TaskID, _approval.Source, _approval.RemoteServerID, "SubmitForApproval", comments)
            _approval.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseTaskSubmitApproval()
        _approval.Close()
    End Sub
#End Region

    ''' <summary>The ids and room keys of a page's chosen people ("12||,room||C" or "12,15").</summary>
    Private Shared Function Excluded(exclude As String) As List(Of String)
        Return If(exclude, String.Empty).Split(","c).Select(Function(x) x.Split("|"c)(0)).ToList()
    End Function

    ''' <summary>
    ''' Fills a page's pick list: users whose name starts with the text, then (rooms) chat rooms; at most ten each.
    ''' Rows are (name, key, photo, type): on the task list key is a task-view key and type the view mode ("U", "C");
    ''' on the detail page key is the user id or room key and type "" for a user, "C" for a room.
    ''' </summary>
    Private Sub ListUsers(web As WebBrowser, clearScript As String, script As String, text As String, exclude As String, rooms As Boolean, asTaskKeys As Boolean)
        Try
            web.Document.InvokeScript(clearScript)
            text = If(text, String.Empty).Trim()
            If text = String.Empty Then Return
            Dim skip = Excluded(exclude)
            If Not (asTaskKeys AndAlso rooms) Then
                For Each u In UserServices.GetUserList().Where(Function(x) x.Name.StartsWith(text, StringComparison.CurrentCultureIgnoreCase) AndAlso Not skip.Contains(CStr(x.UserId))).OrderBy(Function(x) x.Name).Take(10)
                    web.Document.InvokeScript(script, New Object() {u.Name, If(asTaskKeys, TaskActions.MakeUserKey(u.UserId), CStr(u.UserId)), UserServices.GetUserPhotoPath(u, ""), If(asTaskKeys, TaskModes.USER, "")})
                Next
            End If
            If rooms Then
                Dim roomImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_room_16_g, "ot_room_16_g.png")
                For Each c In UserServices.GetChatRooms().Where(Function(x) x.ChatRoomName.StartsWith(text, StringComparison.CurrentCultureIgnoreCase) AndAlso Not skip.Contains(x.ChatRoomKey)).OrderBy(Function(x) x.ChatRoomName).Take(10)
                    web.Document.InvokeScript(script, New Object() {c.ChatRoomName, c.ChatRoomKey, roomImage, TaskModes.PROJECT})
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A date (and time) as the page shows it, in the user's culture; 1/1/1900 when empty.</summary>
    Private Shared Function ToDate(d As String, t As String) As DateTime
        Dim result As DateTime
        If DateTime.TryParse(Trim(d & " " & t), CultureInfo.CurrentCulture, DateTimeStyles.None, result) Then Return result
        Return New DateTime(1900, 1, 1)
    End Function

    Private Shared Function DateFormat(d As DateTime, withTime As Boolean) As String
        Dim f = CultureInfo.CurrentCulture.DateTimeFormat
        Return d.ToString(If(withTime, f.ShortDatePattern & " " & f.ShortTimePattern, f.ShortDatePattern))
    End Function
End Class
