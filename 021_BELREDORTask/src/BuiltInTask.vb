' Implements ITask on top of the SQLite classes: each working method creates the SQLite helpers it
' needs and calls them. It then returns nothing, passes their result through, or maps their
' records into response objects that WebAPIHelper serializes to a string. The class has no fields,
' so no state is kept between calls. AddTask has a fixed order: the project is saved before the
' task, and the task before its followers, because each step needs the ID returned by the one
' before. GetTasks and GetDeletedTasks take a syncDate, and GetTasks also attaches each task's
' followers.
Imports OM.CM.SharedObjects
Imports BELREDOR.Task.SharedObjects
Imports BELREDOR.Task.DB

Public Class BuiltInTask
    Implements ITask

    Public Function Authorize(ByVal userID As Long, username As String, password As String) As String Implements ITask.Authorize
        Try

        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Function
    Public Function AddTask(ByVal userid As Long, ByVal taskid As Long, ByVal taskname As String, ByVal startdate As Date, ByVal enddate As Date, ByVal taskstatusid As Long, ByVal assigneeid As Long, ByVal followers As String, ByVal estimatedhours As Decimal, ByVal projectid As Long, ByVal projectname As String, ByVal percentage As Short, ByVal priority As Short, ByVal description As String, ByVal isclosed As Short, ByVal source As String, Optional ByVal followingUsers As List(Of Long) = Nothing, Optional ByVal oldFollowingUsers As List(Of Long) = Nothing) As String Implements ITask.AddTask
        ' When a project name is given, the value returned by AddProject replaces the projectid
        ' argument, so the task is filed under that ID. With a null or empty name, the caller's
        ' projectid is used unchanged.
        If Not String.IsNullOrEmpty(projectname) Then
            Dim oProject As New SQLite.OTProject
            projectid = oProject.AddProject(New SQLite.OTProjectArgs() With {.ProjectID = projectid, .ProjectName = projectname})
        End If

        Dim sTask As New SQLite.OTProjectTask
        ' The value returned by AddProjectTask overwrites taskid, and that ID, not the caller's,
        ' keys the follower rows and the returned JSON. CreatedDate is local time from Now(), and
        ' the caller is recorded as both CreatedBy and ModifiedBy.
        taskid = sTask.AddProjectTask(New SQLite.OTProjectTaskArgs() With {.TaskID = taskid, .ProjectID = projectid, .CreatedBy = userid,
                                     .CreatedDate = Now(), .TaskName = taskname, .StartDate = startdate, .FinishDate = enddate, .TaskStatusID = taskstatusid,
                                     .AssigneeID = assigneeid, .EstimatedHours = estimatedhours, .ChatRoomKey = String.Empty,
                                     .PercentageComplete = percentage,
                                     .TaskPriority = priority, .Description = description, .IsClosed = DbCommon.CBoolean(isclosed), .ModifiedBy = userid, .Source = source})

        Dim sSplit() As String = Nothing
        ' This guard is needed because VB Split on an empty string returns one empty element,
        ' which Val would turn into a follower with UserID 0.
        If Not String.IsNullOrEmpty(followers) Then
            sSplit = Split(followers, ",")
        End If
        Dim sProjectTaskUsers As New SQLite.OTProjectTaskUsers
        Dim oList As New List(Of SQLite.OTProjectTaskUserArgs)
        If Not sSplit Is Nothing Then
            Dim sPair() As String
            Dim obj As SQLite.OTProjectTaskUserArgs
            ' Each comma-separated entry becomes one follower record. For example,
            ' "12,ab||mail,34||" gives UserID 12, then Key "ab" with Type "mail" and no UserID,
            ' then UserID 34, because a blank part after "||" falls back to a user ID. Val reads
            ' only the leading number, so a non-numeric ID becomes 0.
            For Each follower As String In sSplit
                obj = New SQLite.OTProjectTaskUserArgs
                sPair = Split(follower, "||")
                If sPair.Length > 1 Then
                    If Not String.IsNullOrEmpty(sPair(1).Trim) Then
                        obj.Key = sPair(0)
                        obj.Type = sPair(1)
                    Else
                        obj.UserID = CLng(Val(sPair(0)))
                    End If
                Else
                    obj.UserID = CLng(Val(follower))
                End If
                oList.Add(obj)
            Next
        End If
        ' List.Remove drops only the first occurrence of the assignee and changes the caller's own
        ' list. As a result, the assignee is not passed to AddProjectTaskUser among the old
        ' following users.
        If oldFollowingUsers IsNot Nothing Then oldFollowingUsers.Remove(assigneeid)
        sProjectTaskUsers.AddProjectTaskUser(taskid, oList, followingUsers, oldFollowingUsers)
        ' The JSON is built by hand with the ID quoted as a string; for example, task 42 returns
        ' {"task_id":"42"}.
        Return "{""task_id"":""" & taskid & """}"
    End Function
    Public Sub DeleteTask(ByVal userid As Long, ByVal taskids As String, ByVal source As String, projectid As Long, Optional ByVal followers() As String = Nothing) Implements ITask.DeleteTask
        ' A null or empty taskids makes the call a no-op.
        If String.IsNullOrEmpty(taskids) Then Exit Sub
        Dim sTask As New SQLite.OTProjectTask
        Dim sIDs() As String = Split(taskids, ",")
        ' All IDs are converted before any delete runs, so one non-numeric entry makes CLng throw
        ' and the whole call ends with nothing deleted. For example, "5,9" becomes {5, 9}.
        Dim sTaskIDs() As Long = sIDs.Select(Function(t) CLng(t)).ToArray
        sTask.DeleteProjectTask(userid, sTaskIDs, followers)
    End Sub
    Public Sub UpdateTaskStatus(ByVal userid As Long, ByVal taskid As Long, ByVal source As String, ByVal taskstatusid As Long, isclosed As Short, projectid As Long) Implements ITask.UpdateTaskStatus
        Dim sTask As New SQLite.OTProjectTask
        ' isclosed is passed on as the raw Short, whereas AddTask converts it with
        ' DbCommon.CBoolean.
        sTask.UpdateTaskStatus(userid, taskid, taskstatusid, isclosed)
    End Sub
    Public Sub UpdateTaskSortOrder(ByVal userid As Long, ByVal taskidsortorder As String, ByVal source As String) Implements ITask.UpdateTaskSortOrder
        Dim sTask As New SQLite.OTProjectTask
        ' The sort-order string is passed through unparsed, so its format is whatever
        ' OTProjectTask.UpdateTaskSortOrder expects.
        sTask.UpdateTaskSortOrder(taskidsortorder)
    End Sub
    Public Function GetProjects(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#) As String Implements ITask.GetProjects
        Dim oResponse As New ProjectsResponse
        Dim oProject As New SQLite.OTProject
        Dim oStatus As New SQLite.OTTaskStatus
        ' syncDate, whose default is 1/1/1900, is handed to GetProjectList unchanged, and each
        ' project's ModifiedDate is formatted through ModCommon.UTCFormatDate.
        Dim oList As List(Of SQLite.OTProjectArgs) = oProject.GetProjectList(syncDate)
        oResponse.projects = oList.Select(Function(p) New Projects() With {.project_id = p.ProjectID, .project_name = p.ProjectName, .modified_date = ModCommon.UTCFormatDate(p.ModifiedDate)}).ToList

        ' Task statuses are read in full on every call, whatever the syncDate, and are sent
        ' alongside the projects.
        Dim oListStatus As List(Of SQLite.OTTaskStatusArgs) = oStatus.GetTaskStatusList()
        oResponse.task_status = oListStatus.Select(Function(s) New TaskStatus() With {.task_status_id = s.TaskStatusId, .name = s.TaskStatusName, _
                                                                                      .text_color = s.TextColor, .bg_color = s.BgColor, _
                                                                                      .is_closed = DbCommon.CBit(s.IsClosed), .system_defined = s.SystemDefined, _
                                                                                      .modified_date = ModCommon.UTCFormatDate(s.ModifiedDate)
                                                                   }).ToList
        Return WebAPIHelper.SerializeObjectToString(oResponse)
    End Function
    Public Function GetProjectUsers(ByVal userID As Long, ByVal projectID As Long) As String Implements ITask.GetProjectUsers
    End Function
    Public Function GetOTMapUsers(ByVal userID As Long, ByVal users As String) As String Implements ITask.GetOTMapUsers
    End Function
    Public Function GetOTOMMapUsers(ByVal userID As Long, ByVal users As String) As String Implements ITask.GetOTOMMapUsers
    End Function
    Public Function GetOMToOTMapUsers(ByVal userID As Long, ByVal users As String) As String Implements ITask.GetOMToOTMapUsers
    End Function
    Public Function GetOTMapUsersAsArray(ByVal userID As Long, ByVal users As String) As List(Of Long) Implements ITask.GetOTMapUsersAsArray
    End Function
    Public Function GetTasks(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#, Optional ByVal chatrooms() As String = Nothing, Optional ByVal departmentname As String = "") As String Implements ITask.GetTasks
        Dim oResponse As New ProjectTaskResponse
        Dim oTask As New SQLite.OTProjectTask
        Dim oTaskUser As New SQLite.OTProjectTaskUsers
        Dim oList As List(Of SQLite.OTProjectTaskArgs)
        oList = oTask.GetProjectTaskList(userID, syncDate, chatrooms, departmentname)

        ' Follower rows for all returned tasks are fetched in one call and then split per task by
        ' GetFollowers, rather than queried once per task. With no tasks, an empty ID array is
        ' passed.
        Dim lstTaskUser As List(Of SQLite.OTProjectTaskUserArgs) = oTaskUser.GetProjectTaskUserList(oList.Select(Function(t) t.TaskID).ToArray)

        ' Dates go through ModCommon.UTCFormatDate and flag columns through DbCommon.CBit.
        ' SortOrder is sent as order_id and ModifiedBy as last_updated_by.
        oResponse.tasks = oList.Select(Function(t) New ProjectTasks() With {.task_id = t.TaskID,
                                                      .project_id = t.ProjectID, _
                                                      .task_type_id = t.TaskTypeID, _
                                                      .task_number = t.TaskNumber, _
                                                      .name = t.TaskName, _
                                                      .chatroom_key = t.ChatRoomKey, _
                                                      .groupchat_key = t.GroupChatKey, _
                                                      .description = t.Description, _
                                                      .duration = t.Duration, _
                                                      .task_status = t.TaskStatus, _
                                                     .task_status_id = t.TaskStatusID, _
                                                      .start_date = ModCommon.UTCFormatDate(t.StartDate), _
                                                     .finish_date = ModCommon.UTCFormatDate(t.FinishDate), _
                                                     .estimated_hours = t.EstimatedHours, _
                                                     .is_closed = DbCommon.CBit(t.IsClosed), _
                                                     .parent_task_id = t.ParentTaskID, _
                                                     .notes = t.Notes, _
                                                     .worked_hours = t.WorkedHours, _
                                                     .is_parent = DbCommon.CBit(t.IsParent), _
                                                     .has_comments = DbCommon.CBit(t.HasComments), _
                                                     .has_attachments = DbCommon.CBit(t.HasAttachments), _
                                                     .created_by = t.CreatedBy, _
                                                     .created_date = ModCommon.UTCFormatDate(t.CreatedDate), _
                     .last_updated_by = t.ModifiedBy, _
                                                     .last_updated_date = ModCommon.UTCFormatDate(t.ModifiedDate), _
                                                     .percentage_complete = t.PercentageComplete, _
                                                     .task_priority = t.TaskPriority, _
                                                     .assignee_id = t.AssigneeID, _
                                                     .followers = GetFollowers(t.TaskID, lstTaskUser), _
                                                     .repeat = t.Repeat, _
                                                     .order_id = t.SortOrder, _
                                                     .source = t.Source
                                                     }).ToList

        Return WebAPIHelper.SerializeObjectToString(oResponse)
    End Function
    ''' <summary>
    ''' Filters one task's rows out of the shared list and orders them by type; the sort is stable,
    ''' so rows with equal types keep their list order. If the list is null or empty it returns
    ''' Nothing, so every task's followers is null. If the list has rows but none for this task, the
    ''' result is an empty array.
    ''' </summary>
    Private Function GetFollowers(ByVal taskID As Long, ByVal oTaskUserArgs As List(Of SQLite.OTProjectTaskUserArgs)) As ProjectTaskUserResponse()
        If Not oTaskUserArgs Is Nothing AndAlso oTaskUserArgs.Count > 0 Then
            Return oTaskUserArgs.Where(Function(tu) tu.TaskID = taskID).Select(Function(tu) New ProjectTaskUserResponse() With {.user_id = tu.UserID, .type = tu.Type, .key = tu.Key}).OrderBy(Function(tu) tu.type).ToArray
        End If
    End Function
    Public Function GetDeletedTasks(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#) As String Implements ITask.GetDeletedTasks
        Dim oDeletedTask As New SQLite.OTDeletedTask
        Dim othertask As New SQLite.OTProjectTask
        Dim oResponse As New ProjectTaskDeletedResponse
        ' task_ids holds the user's deleted tasks since syncDate, and available_tasks is whatever
        ' GetProjectTaskIDWithAssignee returns for those same IDs.
        oResponse.task_ids = oDeletedTask.GetDeletedTasks(userID, syncDate)
        oResponse.available_tasks = othertask.GetProjectTaskIDWithAssignee(oResponse.task_ids)
        ' sync_date is the user's last deletion date read from the database and formatted with
        ' UTCFormatDate2, not the syncDate that was passed in.
        oResponse.sync_date = ModCommon.UTCFormatDate2(oDeletedTask.GetLastDeletedDate(userID))
        Return WebAPIHelper.SerializeObjectToString(oResponse)
    End Function
    Public Function GetTaskAssigneeAndFollowers(ByVal userID As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowers
        Dim oTask As New SQLite.OTProjectTask
        ' taskids reaches the database layer as the raw string, unparsed.
        Return oTask.GetTaskAssigneeAndFollowers(taskids)
    End Function
    Public Function GetTaskAssigneeAndFollowersWithTaskID(ByVal userID As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowersWithTaskID
        Dim oTask As New SQLite.OTProjectTask
        Return oTask.GetTaskAssigneeAndFollowersWithTaskID(taskids)
    End Function
    Public Function GetDeletedTaskUsers(ByVal taskID As Long, ByVal source As String, ByVal whichDate As Date) As List(Of Long) Implements ITask.GetDeletedTaskUsers
        Dim oTask As New SQLite.OTDeletedTask
        Return oTask.GetDeletedTaskUsers(taskID, whichDate)
    End Function
    Public Function GetTaskDetails(ByVal userID As Long, ByVal taskID As Long, ByVal source As String, ByVal projectID As Long, ByVal statusid As Long) As BELREDOR.Plugin.TaskInfo Implements ITask.GetTaskDetails
        Dim otask As New SQLite.OTProjectTask
        Dim oTaskInfo As SQLite.OTProjectTaskArgs
        ' GetProjectTask may return Nothing. A new TaskInfo is returned either way, left at its
        ' defaults when no task is found, so the result itself is never Nothing.
        oTaskInfo = otask.GetProjectTask(taskID)

        Dim detail As BELREDOR.Plugin.TaskInfo = New BELREDOR.Plugin.TaskInfo
        Dim oTaskStatus As New SQLite.OTTaskStatus
        Dim oListStatus As List(Of SQLite.OTTaskStatusArgs) = oTaskStatus.GetTaskStatusList()

        If Not oTaskInfo Is Nothing Then
            detail.TaskID = oTaskInfo.TaskID
            detail.ProjectID = oTaskInfo.ProjectID
            detail.TaskName = oTaskInfo.TaskName
            ' CShort throws an OverflowException if the stored status ID or priority is outside
            ' the Short range, for example 40000.
            detail.StatusID = CShort(oTaskInfo.TaskStatusID)
            detail.AssigneeID = oTaskInfo.AssigneeID
            detail.StartDate = oTaskInfo.StartDate
            detail.FinishDate = oTaskInfo.FinishDate
            detail.Percentage = oTaskInfo.PercentageComplete
            detail.Priority = CShort(oTaskInfo.TaskPriority)
            detail.Description = oTaskInfo.Description
            detail.GroupChatKey = oTaskInfo.GroupChatKey
            detail.Source = oTaskInfo.Source

            If Not oListStatus Is Nothing AndAlso oListStatus.Count > 0 Then
                ' OldStatusName comes from the status stored on the task, while NewStatusName and
                ' StatusSystemDefined come from the statusid argument. For example, a stored
                ' status 2 named Open and a statusid 5 named Done give Old "Open" and New "Done".
                ' A statusid not in the list leaves the New fields unset until the lines below.
                detail.OldStatusName = oListStatus.Where(Function(s) s.TaskStatusId = oTaskInfo.TaskStatusID).Select(Function(s) s.TaskStatusName).FirstOrDefault
                Dim objStatus As SQLite.OTTaskStatusArgs = oListStatus.Where(Function(s) s.TaskStatusId = statusid).FirstOrDefault
                If Not objStatus Is Nothing Then
                    detail.NewStatusName = objStatus.TaskStatusName
                    detail.StatusSystemDefined = objStatus.SystemDefined
                End If

                ' Missing values become empty strings only when the status list had entries;
                ' otherwise these fields keep the TaskInfo defaults.
                If detail.OldStatusName Is Nothing Then detail.OldStatusName = String.Empty
                If detail.NewStatusName Is Nothing Then detail.NewStatusName = String.Empty
                If detail.StatusSystemDefined Is Nothing Then detail.StatusSystemDefined = String.Empty
            End If

        End If

        Return detail
    End Function
    Public Function SigninOTUser(ByVal omUserID As Long, ByVal otUserID As Long, ByVal token As String) As String Implements ITask.SigninOTUser
    End Function
    Public Function SignoutOTUser(ByVal userID As Long) As String Implements ITask.SignoutOTUser
    End Function
End Class
