Imports System.Data.SQLite
Imports System.Globalization

' Table classes of the client's task database OT.db3, which no folder holds: written from their
' callers (020 TaskActions, 021 TaskList/TaskDetail/Actions, 001) over the schema in SQLiteManager.
Namespace Global.BELREDOR.OMDB
    Partial Public Class OTDatabase
        Private Function NewCommand(connection As SQLiteConnection, query As String, values() As Object) As SQLiteCommand
            Dim cmd As New SQLiteCommand(query, connection)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>Runs a statement whose values are the parameters @p0, @p1 ...</summary>
        Public Function ExecuteWith(query As String, ParamArray values() As Object) As Integer
            Using connection As New SQLiteConnection(_connectionString)
                connection.Open()
                Using cmd = NewCommand(connection, query, values)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        Public Function SelectWith(query As String, ParamArray values() As Object) As DataTable
            Using connection As New SQLiteConnection(_connectionString)
                connection.Open()
                Using cmd = NewCommand(connection, query, values)
                    Dim table As New DataTable()
                    Using adapter As New SQLiteDataAdapter(cmd)
                        adapter.Fill(table)
                    End Using
                    Return table
                End Using
            End Using
        End Function
    End Class
End Namespace

Namespace Global.BELREDOR
    Public Class OTTaskTypeArgs
        Public TaskTypeId As Long
        Public TaskTypeName As String
        Public ModifiedDate As DateTime
    End Class

    Friend Module OTRow
        Function Str(r As DataRow, col As String) As String
            If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return String.Empty
            Return CStr(r(col))
        End Function
        Function Lng(r As DataRow, col As String) As Long
            If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return 0
            Return CLng(r(col))
        End Function
        Function Dbl(r As DataRow, col As String) As Decimal
            If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return 0
            Return CDec(r(col))
        End Function
        Function Bool(r As DataRow, col As String) As Boolean
            If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return False
            Return CBool(r(col))
        End Function
        Function Dt(r As DataRow, col As String) As DateTime
            If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return New DateTime(1900, 1, 1)
            If TypeOf r(col) Is DateTime Then Return r(col)
            Dim d As DateTime
            If DateTime.TryParse(CStr(r(col)), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return New DateTime(1900, 1, 1)
        End Function
        Function Sql(d As DateTime) As String
            Return DbCommon.ConvertFullDate(d)
        End Function
    End Module

    Partial Public Class OTProjectTask
        Private Const TaskSelect As String = "select t.*, p.project_name from om_project_task t left join om_project p on p.project_id=t.project_id and p.source=t.source and p.remote_server_id=t.remote_server_id "

        Private Shared Function ToArg(r As DataRow) As OTProjectTaskArgs
            Return New OTProjectTaskArgs With {
                .TaskID = Lng(r, "task_id"), .ServerTaskID = Lng(r, "server_task_id"), .ProjectID = Lng(r, "project_id"),
                .ProjectName = Str(r, "project_name"), .TaskTypeID = Lng(r, "task_type_id"), .TaskNumber = Lng(r, "task_number"),
                .TaskName = Str(r, "task_name"), .ChatRoomKey = Str(r, "chatroom_key"), .GroupChatKey = Str(r, "groupchat_key"),
                .Description = Str(r, "description"), .Duration = Lng(r, "duration"), .TaskStatusID = Lng(r, "task_status_id"),
                .TaskStatus = Str(r, "task_status"), .StartDate = Dt(r, "start_date"), .FinishDate = Dt(r, "finish_date"),
                .EstimatedHours = Dbl(r, "estimated_hours"), .IsClosed = Bool(r, "is_closed"), .ParentTaskID = Lng(r, "parent_task_id"),
                .PercentageComplete = Lng(r, "percentage_complete"), .Notes = Str(r, "notes"), .WorkedHours = Dbl(r, "worked_hours"),
                .IsParent = Bool(r, "is_parent"), .HasComments = Bool(r, "has_comments"), .HasAttachments = Bool(r, "has_attachments"),
                .CreatedBy = Lng(r, "created_by"), .CreatedByName = Str(r, "created_by_name"), .CreatedDate = Dt(r, "created_date"),
                .ModifiedBy = Lng(r, "modified_by"), .ModifiedByName = Str(r, "modified_by_name"), .ModifiedDate = Dt(r, "modified_date"),
                .TaskPriority = Lng(r, "task_priority"), .AssigneeID = Lng(r, "assignee_id"), .AssigneeName = Str(r, "assignee_name"),
                .MapAssigneeID = Lng(r, "map_assignee_id"), .Repeat = Str(r, "repeat"), .IsNew = Bool(r, "is_new"), .Source = Str(r, "source"),
                .SortOrder = Lng(r, "sort_order"), .ReminderDate = Dt(r, "reminder_date"), .AttachmentFiles = Str(r, "attachment_files"),
                .RemoteServerID = Lng(r, "remote_server_id"), .OriginatedBy = Lng(r, "originated_by"), .OriginatedByName = Str(r, "originated_by_name"),
                .NotifyMessage = Str(r, "notify_message"), .IsWorkflow = Bool(r, "is_workflow"), .IsApprovalRequested = Bool(r, "is_approval_requested")}
        End Function

        Private Shared Function ToList(table As DataTable) As List(Of OTProjectTaskArgs)
            If table Is Nothing Then Return New List(Of OTProjectTaskArgs)
            Return (From r As DataRow In table.Rows Select ToArg(r)).ToList()
        End Function

        ''' <summary>
        ''' Stores the tasks of a sync reply: a task already held (same server task id, source and remote server)
        ''' is replaced, its old attachment list is returned in oldTaskJson when the new one differs.
        ''' </summary>
        Public Sub AddProjectTask(OTDB As OTDatabase, tasks As List(Of OTProjectTaskArgs), source As String, ByRef oldTaskJson As String, currentUserID As Long, Optional remoteServerID As Long = 0)
            If tasks Is Nothing Then Return
            Dim oldFiles As New List(Of String)
            For Each t As OTProjectTaskArgs In tasks
                Dim old As OTProjectTaskArgs = GetProjectTask(OTDB, t.ServerTaskID, t.Source, remoteServerID)
                ' The server keeps no reminder: a held task keeps its own (set, snoozed or dismissed here); a new meeting's
                ' reminder is its lead time in minutes before a timed start, which it carries as percentage (MeetingScriptHelper).
                If t.ReminderDate.Year <= 1900 AndAlso old IsNot Nothing Then
                    t.ReminderDate = old.ReminderDate
                ElseIf t.ReminderDate.Year <= 1900 AndAlso t.Source = "mt" AndAlso t.PercentageComplete > 0 AndAlso t.StartDate.TimeOfDay.Ticks > 0 Then
                    t.ReminderDate = t.StartDate.AddMinutes(-t.PercentageComplete)
                End If
                If old IsNot Nothing Then
                    If Not String.IsNullOrEmpty(old.AttachmentFiles) AndAlso old.AttachmentFiles <> t.AttachmentFiles Then oldFiles.Add(old.AttachmentFiles)
                    OTDB.ExecuteWith("delete from om_project_task where task_id=@p0", old.TaskID)
                End If
                OTDB.ExecuteWith("insert into om_project_task (server_task_id, project_id, task_type_id, task_number, task_name, chatroom_key, groupchat_key, description, duration, task_status_id, task_status, start_date, finish_date, estimated_hours, is_closed, parent_task_id, percentage_complete, notes, worked_hours, is_parent, has_comments, has_attachments, created_by, created_by_name, created_date, modified_by, modified_by_name, modified_date, task_priority, assignee_id, assignee_name, map_assignee_id, repeat, is_new, source, sort_order, reminder_date, attachment_files, remote_server_id, originated_by, originated_by_name, notify_message, is_workflow, is_approval_requested) values (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17,@p18,@p19,@p20,@p21,@p22,@p23,@p24,@p25,@p26,@p27,@p28,@p29,@p30,@p31,@p32,@p33,@p34,@p35,@p36,@p37,@p38,@p39,@p40,@p41,@p42,@p43)",
                    t.ServerTaskID, t.ProjectID, t.TaskTypeID, t.TaskNumber, t.TaskName, t.ChatRoomKey, t.GroupChatKey, t.Description, t.Duration,
                    t.TaskStatusID, t.TaskStatus, Sql(t.StartDate), Sql(t.FinishDate), t.EstimatedHours, t.IsClosed, t.ParentTaskID, t.PercentageComplete,
                    t.Notes, t.WorkedHours, t.IsParent, t.HasComments, t.HasAttachments, t.CreatedBy, t.CreatedByName, Sql(t.CreatedDate), t.ModifiedBy,
                    t.ModifiedByName, Sql(t.ModifiedDate), t.TaskPriority, t.AssigneeID, t.AssigneeName, t.MapAssigneeID, t.Repeat,
                    old Is Nothing AndAlso t.AssigneeID = currentUserID AndAlso t.ModifiedBy <> currentUserID, If(t.Source, source), t.SortOrder,
                    Sql(If(t.ReminderDate.Year > 1, t.ReminderDate, New DateTime(1900, 1, 1))), t.AttachmentFiles, remoteServerID, t.OriginatedBy,
                    t.OriginatedByName, t.NotifyMessage, t.IsWorkflow, t.IsApprovalRequested)
            Next
            If oldFiles.Count > 0 Then oldTaskJson = Newtonsoft.Json.JsonConvert.SerializeObject(oldFiles)
        End Sub

        Public Function GetProjectTask(OTDB As OTDatabase, serverTaskID As Long, source As String, Optional remoteServerID As Long = 0) As OTProjectTaskArgs
            Return ToList(OTDB.SelectWith(TaskSelect & "where t.server_task_id=@p0 and t.source=@p1 and t.remote_server_id=@p2", serverTaskID, If(source, ""), remoteServerID)).FirstOrDefault()
        End Function

        Public Function GetProjectTaskByGroupChatKey(OTDB As OTDatabase, groupChatKey As String) As OTProjectTaskArgs
            Return ToList(OTDB.SelectWith(TaskSelect & "where t.groupchat_key=@p0", groupChatKey)).FirstOrDefault()
        End Function

        Public Function GetServerTaskByGroupChatKey(OTDB As OTDatabase, groupChatKey As String) As OTProjectTaskArgs
            Return GetProjectTaskByGroupChatKey(OTDB, groupChatKey)
        End Function

        Public Function GetGroupChatKeyByTaskID(OTDB As OTDatabase, serverTaskID As Long, source As String, Optional remoteServerID As Long = 0) As String
            Dim t = GetProjectTask(OTDB, serverTaskID, source, remoteServerID)
            Return If(t Is Nothing, String.Empty, t.GroupChatKey)
        End Function

        ''' <summary>The chat keys of the tasks that are stored, for several task ids at once.</summary>
        Public Function GetGroupChatKeyByTaskID(OTDB As OTDatabase, serverTaskIDs As Long(), source As String, Optional remoteServerID As Long = 0) As List(Of String)
            Return (From id In serverTaskIDs Select GetGroupChatKeyByTaskID(OTDB, id, source, remoteServerID)).Where(Function(k) k <> String.Empty).ToList()
        End Function

        ''' <summary>
        ''' The task list of a view: key "M" my tasks (assignee), "A" all held tasks, mode "C" a project or chat
        ''' room, mode "U" a user's tasks; a search text, "Closed Tasks" or "EXCEPT_CLOSED_TASKS" narrows it.
        ''' Closed tasks show only on the day they were closed unless asked for, hold tasks only when shown,
        ''' future tasks (starting after today) only when asked for; a page is pageCount rows.
        ''' </summary>
        Public Function GetProjectTaskList(OTDB As OTDatabase, otUserID As Long, taskMode As String, taskKey As String, userID As Long,
                                           pageIndex As Integer, pageCount As Integer, searchVal As String, assignee As Long,
                                           includeClosedTasks As Boolean, isShowingHoldTasks As Boolean, filterUserID As Long, chatRoomKey As String,
                                           projectKey As String, includeHoldClosedTasks As Boolean, showFutureTasks As Boolean, isPaged As Boolean) As List(Of OTProjectTaskArgs)
            Dim where As New StringBuilder("where t.source not in ('mt','le')")
            Dim values As New List(Of Object)
            Dim add = Sub(cond As String, value As Object)
                          where.Append(" and " & cond.Replace("@v", "@p" & values.Count))
                          values.Add(value)
                      End Sub
            If taskMode = TaskModes.PROJECT OrElse taskMode = TaskModes.BOTH_PROJECT Then
                add("(t.chatroom_key=@v or p.project_name=@v)", If(String.IsNullOrEmpty(chatRoomKey), taskKey, chatRoomKey))
            ElseIf taskMode = TaskModes.USER Then
                add("t.assignee_id=@v", filterUserID)
            ElseIf taskKey = TaskTypes.MyTask Then
                ' Tasks of the OutputTime service ("ot") carry its user id as assignee.
                add("((t.source<>'ot' and t.assignee_id=@v) or (t.source='ot' and t.assignee_id=" & otUserID & "))", userID)
            End If
            If assignee > 0 Then add("t.assignee_id=@v", assignee)
            Select Case If(searchVal, "")
                Case "", "STATUS_TASKS"
                Case "EXCEPT_CLOSED_TASKS" : where.Append(" and t.is_closed=0")
                Case TaskSearchCaption.ClosedTasks : where.Append(" and t.is_closed=1") : includeClosedTasks = True
                Case Else : add("(t.task_name like @v or t.description like @v)", "%" & searchVal & "%")
            End Select
            If Not includeClosedTasks Then add("(t.is_closed=0 or substr(t.modified_date,1,10)=@v)", DbCommon.ConvertDate(Now))
            If Not isShowingHoldTasks Then where.Append(" and ifnull(t.task_status,'')<>'" & TaskStatus.Hold & "'")
            If Not showFutureTasks Then add("substr(t.start_date,1,10)<=@v", DbCommon.ConvertDate(Now))
            Dim query = TaskSelect & where.ToString() & " order by t.is_closed, t.sort_order, t.finish_date"
            If isPaged AndAlso pageCount > 0 Then query &= " limit " & pageCount & " offset " & (pageIndex * pageCount)
            Return ToList(OTDB.SelectWith(query, values.ToArray()))
        End Function

        ''' <summary>Open task counts of the "M" (assigned to the user) and "A" (all) tabs.</summary>
        Public Function GetProjectTaskCount(OTDB As OTDatabase, otUserID As Long, userID As Long, showFutureTasks As Boolean, includeClosedTasks As Boolean) As List(Of OTTaskCountArgs)
            Dim all = GetProjectTaskList(OTDB, otUserID, TaskModes.DEFAULT, TaskTypes.AllTask, userID, 0, 0, "EXCEPT_CLOSED_TASKS", 0, includeClosedTasks, True, 0, "", "", False, showFutureTasks, False)
            Return New List(Of OTTaskCountArgs) From {
                New OTTaskCountArgs With {.Type = TaskTypes.MyTask, .Count = all.Where(Function(t) If(t.Source = "ot", t.AssigneeID = otUserID, t.AssigneeID = userID)).Count()},
                New OTTaskCountArgs With {.Type = TaskTypes.AllTask, .Count = all.Count}}
        End Function

        ''' <summary>Sets the status locally; a submission for approval is marked, any other status clears it.</summary>
        Public Sub UpdateTaskStatus(OTDB As OTDatabase, serverTaskID As Long, source As String, taskStatusID As Long, Optional remoteServerID As Long = 0, Optional notes As String = Nothing, Optional isApprovalRequested As Boolean = False)
            Dim isClosed As Boolean = New OTTaskStatus().GetTaskStatusList(OTDB, If(source = "mt", "", source), remoteServerID).Any(Function(s) s.TaskStatusId = taskStatusID AndAlso s.IsClosed)
            OTDB.ExecuteWith("update om_project_task set task_status_id=@p0, is_closed=@p1, is_approval_requested=@p2, notes=ifnull(@p3, notes), modified_date=@p4 where server_task_id=@p5 and source=@p6 and remote_server_id=@p7",
                             taskStatusID, isClosed, isApprovalRequested, notes, Sql(Now), serverTaskID, If(source, ""), remoteServerID)
        End Sub

        ''' <summary>Removes the tasks and their users; returns the number of tasks removed.</summary>
        Public Function DeleteProjectTask(OTDB As OTDatabase, serverTaskIDs As Long(), source As String, Optional remoteServerID As Long = 0) As Integer
            If serverTaskIDs Is Nothing OrElse serverTaskIDs.Length = 0 Then Return 0
            Dim ids = String.Join(",", serverTaskIDs)
            OTDB.ExecuteWith("delete from om_project_task_users where server_task_id in (" & ids & ") and source=@p0 and remote_server_id=@p1", If(source, ""), remoteServerID)
            Return OTDB.ExecuteWith("delete from om_project_task where server_task_id in (" & ids & ") and source=@p0 and remote_server_id=@p1", If(source, ""), remoteServerID)
        End Function

        ''' <summary>The stored tasks among the given server task ids.</summary>
        Public Function GetProjectTaskList(OTDB As OTDatabase, serverTaskIDs As Long(), source As String, Optional remoteServerID As Long = 0) As List(Of OTProjectTaskArgs)
            If serverTaskIDs Is Nothing OrElse serverTaskIDs.Length = 0 Then Return New List(Of OTProjectTaskArgs)
            Return ToList(OTDB.SelectWith(TaskSelect & "where t.server_task_id in (" & String.Join(",", serverTaskIDs) & ") and t.source=@p0 and t.remote_server_id=@p1", If(source, ""), remoteServerID))
        End Function

        ''' <summary>Those of the given tasks that are assigned to the user.</summary>
        Public Function GetMyProjectTaskIDs(OTDB As OTDatabase, serverTaskIDs As Long(), source As String, userID As Long, Optional remoteServerID As Long = 0) As List(Of OTProjectTaskArgs)
            Return GetProjectTaskList(OTDB, serverTaskIDs, source, remoteServerID).Where(Function(t) t.AssigneeID = userID).ToList()
        End Function

        ''' <summary>A leave's new status and the approver's comments.</summary>
        Public Sub UpdateLeaveStatusAndComments(OTDB As OTDatabase, serverTaskID As Long, source As String, userID As Long, statusID As Long, comments As String, Optional remoteServerID As Long = 0)
            OTDB.ExecuteWith("update om_project_task set task_status_id=@p0, notes=@p1, modified_by=@p2, modified_date=@p3 where server_task_id=@p4 and source=@p5 and remote_server_id=@p6",
                             statusID, comments, userID, Sql(Now), serverTaskID, If(source, ""), remoteServerID)
        End Sub

        Public Function GetLastModifiedDate(OTDB As OTDatabase, source As String, Optional remoteServerID As Long = 0) As DateTime
            Dim table = OTDB.SelectWith("select max(modified_date) as modified_date from om_project_task where source=@p0 and remote_server_id=@p1", If(source, ""), remoteServerID)
            Return Dt(table.Rows(0), "modified_date")
        End Function
    End Class

    Partial Public Class OTProjectTaskUsers
        ''' <summary>Replaces the assignee/follower rows of each task with its Followers.</summary>
        Public Sub AddProjectTaskUsers(OTDB As OTDatabase, tasks As List(Of OTProjectTaskArgs), source As String, Optional remoteServerID As Long = 0)
            If tasks Is Nothing Then Return
            For Each t As OTProjectTaskArgs In tasks
                Dim taskSource = If(t.Source, source)
                OTDB.ExecuteWith("delete from om_project_task_users where server_task_id=@p0 and source=@p1 and remote_server_id=@p2", t.ServerTaskID, taskSource, remoteServerID)
                If t.Followers Is Nothing Then Continue For
                For Each u As OTProjectTaskUserArgs In t.Followers
                    OTDB.ExecuteWith("insert into om_project_task_users (server_task_id, user_id, type, key, is_active, source, remote_server_id) values (@p0,@p1,@p2,@p3,1,@p4,@p5)",
                                     t.ServerTaskID, u.UserID, u.Type, u.Key, taskSource, remoteServerID)
                Next
            Next
        End Sub

        ''' <summary>The assignee and follower rows of the tasks; with no source given, of any source.</summary>
        Public Function GetProjectTaskUsers(OTDB As OTDatabase, serverTaskIDs As Long(), Optional source As String = Nothing, Optional remoteServerID As Long = 0) As List(Of OTProjectTaskUserArgs)
            Dim table = OTDB.SelectWith("select * from om_project_task_users where server_task_id in (" & String.Join(",", serverTaskIDs) & ") and (@p0 is null or source=@p0) and remote_server_id=@p1 order by project_task_user_id", source, remoteServerID)
            Return (From r As DataRow In table.Rows Select New OTProjectTaskUserArgs With {
                        .ProjectTaskUserID = Lng(r, "project_task_user_id"), .ServerTaskID = Lng(r, "server_task_id"), .UserID = Lng(r, "user_id"),
                        .Type = Str(r, "type"), .Key = Str(r, "key")}).ToList()
        End Function
    End Class
End Namespace

Namespace Global.BELREDOR
    ''' <summary>Error log of the task database: BELREDOR.Task.Data.log beside the assembly; never throws.</summary>
    Friend NotInheritable Class DebugLog
        Public Shared Sub LogData(ex As Exception)
            Try
                IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DebugLog).Assembly.Location), "BELREDOR.Task.Data.log"), Now.ToString("s") & " " & ex.ToString() & vbCrLf)
            Catch
            End Try
        End Sub
    End Class
End Namespace
