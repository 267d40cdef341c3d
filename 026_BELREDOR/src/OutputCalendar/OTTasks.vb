' The server's task, task-status and workflow tables of the OutputCalendar database (om_project_task,
' om_task_status, om_workflow), written from the calls of 024 (BuiltInTask, CalendarActions, LeaveActions,
' TaskActions, ToDoPlugin, WorkflowActions). Leaves are tasks with source "le"; their status is a task
' status of source "le".
Namespace OutputCalendar

Public Class OTProjectTask

    Private Const Columns As String = "entity_id, project_id, task_type_id, task_number, task_name, chatroom_key, groupchat_key, description, duration, task_status_id, task_status, start_date, finish_date, estimated_hours, is_closed, parent_task_id, percentage_complete, notes, worked_hours, is_parent, has_comments, has_attachments, created_by, created_date, modified_by, modified_date, task_priority, assignee_id, repeat, sort_order, source, attachment_files, originated_by, notify_message, is_workflow, message_id"

    Private Shared Function Values(a As OTProjectTaskArgs) As Object()
        Return {a.EntityId, a.ProjectID, a.TaskTypeID, a.TaskNumber, a.TaskName, a.ChatRoomKey, a.GroupChatKey, a.Description, a.Duration, a.TaskStatusID, a.TaskStatus,
                ConvertFullDate(a.StartDate), ConvertFullDate(a.FinishDate), a.EstimatedHours, CBit(a.IsClosed), a.ParentTaskID, a.PercentageComplete, a.Notes, a.WorkedHours,
                CBit(a.IsParent), CBit(a.HasComments), CBit(a.HasAttachments), a.CreatedBy, ConvertFullDate(a.CreatedDate), a.ModifiedBy, ConvertFullDate(Now.ToUniversalTime),
                a.TaskPriority, a.AssigneeID, a.Repeat, a.SortOrder, If(a.Source, ""), a.AttachmentFiles, a.OriginatedBy, If(a.NotifyMessage, ""), CBit(a.IsWorkflow), a.MessageID}
    End Function

    Private Shared Function Params(count As Integer, Optional first As Integer = 0) As String
        Return String.Join(",", Enumerable.Range(first, count).Select(Function(i) "@p" & i))
    End Function

    Friend Shared Function Val(Of T)(r As DataRow, column As String) As T
        If Not r.Table.Columns.Contains(column) OrElse IsDBNull(r(column)) Then Return Nothing
        Return CType(r(column), T)
    End Function

    Friend Shared Function AssignArg(r As DataRow) As OTProjectTaskArgs
        Return New OTProjectTaskArgs With {.TaskID = Val(Of Long)(r, "task_id"), .EntityId = Val(Of Long)(r, "entity_id"), .ProjectID = Val(Of Long)(r, "project_id"),
            .TaskTypeID = Val(Of Long)(r, "task_type_id"), .TaskNumber = Val(Of Long)(r, "task_number"), .TaskName = If(Val(Of String)(r, "task_name"), ""),
            .ChatRoomKey = If(Val(Of String)(r, "chatroom_key"), ""), .GroupChatKey = If(Val(Of String)(r, "groupchat_key"), ""), .Description = If(Val(Of String)(r, "description"), ""),
            .Duration = Val(Of Long)(r, "duration"), .TaskStatusID = Val(Of Long)(r, "task_status_id"), .TaskStatus = If(Val(Of String)(r, "task_status"), ""),
            .StartDate = Val(Of Date)(r, "start_date"), .FinishDate = Val(Of Date)(r, "finish_date"), .EstimatedHours = Val(Of Decimal)(r, "estimated_hours"),
            .IsClosed = Val(Of Boolean)(r, "is_closed"), .ParentTaskID = Val(Of Long)(r, "parent_task_id"), .PercentageComplete = Val(Of Long)(r, "percentage_complete"),
            .Notes = Val(Of String)(r, "notes"), .WorkedHours = Val(Of Decimal)(r, "worked_hours"), .IsParent = Val(Of Boolean)(r, "is_parent"),
            .HasComments = Val(Of Boolean)(r, "has_comments"), .HasAttachments = Val(Of Boolean)(r, "has_attachments"), .CreatedBy = Val(Of Long)(r, "created_by"),
            .CreatedDate = Val(Of Date)(r, "created_date"), .ModifiedBy = Val(Of Long)(r, "modified_by"), .ModifiedDate = Val(Of Date)(r, "modified_date"),
            .TaskPriority = Val(Of Long)(r, "task_priority"), .AssigneeID = Val(Of Long)(r, "assignee_id"), .Repeat = If(Val(Of String)(r, "repeat"), ""),
            .SortOrder = Val(Of Long)(r, "sort_order"), .Source = If(Val(Of String)(r, "source"), ""), .AttachmentFiles = If(Val(Of String)(r, "attachment_files"), ""),
            .OriginatedBy = Val(Of Long)(r, "originated_by"), .NotifyMessage = Val(Of String)(r, "notify_message"), .IsWorkflow = Val(Of Boolean)(r, "is_workflow"),
            .MessageID = If(Val(Of String)(r, "message_id"), ""), .StatusName = If(Val(Of String)(r, "status_name"), ""),
            .Flag = Val(Of Long)(r, "task_status_id"), .BeneficiaryID = Val(Of Long)(r, "assignee_id"), .LeaveStatus = If(Val(Of String)(r, "task_status"), "")}
    End Function

    Private Shared Function Query(where As String, ParamArray values() As Object) As List(Of OTProjectTaskArgs)
        Dim dt = OTDB.Select("select t.*, s.status_name from om_project_task t left join om_task_status s on s.status_id = t.task_status_id where " & where, values)
        Return (From r In dt.AsEnumerable() Select AssignArg(r)).ToList()
    End Function

    ''' <summary>Inserts a new task (TaskID 0) or updates the task; returns its id.</summary>
    Public Function AddProjectTask(a As OTProjectTaskArgs) As Long
        If a.TaskID > 0 AndAlso CheckTaskExists(a.TaskID) Then
            Dim sets = Columns.Split(","c).Select(Function(c, i) c.Trim() & "=@p" & i).Where(Function(s) Not s.StartsWith("created_") AndAlso Not s.StartsWith("sort_order"))
            OTDB.Execute("update om_project_task set " & String.Join(",", sets) & " where task_id=@p36", Values(a).Concat({a.TaskID}).ToArray())
            Return a.TaskID
        End If
        OTDB.Execute("insert into om_project_task (" & Columns & ") values (" & Params(36) & ")", Values(a))
        Dim id = CLng(OTDB.Select("select max(task_id) as id from om_project_task").Rows(0)("id"))
        If a.SortOrder = 0 Then OTDB.Execute("update om_project_task set sort_order=task_id where task_id=@p0", id)
        Return id
    End Function

    Public Function CheckTaskExists(taskID As Long) As Boolean
        Return OTDB.Select("select task_id from om_project_task where task_id=@p0", taskID).Rows.Count > 0
    End Function

    ''' <summary>Deletes the tasks and their users and records the deletion for everyone who had them.</summary>
    Public Sub DeleteProjectTask(userID As Long, taskIDs() As Long, Optional followers() As String = Nothing)
        If taskIDs Is Nothing OrElse taskIDs.Length = 0 Then Return
        Dim ids = Params(taskIDs.Length)
        Dim tasks = Query("t.task_id in (" & ids & ")", taskIDs.Cast(Of Object).ToArray())
        Dim users = New OTProjectTaskUsers().GetProjectTaskUserList(taskIDs)
        Dim followersWithTaskID = (From t In tasks Select t.TaskID & "||" & String.Join(",", users.Where(Function(u) u.TaskID = t.TaskID AndAlso u.UserID > 0).Select(Function(u) u.UserID))).ToList()
        If followers IsNot Nothing Then followersWithTaskID.AddRange(followers)
        Call New OTDeletedTask().AddDeletedTask(tasks, users, followersWithTaskID.Where(Function(f) Not f.EndsWith("||")).ToList())
        OTDB.Execute("delete from om_project_task_users where task_id in (" & ids & ")", taskIDs.Cast(Of Object).ToArray())
        OTDB.Execute("delete from om_project_task where task_id in (" & ids & ")", taskIDs.Cast(Of Object).ToArray())
    End Sub

    Public Function GetProjectTask(taskID As Long) As OTProjectTaskArgs
        Return Query("t.task_id=@p0", taskID).FirstOrDefault()
    End Function

    Public Function GetProjectTaskByMessageID(messageID As String) As OTProjectTaskArgs
        Return Query("t.message_id=@p0", messageID).FirstOrDefault()
    End Function

    Public Function GetExportProjectTask(taskID As Long) As OTProjectTaskArgs
        Return GetProjectTask(taskID)
    End Function

    Public Function GetExportProjectTaskList() As List(Of OTProjectTaskArgs)
        Return Query("1=1 order by t.task_id")
    End Function

    Public Function GetCreatedByEventID(eventID As Long) As Long
        Dim t = GetProjectTask(eventID)
        Return If(t Is Nothing, 0, t.CreatedBy)
    End Function

    ''' <summary>The user who last changed the status of one of this user's leaves (0 if none).</summary>
    Public Function GetLastLeaveApprover(userID As Long) As Long
        Dim dt = OTDB.Select("select modified_by from om_project_task where source='le' and created_by=@p0 and modified_by<>@p0 order by modified_date desc limit 1", userID)
        Return If(dt.Rows.Count = 0, 0, CLng(dt.Rows(0)(0)))
    End Function

    ''' <summary>Tasks the user created, is assigned or follows (directly or through one of the chat rooms), changed since syncDate
    ''' (its second included: the stored dates and the clients' sync stamps keep whole seconds).</summary>
    Public Function GetProjectTaskList(userID As Long, Optional syncDate As Date = #1/1/1900#, Optional chatrooms() As String = Nothing, Optional departmentname As String = "") As List(Of OTProjectTaskArgs)
        Dim rooms = If(chatrooms, {})
        Dim vals As New List(Of Object) From {userID, ConvertFullDate(syncDate)}
        vals.AddRange(rooms)
        Return Query("(t.created_by=@p0 or t.assignee_id=@p0 or t.task_id in (select task_id from om_project_task_users where user_id=@p0" &
                     If(rooms.Length > 0, " or [key] in (" & Params(rooms.Length, 2) & ")", "") & ")) and t.modified_date >= @p1", vals.ToArray())
    End Function

    Public Function GetProjectTaskListForExport(userID As Long, startDate As Date, endDate As Date, Optional sources() As String = Nothing, Optional chatrooms() As String = Nothing, Optional departmentname As String = "") As List(Of OTProjectTaskArgs)
        Return GetProjectTaskList(userID, #1/1/1900#, chatrooms, departmentname).Where(Function(t) (sources Is Nothing OrElse sources.Contains(t.Source)) AndAlso
                                                                                           t.FinishDate >= startDate AndAlso (t.StartDate <= endDate OrElse t.StartDate.Year <= 1900)).ToList()
    End Function

    ''' <summary>Each task id with its assignee, for the ids that still exist.</summary>
    Public Function GetProjectTaskIDWithAssignee(taskIDs() As Long) As AvailableTaskAttibutes()
        If taskIDs Is Nothing OrElse taskIDs.Length = 0 Then Return {}
        Return Query("t.task_id in (" & Params(taskIDs.Length) & ")", taskIDs.Cast(Of Object).ToArray()).Select(Function(t) New AvailableTaskAttibutes With {.task_id = t.TaskID, .assignee_id = t.AssigneeID}).ToArray()
    End Function

    Public Function GetRepeatTaskList() As List(Of OTProjectTaskArgs)
        Return Query("ifnull(t.repeat,'')<>''")
    End Function

    Public Sub UpdateRepeatTasks(tasks As List(Of OTProjectTaskArgs))
        For Each t In tasks
            OTDB.Execute("update om_project_task set start_date=@p0, finish_date=@p1, is_closed=@p2, task_status_id=@p3, modified_date=@p4 where task_id=@p5",
                         ConvertFullDate(t.StartDate), ConvertFullDate(t.FinishDate), CBit(t.IsClosed), t.TaskStatusID, ConvertFullDate(Now.ToUniversalTime), t.TaskID)
        Next
    End Sub

    ''' <summary>The assignee, creator and followers (user ids and room keys) of the tasks.</summary>
    Public Function GetTaskAssigneeAndFollowers(taskIDs As String) As List(Of String)
        Return GetTaskAssigneeAndFollowersWithTaskID(taskIDs).Select(Function(s) Split(s, "||")(1)).SelectMany(Function(s) s.Split(","c)).Where(Function(s) s.Length > 0).Distinct().ToList()
    End Function

    ''' <summary>One "taskID||id,id,..." entry per task: its creator, assignee and followers.</summary>
    Public Function GetTaskAssigneeAndFollowersWithTaskID(taskIDs As String) As List(Of String)
        Dim ids = (From s In Split(taskIDs, ",") Where IsNumeric(s) Select CLng(s)).ToArray()
        If ids.Length = 0 Then Return New List(Of String)
        Dim users = New OTProjectTaskUsers().GetProjectTaskUserList(ids)
        Return (From t In Query("t.task_id in (" & Params(ids.Length) & ")", ids.Cast(Of Object).ToArray())
                Let us = {t.CreatedBy, t.AssigneeID}.Where(Function(x) x > 0).Select(Function(x) CStr(x)).Concat(users.Where(Function(u) u.TaskID = t.TaskID).Select(Function(u) If(u.UserID > 0, CStr(u.UserID), u.Key)))
                Select t.TaskID & "||" & String.Join(",", us.Distinct())).ToList()
    End Function

    ''' <summary>notes (the task's activity) is kept when given; empty leaves the stored notes.</summary>
    Public Sub UpdateTaskStatus(userID As Long, taskID As Long, taskStatusID As Long, isClosed As Short, Optional notes As String = "")
        OTDB.Execute("update om_project_task set task_status_id=@p0, is_closed=@p1, modified_by=@p2, modified_date=@p3, notes=coalesce(nullif(@p5, ''), notes) where task_id=@p4",
                     taskStatusID, If(isClosed <> 0, 1, 0), userID, ConvertFullDate(Now.ToUniversalTime), taskID, notes)
    End Sub

    ''' <summary>taskIDSortOrder: "taskID:sortOrder" pairs separated by commas.</summary>
    Public Sub UpdateTaskSortOrder(taskIDSortOrder As String)
        For Each pair In Split(taskIDSortOrder, ",")
            Dim p = Split(pair, ":")
            If p.Length = 2 AndAlso IsNumeric(p(0)) AndAlso IsNumeric(p(1)) Then
                OTDB.Execute("update om_project_task set sort_order=@p0, modified_date=@p1 where task_id=@p2", CLng(p(1)), ConvertFullDate(Now.ToUniversalTime), CLng(p(0)))
            End If
        Next
    End Sub

    ''' <summary>Meetings (source "mt") that start on reminderDate's day, or from then on when upcomingDateOnly is False.</summary>
    Public Function GetMeetingList(reminderDate As Date, Optional upcomingDateOnly As Boolean = False) As List(Of OTProjectTaskArgs)
        If upcomingDateOnly Then
            Return Query("t.source='mt' and t.start_date >= @p0 and t.start_date < @p1", ConvertFullDate(reminderDate.Date), ConvertFullDate(reminderDate.Date.AddDays(1)))
        End If
        Return Query("t.source='mt' and (t.start_date >= @p0 or ifnull(t.repeat,'')<>'')", ConvertFullDate(reminderDate))
    End Function

    ''' <summary>The tasks of the given sources that the user sees between startDate and finishDate.</summary>
    Public Function GetWebTaskList(pluginID As String, createdBy As Long, sources() As String, taskMode As String, taskKey As String, userID As Long, startDate As Date, finishDate As Date,
                                   reminderDate As Date, roomKey As String, needTodayClosedTasks As Boolean, duration As Integer) As List(Of OTProjectTaskArgs)
        Dim tasks = GetProjectTaskList(userID, #1/1/1900#, If(String.IsNullOrEmpty(roomKey), Nothing, {roomKey}))
        If sources.Contains(TaskSource.Leave) Then tasks.AddRange(Query("t.source='le' and (@p0=2 or t.duration=@p0)", duration))
        Return tasks.Where(Function(t) sources.Contains(t.Source) AndAlso (Not t.IsClosed OrElse needTodayClosedTasks) AndAlso
                                      (finishDate.Year <= 1900 OrElse t.StartDate <= finishDate) AndAlso (startDate.Year <= 1900 OrElse t.FinishDate >= startDate OrElse t.FinishDate.Year <= 1900)).ToList()
    End Function

#Region "Leave"
    Private Shared Function ZoneDay(day As Date, clientTimeZone As String) As Date
        Dim d = day.Date
        DbCommon.ConvertToZoneDate(clientTimeZone, d)
        Return d
    End Function

    ''' <summary>The leaves (source "le") between startDate and endDate of the user, or of the granted users when given.</summary>
    Public Function GetLeaveList(userID As Long, startDate As Date, endDate As Date, Optional departmentname As String = "", Optional grantUsers() As Long = Nothing, Optional clientTimeZone As String = "") As List(Of OTProjectTaskArgs)
        Dim users = If(grantUsers IsNot Nothing AndAlso grantUsers.Length > 0, grantUsers, {userID})
        Return Query("t.source='le' and t.start_date < @p0 and t.finish_date >= @p1 and t.created_by in (" & Params(users.Length, 2) & ")",
                     {CObj(ConvertFullDate(ZoneDay(endDate, clientTimeZone).AddDays(1))), ConvertFullDate(ZoneDay(startDate, clientTimeZone))}.Concat(users.Cast(Of Object)).ToArray())
    End Function

    ''' <summary>Who is on leave today (Type "D1") and on the next working day ("D2").</summary>
    Public Function GetLeaveListByTodayTomorrow(Optional grantUsers() As Long = Nothing, Optional nextWorkingDay As Date = #1/1/1900#, Optional clientTimeZone As String = "") As List(Of UserLeaveArgs)
        Dim result As New List(Of UserLeaveArgs)
        For Each d In {("D1", Today), ("D2", If(nextWorkingDay.Year > 1900, nextWorkingDay, Today.AddDays(1)))}
            Dim dayStart = ZoneDay(d.Item2, clientTimeZone)
            Dim leaves = Query("t.source='le' and t.task_status='1' and t.start_date < @p0 and t.finish_date >= @p1", ConvertFullDate(dayStart.AddDays(1)), ConvertFullDate(dayStart))
            result.AddRange(leaves.Where(Function(l) grantUsers Is Nothing OrElse grantUsers.Contains(l.CreatedBy)).Select(Function(l) l.CreatedBy).Distinct().Select(Function(u) New UserLeaveArgs With {.Type = d.Item1, .UserID = u}))
        Next
        Return result
    End Function

    ''' <summary>True when the user already has a leave of this duration type that overlaps the dates.</summary>
    Public Function CheckAlreadyLeaveExists(userID As Long, startDate As Date, finishDate As Date, durationType As Long) As Boolean
        Return Query("t.source='le' and t.created_by=@p0 and t.duration=@p1 and t.start_date < @p2 and t.finish_date > @p3",
                     userID, durationType, ConvertFullDate(finishDate), ConvertFullDate(startDate)).Count > 0
    End Function

    Public Sub UpdateLeaveStatus(userID As Long, leaveID As Long, statusID As Long)
        OTDB.Execute("update om_project_task set task_status=@p0, percentage_complete=@p4, modified_by=@p1, modified_date=@p2 where task_id=@p3 and source='le'", CStr(statusID), userID, ConvertFullDate(Now.ToUniversalTime), leaveID, statusID)
    End Sub

    Public Sub UpdateLeaveStatusAndComments(userID As Long, leaveID As Long, statusID As Long, comments As String)
        UpdateLeaveStatus(userID, leaveID, statusID)
        OTDB.Execute("update om_project_task set notes=@p0 where task_id=@p1", comments, leaveID)
    End Sub
#End Region
End Class

''' <summary>For a leave: Flag is its leave type (the task status id), BeneficiaryID its approver (the assignee), LeaveStatus the approval state (task_status: "1" accepted; the clients read it as the percentage, as the leave was sent).</summary>
Partial Public Class OTProjectTaskArgs
    Public Flag As Long
    Public BeneficiaryID As Long
    Public LeaveStatus As String = String.Empty
End Class

Public Class OTTaskStatusArgs
    Public TaskStatusId As Long
    Public TaskStatusName As String = String.Empty
    Public TextColor As String = String.Empty
    Public BgColor As String = String.Empty
    Public IsClosed As Boolean
    Public SystemDefined As String = String.Empty
    Public ModifiedDate As Date
    Public Source As String = String.Empty
End Class

Public Class OTTaskStatus
    ''' <summary>The statuses of a source ("" tasks, "le" leave types).</summary>
    Public Function GetTaskStatusList(source As String) As List(Of OTTaskStatusArgs)
        Dim dt = OTDB.Select("select * from om_task_status where ifnull(source,'')=@p0 order by status_id", If(source, ""))
        Return (From r In dt.AsEnumerable() Select New OTTaskStatusArgs With {.TaskStatusId = OTProjectTask.Val(Of Long)(r, "status_id"),
            .TaskStatusName = OTProjectTask.Val(Of String)(r, "status_name"), .TextColor = OTProjectTask.Val(Of String)(r, "text_color"),
            .BgColor = OTProjectTask.Val(Of String)(r, "bg_color"), .IsClosed = OTProjectTask.Val(Of Boolean)(r, "is_closed"),
            .SystemDefined = OTProjectTask.Val(Of String)(r, "system_defined"), .ModifiedDate = OTProjectTask.Val(Of Date)(r, "modified_date"),
            .Source = OTProjectTask.Val(Of String)(r, "source")}).ToList()
    End Function

    ''' <summary>The id of the system-defined status ("O" open, "C" closed, "H" hold) of a source; 0 if none.</summary>
    Public Function GetTaskStatusID(systemDefined As String, source As String) As Long
        Return GetTaskStatusList(source).Where(Function(s) s.SystemDefined = systemDefined).Select(Function(s) s.TaskStatusId).FirstOrDefault()
    End Function

    ''' <summary>Replaces the statuses of each source given (the leave types are sent as a whole list).</summary>
    Public Sub AddTaskStatus(args As List(Of OTTaskStatusArgs))
        For Each src In args.Select(Function(a) If(a.Source, "")).Distinct()
            Dim keep = args.Where(Function(a) If(a.Source, "") = src AndAlso a.TaskStatusId > 0).Select(Function(a) a.TaskStatusId).ToList()
            For Each old In GetTaskStatusList(src).Where(Function(s) Not keep.Contains(s.TaskStatusId))
                OTDB.Execute("delete from om_task_status where status_id=@p0", old.TaskStatusId)
            Next
        Next
        For Each a In args
            Dim vals As Object() = {a.TaskStatusName, a.TextColor, a.BgColor, CBit(a.IsClosed), a.SystemDefined, ConvertFullDate(Now.ToUniversalTime), If(a.Source, ""), a.TaskStatusId}
            If a.TaskStatusId > 0 AndAlso OTDB.Select("select status_id from om_task_status where status_id=@p0", a.TaskStatusId).Rows.Count > 0 Then
                OTDB.Execute("update om_task_status set status_name=@p0, text_color=@p1, bg_color=@p2, is_closed=@p3, system_defined=@p4, modified_date=@p5, source=@p6 where status_id=@p7", vals)
            Else
                OTDB.Execute("insert into om_task_status (status_name, text_color, bg_color, is_closed, system_defined, modified_date, source) values (@p0,@p1,@p2,@p3,@p4,@p5,@p6)", vals.Take(7).ToArray())
            End If
        Next
    End Sub
End Class

Public Class OTWorkflowArgs
    Public WorkflowID As Long
    Public WorkflowName As String = String.Empty
    Public Description As String = String.Empty
    Public ConditionType As String = String.Empty
    Public ConditionMessage As String = String.Empty
    Public WhenType As String = String.Empty
    Public ActionType As String = String.Empty
    Public ActionMessage As String = String.Empty
    Public StartDate As Date
    Public Repeat As String = String.Empty
    Public IsActive As Boolean = True
    Public CreatedBy As Long
    Public CreatorName As String = String.Empty
    Public CreatedDate As Date
    Public ModifiedBy As Long
    Public ModifiedDate As Date
    Public ErrorMessage As String = String.Empty
    Public MessageID As String = String.Empty
    Public RepeatDate As Date
    Public RepeatBalance As Long
End Class

Public Class OTWorkflowUserArgs
    Public WorkflowID As Long
    Public UserID As Long
    Public Type As String
    Public Key As String
End Class

Public Class OTWorkflow
    Private Shared Function Query(where As String, ParamArray values() As Object) As List(Of OTWorkflowArgs)
        Dim dt = OTDB.Select("select * from om_workflow where " & where, values)
        Return (From r In dt.AsEnumerable() Select New OTWorkflowArgs With {.WorkflowID = OTProjectTask.Val(Of Long)(r, "workflow_id"),
            .WorkflowName = OTProjectTask.Val(Of String)(r, "workflow_name"), .Description = OTProjectTask.Val(Of String)(r, "description"),
            .ConditionType = OTProjectTask.Val(Of String)(r, "condition_type"), .ConditionMessage = OTProjectTask.Val(Of String)(r, "condition_message"),
            .WhenType = OTProjectTask.Val(Of String)(r, "when_type"), .ActionType = OTProjectTask.Val(Of String)(r, "action_type"),
            .ActionMessage = OTProjectTask.Val(Of String)(r, "action_message"), .StartDate = OTProjectTask.Val(Of Date)(r, "start_date"),
            .Repeat = If(OTProjectTask.Val(Of String)(r, "repeat"), ""), .IsActive = OTProjectTask.Val(Of Boolean)(r, "is_active"),
            .CreatedBy = OTProjectTask.Val(Of Long)(r, "created_by"), .CreatedDate = OTProjectTask.Val(Of Date)(r, "created_date"),
            .ModifiedBy = OTProjectTask.Val(Of Long)(r, "modified_by"), .ModifiedDate = OTProjectTask.Val(Of Date)(r, "modified_date"),
            .ErrorMessage = If(OTProjectTask.Val(Of String)(r, "error_message"), ""), .MessageID = If(OTProjectTask.Val(Of String)(r, "message_id"), ""),
            .RepeatDate = OTProjectTask.Val(Of Date)(r, "repeat_date"), .RepeatBalance = OTProjectTask.Val(Of Long)(r, "repeat_balance")}).ToList()
    End Function

    ''' <summary>Inserts (WorkflowID 0) or updates a workflow; returns its id.</summary>
    Public Function AddWorkflow(a As OTWorkflowArgs) As Long
        Dim now = ConvertFullDate(Date.Now.ToUniversalTime)
        If a.WorkflowID > 0 AndAlso GetWorkflow(a.WorkflowID) IsNot Nothing Then
            OTDB.Execute("update om_workflow set workflow_name=@p0, description=@p1, condition_type=@p2, condition_message=@p3, when_type=@p4, action_type=@p5, action_message=@p6, start_date=@p7, repeat=@p8, modified_by=@p9, modified_date=@p10, error_message=@p11 where workflow_id=@p12",
                         a.WorkflowName, a.Description, a.ConditionType, a.ConditionMessage, a.WhenType, a.ActionType, a.ActionMessage, ConvertFullDate(a.StartDate), a.Repeat, a.ModifiedBy, now, a.ErrorMessage, a.WorkflowID)
            Return a.WorkflowID
        End If
        OTDB.Execute("insert into om_workflow (workflow_name, description, condition_type, condition_message, when_type, action_type, action_message, start_date, repeat, is_active, created_by, created_date, modified_by, modified_date, error_message, message_id, repeat_date, repeat_balance) values (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,1,@p9,@p10,@p9,@p10,@p11,@p12,'1900-01-01',0)",
                     a.WorkflowName, a.Description, a.ConditionType, a.ConditionMessage, a.WhenType, a.ActionType, a.ActionMessage, ConvertFullDate(a.StartDate), a.Repeat, a.CreatedBy, now, a.ErrorMessage, a.MessageID)
        Return CLng(OTDB.Select("select max(workflow_id) from om_workflow").Rows(0)(0))
    End Function

    ''' <summary>Deletes the workflow and records the deletion (type "WF") for its creator.</summary>
    Public Sub DeleteWorkflow(userID As Long, workflowID As Long)
        OTDB.Execute("delete from om_workflow where workflow_id=@p0", workflowID)
        Call New OTDeletedTask().AddDeletedTask({workflowID}, userID, DeleteEventType.Workflow)
    End Sub

    Public Function GetWorkflow(workflowID As Long) As OTWorkflowArgs
        Return Query("workflow_id=@p0", workflowID).FirstOrDefault()
    End Function

    ''' <summary>The user's workflows changed after syncDate.</summary>
    Public Function GetWorkflows(userID As Long, Optional syncDate As Date = #1/1/1900#) As List(Of OTWorkflowArgs)
        Return Query("created_by=@p0 and modified_date > @p1", userID, ConvertFullDate(syncDate))
    End Function

    ''' <summary>One page of the workflows of the listed users, filtered by name; CreatorName from the users given.</summary>
    Public Function GetAllWorkflows(users() As BELREDOR.CALTANIA.DTO.User, userIDs() As Long, searchValue As String, pageIndex As Integer, pageCount As Integer) As List(Of OTWorkflowArgs)
        Dim ids = If(userIDs, {})
        Dim list = Query("1=1 order by workflow_id desc").Where(Function(w) ids.Contains(w.CreatedBy) AndAlso (String.IsNullOrEmpty(searchValue) OrElse w.WorkflowName.IndexOf(searchValue, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
        If pageCount > 0 Then list = list.Skip(Math.Max(pageIndex, 0) * pageCount).Take(pageCount).ToList()
        For Each w In list
            Dim creator = If(users, {}).FirstOrDefault(Function(u) u IsNot Nothing AndAlso u.UserID = w.CreatedBy)
            If creator IsNot Nothing Then w.CreatorName = creator.DisplayName
        Next
        Return list
    End Function

    ''' <summary>Active workflows due on or after reminderDate, or repeating.</summary>
    Public Function GetUpcomingWorkflows(reminderDate As Date) As List(Of OTWorkflowArgs)
        Return Query("is_active=1 and (start_date >= @p0 or ifnull(repeat,'')<>'' or (repeat_balance > 0 and repeat_date >= @p0))", ConvertFullDate(reminderDate))
    End Function

    Public Function GetCreatedBy(workflowID As Long) As Long
        Dim w = GetWorkflow(workflowID)
        Return If(w Is Nothing, 0, w.CreatedBy)
    End Function

    Public Function GetErrorMessage(workflowID As Long) As String
        Dim w = GetWorkflow(workflowID)
        Return If(w Is Nothing, String.Empty, w.ErrorMessage)
    End Function

    Public Sub UpdateWorkflowActive(userID As Long, workflowID As Long, isActive As Boolean)
        OTDB.Execute("update om_workflow set is_active=@p0, modified_by=@p1, modified_date=@p2 where workflow_id=@p3", CBit(isActive), userID, ConvertFullDate(Now.ToUniversalTime), workflowID)
    End Sub

    Public Sub UpdateWorkflowErrorMessage(workflowID As Long, errorMessage As String)
        OTDB.Execute("update om_workflow set error_message=@p0, modified_date=@p1 where workflow_id=@p2", errorMessage, ConvertFullDate(Now.ToUniversalTime), workflowID)
    End Sub

    ''' <summary>Records the next run of a repeating workflow and counts it down.</summary>
    Public Sub UpdateWorkflowRepeatDate(workflowID As Long, repeatDate As Date)
        OTDB.Execute("update om_workflow set repeat_date=@p0, repeat_balance=max(ifnull(repeat_balance,0)-1,0) where workflow_id=@p1", ConvertFullDate(repeatDate), workflowID)
    End Sub
End Class

End Namespace

Namespace OutputCalendar
''' <summary>
''' The fields 024 (BuiltInTask.ConvertReminderUser) fills for a reminder's users, beside the task follower fields.
''' </summary>
Partial Public Class ProjectTaskUserResponse
    Public TaskID As Long
    Public UserID As Long
    Public EmployeeNo As String
    Public Username As String
    Public DisplayName As String
End Class
End Namespace

Namespace OutputCalendar
Partial Public Class ProjectTasks
    ''' <summary>Fills this response from a task row and its assignee, creator, last editor and originator (each may be Nothing).</summary>
    Public Function FromProjectTask(t As OTProjectTaskArgs, assignee As BELREDOR.CALTANIA.DTO.User, creator As BELREDOR.CALTANIA.DTO.User,
                                    modifier As BELREDOR.CALTANIA.DTO.User, originator As BELREDOR.CALTANIA.DTO.User) As ProjectTasks
        task_id = t.TaskID : project_id = CStr(t.ProjectID) : task_type_id = t.TaskTypeID : task_number = t.TaskNumber : name = t.TaskName
        chatroom_key = t.ChatRoomKey : groupchat_key = t.GroupChatKey : description = t.Description : duration = t.Duration
        task_status_id = t.TaskStatusID : task_status = t.TaskStatus : start_date = ConvertFullDate(t.StartDate) : finish_date = ConvertFullDate(t.FinishDate)
        estimated_hours = t.EstimatedHours : is_closed = CShort(CBit(t.IsClosed)) : parent_task_id = t.ParentTaskID : notes = t.Notes : worked_hours = t.WorkedHours
        is_parent = CShort(CBit(t.IsParent)) : has_comments = CShort(CBit(t.HasComments)) : has_attachments = CShort(CBit(t.HasAttachments))
        created_by = t.CreatedBy : created_date = ConvertFullDate(t.CreatedDate) : last_updated_by = t.ModifiedBy : last_updated_date = ConvertFullDate(t.ModifiedDate)
        task_priority = t.TaskPriority : assignee_id = t.AssigneeID : repeat = t.Repeat : order_id = t.SortOrder : percentage_complete = CShort(t.PercentageComplete)
        source = t.Source : attachment_files = t.AttachmentFiles : originated_by = t.OriginatedBy : notify_message = t.NotifyMessage : is_workflow = CStr(CBit(t.IsWorkflow))
        If assignee IsNot Nothing Then assignee_name = assignee.DisplayName : assignee_username = assignee.LoginName
        If creator IsNot Nothing Then created_by_name = creator.DisplayName : created_by_username = creator.LoginName
        If modifier IsNot Nothing Then last_updated_by_name = modifier.DisplayName : last_updated_by_username = modifier.LoginName
        If originator IsNot Nothing Then originated_by_name = originator.DisplayName : originated_by_username = originator.LoginName
        Return Me
    End Function
End Class

''' <summary>The year a holiday of the calendar settings belongs to (BuiltInTask.GetCalendarTasks lists one year's holidays).</summary>
Partial Public Class HolidaysArgs
    Public FiscalYear As Integer
End Class
End Namespace

Namespace OutputCalendar
Partial Public Class OTUserMap
    ''' <summary>The server user whose cloud sign-in token this is (0 if none); 024's WallToken reads it.</summary>
    Public Function GetOMUserID(token As String) As Long
        Dim dt = OTDB.Select("select om_user_id from om_ot_user_map where token=@p0", If(token, ""))
        Return If(dt.Rows.Count = 0, 0, CLng(dt.Rows(0)(0)))
    End Function
End Class
End Namespace
