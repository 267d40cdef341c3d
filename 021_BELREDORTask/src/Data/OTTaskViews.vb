' The task board's and the notifications' views of the task table (callers: 021 TaskBoard, Actions, OMTaskSubscriber).
Namespace Global.BELREDOR
    Partial Public Class OTProjectTask
        ''' <summary>The due-date column of a task: OverDue, Today, Tomorrow or Later when open; Closed when closed.</summary>
        Public Shared Function DueColumn(t As OTProjectTaskArgs) As String
            If t.IsClosed Then Return "Closed"
            If t.FinishDate.Year <= 1900 Then Return "Later"
            If t.FinishDate < Now Then Return "OverDue"
            If t.FinishDate.Date = Today Then Return "Today"
            If t.FinishDate.Date = Today.AddDays(1) Then Return "Tomorrow"
            Return "Later"
        End Function

        Private Function ViewTasks(OTDB As OTDatabase, otUserID As Long, userID As Long, assignee As Long, taskMode As String, taskKey As String,
                                   includeClosedTasks As Boolean, isShowingHoldTasks As Boolean, includeHoldClosedTasks As Boolean, chatRoomKey As String,
                                   projectKey As String, filterUserID As Long, searchVal As String, showFutureTasks As Boolean) As List(Of OTProjectTaskArgs)
            Return GetProjectTaskList(OTDB, otUserID, taskMode, taskKey, userID, 0, 0, searchVal, assignee, includeClosedTasks, isShowingHoldTasks,
                                      filterUserID, chatRoomKey, projectKey, includeHoldClosedTasks, showFutureTasks, False)
        End Function

        ''' <summary>Task counts of the due-date columns; PendingCount: tasks the user created that wait for approval.</summary>
        Public Function GetTaskDueDateCount(OTDB As OTDatabase, otUserID As Long, userID As Long, assignee As Long, taskMode As String, taskKey As String,
                                            includeClosedTasks As Boolean, isShowingHoldTasks As Boolean, includeHoldClosedTasks As Boolean, chatRoomKey As String,
                                            projectKey As String, filterUserID As Long, searchVal As String, showFutureTasks As Boolean) As TaskDueDateCountArgs
            Dim tasks = ViewTasks(OTDB, otUserID, userID, assignee, taskMode, taskKey, includeClosedTasks, isShowingHoldTasks, includeHoldClosedTasks, chatRoomKey, projectKey, filterUserID, searchVal, showFutureTasks)
            Dim columns = tasks.Select(Function(t) DueColumn(t)).ToList()
            Return New TaskDueDateCountArgs With {.OverDueCount = columns.Where(Function(c) c = "OverDue").Count(), .TodayCount = columns.Where(Function(c) c = "Today").Count(),
                .TomorrowCount = columns.Where(Function(c) c = "Tomorrow").Count(), .LaterCount = columns.Where(Function(c) c = "Later").Count(),
                .PendingCount = tasks.Where(Function(t) t.IsApprovalRequested AndAlso Not t.IsClosed AndAlso t.CreatedBy = userID).Count()}
        End Function

        ''' <summary>Task counts per status name (the status view's columns).</summary>
        Public Function GetTaskStatusCount(OTDB As OTDatabase, otUserID As Long, userID As Long, assignee As Long, taskMode As String, taskKey As String,
                                           includeClosedTasks As Boolean, isShowingHoldTasks As Boolean, includeHoldClosedTasks As Boolean, chatRoomKey As String,
                                           projectKey As String, filterUserID As Long, searchVal As String, showFutureTasks As Boolean) As Dictionary(Of String, Integer)
            Dim names = New OTTaskStatus().GetTaskStatusList(OTDB, "-1", -1)
            Dim counts As New Dictionary(Of String, Integer)
            For Each t In ViewTasks(OTDB, otUserID, userID, assignee, taskMode, taskKey, includeClosedTasks, isShowingHoldTasks, includeHoldClosedTasks, chatRoomKey, projectKey, filterUserID, searchVal, showFutureTasks)
                Dim task = t
                Dim name = names.Where(Function(s) s.TaskStatusId = task.TaskStatusID AndAlso s.RemoteServerID = task.RemoteServerID).Select(Function(s) s.TaskStatusName).FirstOrDefault()
                If name Is Nothing Then Continue For
                counts(name) = If(counts.ContainsKey(name), counts(name), 0) + 1
            Next
            Return counts
        End Function

        ''' <summary>The next page of one board column (a due-date column or a status name), after the column's last task id.</summary>
        Public Function GetProjectTaskListFilter(OTDB As OTDatabase, otUserID As Long, taskMode As String, taskKey As String, userID As Long,
                                                 offset As Integer, pageCount As Integer, searchVal As String, assignee As Long,
                                                 includeClosedTasks As Boolean, isShowingHoldTasks As Boolean, filterUserID As Long, chatRoomKey As String,
                                                 projectKey As String, includeHoldClosedTasks As Boolean, column As String, isStatusView As Boolean,
                                                 lastTaskID As Long, showFutureTasks As Boolean) As List(Of OTProjectTaskArgs)
            Dim names = New OTTaskStatus().GetTaskStatusList(OTDB, "-1", -1)
            Dim tasks = ViewTasks(OTDB, otUserID, userID, assignee, taskMode, taskKey, includeClosedTasks, isShowingHoldTasks, includeHoldClosedTasks, chatRoomKey, projectKey, filterUserID, searchVal, showFutureTasks)
            Return tasks.Where(Function(t) If(isStatusView, names.Any(Function(s) s.TaskStatusId = t.TaskStatusID AndAlso s.TaskStatusName = column), DueColumn(t) = column)) _
                        .Where(Function(t) t.TaskID > lastTaskID).OrderBy(Function(t) t.TaskID).Skip(offset).Take(If(pageCount > 0, pageCount, Integer.MaxValue)).ToList()
        End Function

        Public Function GetRemoteServerIDs(OTDB As OTDatabase) As List(Of Long)
            Return (From r As DataRow In OTDB.SelectWith("select distinct ifnull(remote_server_id,0) as id from om_project_task").Rows Select Lng(r, "id")).ToList()
        End Function

        ''' <summary>Open tasks assigned to the user whose due time has passed.</summary>
        Public Function GetTaskOverdueCount(OTDB As OTDatabase, otUserID As Long, userID As Long) As Long
            Return GetProjectTaskList(OTDB, otUserID, TaskModes.DEFAULT, TaskTypes.MyTask, userID, 0, 0, "EXCEPT_CLOSED_TASKS", 0, False, True, 0, "", "", False, True, False) _
                   .Where(Function(t) DueColumn(t) = "OverDue").Count()
        End Function

        ''' <summary>Removes the tasks (and their users) closed more than the given days ago.</summary>
        Public Sub DeleteClosedTasks(OTDB As OTDatabase, days As Integer)
            Dim before = DbCommon.ConvertFullDate(Now.AddDays(-days))
            OTDB.ExecuteWith("delete from om_project_task_users where exists (select 1 from om_project_task t where t.server_task_id=om_project_task_users.server_task_id and t.source=om_project_task_users.source and t.remote_server_id=om_project_task_users.remote_server_id and t.is_closed=1 and t.modified_date<@p0)", before)
            OTDB.ExecuteWith("delete from om_project_task where is_closed=1 and modified_date<@p0", before)
        End Sub

        ''' <summary>Entries "otUserID||omUserID": the messenger user of each OutputTime assignee.</summary>
        Public Sub UpdateMapUserID(OTDB As OTDatabase, mapUsers As List(Of String), userID As Long)
            For Each m In mapUsers
                Dim ids = Split(m, "||")
                If ids.Length < 2 Then Continue For
                OTDB.ExecuteWith("update om_project_task set map_assignee_id=@p0 where source='ot' and assignee_id=@p1", CLng(Val(ids(1))), CLng(Val(ids(0))))
            Next
        End Sub
    End Class

    Public Class TaskDueDateCountArgs
        Public OverDueCount As Long
        Public TodayCount As Long
        Public TomorrowCount As Long
        Public LaterCount As Long
        Public PendingCount As Long
    End Class

    ''' <summary>One entry of a task's activity (submitted, approved, rejected), kept as JSON in the task's notes.</summary>
    Public Class TaskActionArgs
        Public ActionType As String
        Public Comment As String
        Public ActionBy As Long
        Public ActionByName As String
        Public ActionOn As String
    End Class
End Namespace
