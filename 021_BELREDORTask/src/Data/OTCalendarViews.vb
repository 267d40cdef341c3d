' The calendar's and the leave plug-in's uses of the task table (callers: 001 ReminderActions, AddMeeting,
' CalendarMonthView, frmReminder, ReminderNotification; 005 LeaveActions, LeaveManagement). Events are tasks by
' source: "mt" meeting, "le" leave, "" task, "ot" OutputTime task. A leave's type is its task status id, its approval state (012 DTO.LeaveStatus) its percentage.
Namespace Global.BELREDOR
    Partial Public Class OTProjectTask
        Private Const LeavePending As Long = 0, LeaveCancelRequest As Long = 3

        ''' <summary>Events of the calendar range: the given sources, overlapping start..finish (1900 leaves a side open),
        ''' due to remind on or before reminderDate's day when it is set; closed ones only when closed today and asked for; in a room view
        ''' ("C"/"B") those of the room's users; on "M" the user's own (assignee, creator or follower).</summary>
        Public Function GetMeetingList(OTDB As OTDatabase, sources As String(), taskMode As String, taskKey As String, userID As Long,
                                       startDate As DateTime, finishDate As DateTime, reminderDate As DateTime, projectKey As String,
                                       needTodayClosedTasks As Boolean, duration As Short, displayName As String, roomUsers As Long()) As List(Of OTProjectTaskArgs)
            Dim where As New StringBuilder("where 1=1")
            Dim values As New List(Of Object)
            Dim add = Sub(cond As String, value As Object)
                          where.Append(" and " & cond.Replace("@v", "@p" & values.Count))
                          values.Add(value)
                      End Sub
            If sources IsNot Nothing AndAlso sources.Length > 0 Then where.Append(" and t.source in ('" & String.Join("','", sources.Select(Function(s) DbCommon.ToSQL(s))) & "')")
            If finishDate.Year > 1900 Then add("substr(t.start_date,1,10)<=@v", DbCommon.ConvertDate(finishDate))
            If startDate.Year > 1900 Then add("(substr(t.finish_date,1,10)>=@v or ifnull(t.repeat,'')<>'')", DbCommon.ConvertDate(startDate))
            If reminderDate.Year > 1900 Then add("t.reminder_date>'1900-01-01 00:00:00' and substr(t.reminder_date,1,10)<=@v", DbCommon.ConvertDate(reminderDate))
            If duration > 0 Then add("t.duration=@v", duration)
            add("(t.is_closed=0 or (@v=1 and substr(t.modified_date,1,10)='" & DbCommon.ConvertDate(Now) & "'))", If(needTodayClosedTasks, 1, 0))
            If (taskMode = TaskModes.PROJECT OrElse taskMode = TaskModes.BOTH_PROJECT) AndAlso roomUsers IsNot Nothing AndAlso roomUsers.Length > 0 Then
                where.Append(" and (t.assignee_id in (" & String.Join(",", roomUsers) & ") or t.created_by in (" & String.Join(",", roomUsers) & "))")
            ElseIf taskKey = TaskTypes.MyTask Then
                add("(t.assignee_id=@v or t.created_by=@v or exists (select 1 from om_project_task_users u where u.server_task_id=t.server_task_id and u.source=t.source and u.remote_server_id=t.remote_server_id and u.user_id=@v))", userID)
            End If
            Return ToList(OTDB.SelectWith(TaskSelect & where.ToString() & " order by t.start_date", values.ToArray()))
        End Function

        ''' <summary>Open calendar events from today on: "M" the user's own, "A" all.</summary>
        Public Function GetProjectMeetingCount(OTDB As OTDatabase, userID As Long, projectKey As String) As List(Of OTTaskCountArgs)
            Dim events = GetMeetingList(OTDB, Nothing, TaskModes.DEFAULT, TaskTypes.AllTask, userID, Today, New DateTime(1900, 1, 1), New DateTime(1900, 1, 1), projectKey, False, 0, "", Nothing)
            Dim mine = GetMeetingList(OTDB, Nothing, TaskModes.DEFAULT, TaskTypes.MyTask, userID, Today, New DateTime(1900, 1, 1), New DateTime(1900, 1, 1), projectKey, False, 0, "", Nothing)
            Return New List(Of OTTaskCountArgs) From {New OTTaskCountArgs With {.Type = TaskTypes.MyTask, .Count = mine.Count},
                                                      New OTTaskCountArgs With {.Type = TaskTypes.AllTask, .Count = events.Count}}
        End Function

        Public Function CheckTaskClosed(OTDB As OTDatabase, serverTaskID As Long, Optional remoteServerID As Long = 0) As Boolean
            Return OTDB.SelectWith("select 1 from om_project_task where server_task_id=@p0 and remote_server_id=@p1 and is_closed=1", serverTaskID, remoteServerID).Rows.Count > 0
        End Function

        ''' <summary>Removes the meetings finished more than the given days ago; keys: their group chat keys.</summary>
        Public Sub DeleteFinishedMeetings(OTDB As OTDatabase, ByRef keys As String(), days As Integer, Optional remoteServerID As Long = 0)
            Dim before = DbCommon.ConvertDate(Now.AddDays(-days))
            Dim old = ToList(OTDB.SelectWith(TaskSelect & "where t.source='mt' and ifnull(t.repeat,'')='' and t.finish_date>'1900-01-02' and substr(t.finish_date,1,10)<@p0 and t.remote_server_id=@p1", before, remoteServerID))
            keys = old.Select(Function(t) t.GroupChatKey).Where(Function(k) Not String.IsNullOrEmpty(k)).ToArray()
            DeleteProjectTask(OTDB, old.Select(Function(t) t.ServerTaskID).ToArray(), "mt", remoteServerID)
        End Sub

        Public Sub DeletePastLeaves(OTDB As OTDatabase, days As Integer)
            Dim before = DbCommon.ConvertDate(Now.AddDays(-days))
            For Each rsid In GetRemoteServerIDs(OTDB)
                Dim ids = OTDB.SelectWith("select server_task_id from om_project_task where source='le' and remote_server_id=@p0 and substr(finish_date,1,10)<@p1", rsid, before).Rows.Cast(Of DataRow)().Select(Function(r) Lng(r, "server_task_id")).ToArray()
                DeleteProjectTask(OTDB, ids, "le", rsid)
            Next
        End Sub

        ''' <summary>Sets a reminder (or clears it with 1/1/1900) on one event.</summary>
        Public Sub UpdateReminderTime(OTDB As OTDatabase, serverTaskID As Long, reminderDate As DateTime, source As String, Optional remoteServerID As Long = 0)
            UpdateReminderTime(OTDB, {serverTaskID}, reminderDate, source, remoteServerID)
        End Sub

        Public Sub UpdateReminderTime(OTDB As OTDatabase, serverTaskIDs As Long(), reminderDate As DateTime, source As String, Optional remoteServerID As Long = 0)
            If serverTaskIDs.Length = 0 Then Return
            OTDB.ExecuteWith("update om_project_task set reminder_date=@p0 where server_task_id in (" & String.Join(",", serverTaskIDs) & ") and source=@p1 and remote_server_id=@p2", Sql(reminderDate), If(source, ""), remoteServerID)
        End Sub

        ''' <summary>The same for entries "serverTaskID||remoteServerID".</summary>
        Public Sub UpdateReminderTimeWithRemoteServer(OTDB As OTDatabase, keys As String(), reminderDate As DateTime, source As String)
            For Each k In keys
                Dim ids = Split(k, "||")
                UpdateReminderTime(OTDB, CLng(Val(ids(0))), reminderDate, source, If(ids.Length > 1, CLng(Val(ids(1))), 0))
            Next
        End Sub

        Public Sub UpdateLeaveStatus(OTDB As OTDatabase, serverTaskID As Long, source As String, statusID As Long, userID As Long, Optional remoteServerID As Long = 0)
            OTDB.ExecuteWith("update om_project_task set percentage_complete=@p0, modified_by=@p1, modified_date=@p2 where server_task_id=@p3 and source=@p4 and remote_server_id=@p5",
                             statusID, userID, Sql(Now), serverTaskID, If(source, "le"), remoteServerID)
        End Sub

        ''' <summary>Leave requests of others waiting for this approver (pending, or asking to cancel).</summary>
        Public Function GetLeavePendingList(OTDB As OTDatabase, userID As Long, displayName As String) As List(Of OTProjectTaskArgs)
            Return ToList(OTDB.SelectWith(TaskSelect & "where t.source='le' and t.percentage_complete in (" & LeavePending & "," & LeaveCancelRequest & ") and t.assignee_id=@p0 and t.created_by<>@p0 order by t.start_date", userID))
        End Function

        ''' <summary>How many of those come from the given users (the ones the client knows).</summary>
        Public Function GetLeavePendingCount(OTDB As OTDatabase, userID As Long, displayName As String, userIDs As IEnumerable(Of Long)) As Short
            Return CShort(GetLeavePendingList(OTDB, userID, displayName).Where(Function(t) t.RemoteServerID > 0 OrElse userIDs.Contains(t.CreatedBy)).Count())
        End Function

        ''' <summary>True when another leave of the user overlaps start..finish (not counting the leave being edited).</summary>
        Public Function CheckAlreadyLeaveExists(OTDB As OTDatabase, serverTaskID As Long, userID As Long, startDate As DateTime, finishDate As DateTime, duration As Long, Optional remoteServerID As Long = 0) As Boolean
            Return OTDB.SelectWith("select 1 from om_project_task where source='le' and server_task_id<>@p0 and created_by=@p1 and remote_server_id=@p2 and percentage_complete<>2 and start_date<@p3 and finish_date>@p4",
                                   serverTaskID, userID, remoteServerID, Sql(finishDate), Sql(startDate)).Rows.Count > 0
        End Function

        ''' <summary>The approver (assignee) of the user's latest leave; 0 when none.</summary>
        Public Function GetLastLeaveApprover(OTDB As OTDatabase, userID As Long) As Long
            Dim table = OTDB.SelectWith("select assignee_id from om_project_task where source='le' and created_by=@p0 order by created_date desc limit 1", userID)
            Return If(table.Rows.Count = 0, 0, Lng(table.Rows(0), "assignee_id"))
        End Function
    End Class

    Partial Public Class OTProjectTaskUsers
        ''' <summary>The user's type on the event's user list ("" when not on it).</summary>
        Public Function GetProjectTaskUserRole(OTDB As OTDatabase, serverTaskID As Long, userID As Long, Optional remoteServerID As Long = 0) As String
            Dim table = OTDB.SelectWith("select type from om_project_task_users where server_task_id=@p0 and user_id=@p1 and remote_server_id=@p2", serverTaskID, userID, remoteServerID)
            Return If(table.Rows.Count = 0, String.Empty, Str(table.Rows(0), "type"))
        End Function

        ''' <summary>The users notified of the user's latest leave (other than the user and the approver).</summary>
        Public Function GetLastLeaveNotifyUsers(OTDB As OTDatabase, userID As Long, Optional remoteServerID As Long = 0) As List(Of Long)
            Dim table = OTDB.SelectWith("select u.user_id from om_project_task_users u join (select server_task_id, assignee_id from om_project_task where source='le' and created_by=@p0 and remote_server_id=@p1 order by created_date desc limit 1) t on t.server_task_id=u.server_task_id where u.source='le' and u.remote_server_id=@p1 and u.user_id not in (0, @p0) and u.user_id<>t.assignee_id", userID, remoteServerID)
            Return (From r As DataRow In table.Rows Select Lng(r, "user_id")).ToList()
        End Function
    End Class

    Partial Public Class OTSettings
        ''' <summary>The settings of every remote server for a key, stored under "key_serverID".</summary>
        Public Function GetRemoteServerSettingValues(OTDB As OTDatabase, type As String) As List(Of OTSettingArgs)
            Return (From r As DataRow In OTDB.SelectWith("select * from om_task_settings where type like @p0", type & "%").Rows
                    Where Str(r, "type").StartsWith(type & "_") Select New OTSettingArgs With {.Type = Str(r, "type"), .Value = Str(r, "value")}).ToList()
        End Function
    End Class
End Namespace
