' Tracks which tasks have been deleted for which users, one row per user and task in
' om_deleted_task with the deletion time, so a sync can list a user's deletions since a given
' date. Each AddDeletedTask overload first reads the rows already stored for its tasks or users.
' It then appends an INSERT only for missing user and task pairs, stamped with the current UTC
' time, and runs the collected statements through OTDB.Execute. The DeleteTasks overloads remove
' rows for specific users, or prune rows older than one year.
Namespace DB.SQLite
    Public Class OTDeletedTask
        ''' <summary>
        ''' With the default date the year is not above 1900, so every deletion for the user is
        ''' returned; otherwise only rows strictly later than syncDate are kept, compared as
        ''' ConvertFullDate strings.
        ''' </summary>
        Public Function GetDeletedTasks(omUserID As Long, Optional syncDate As Date = #1/1/1900#) As Long()
            Dim sql As String
            If syncDate.Year > 1900 Then
                sql = String.Format("select task_id from om_deleted_task where om_user_id={0} and deleted_date > '{1}' order by task_id",
            omUserID, DbCommon.ConvertFullDate(syncDate))
            Else
                sql = String.Format("select task_id from om_deleted_task where om_user_id={0} order by task_id",
            omUserID)
            End If
            Dim t As DataTable = OTDB.Select(sql)
            Dim r = From row In t Select row.Field(Of Long)("task_id")
            Return r.ToArray
        End Function

        ''' <summary>
        ''' Returns the rows for all users of the given task ids, which the Add overloads use to
        ''' skip pairs that already exist.
        ''' </summary>
        Public Function GetDeletedTasks(tasks As Long()) As List(Of OTDeletedTaskArgs)
            Dim sql As String = String.Format("select * from om_deleted_task where task_id in ({0}) ",
                                                    String.Join(",", tasks))
            Dim t As DataTable = OTDB.Select(sql)
            Return (From row In t Select AssignArg(row)).ToList
        End Function

        ''' <summary>
        ''' Unlike GetDeletedTasks, the optional date filter here is inclusive (&gt;=) and uses
        ''' ConvertDate rather than ConvertFullDate.
        ''' </summary>
        Public Function GetDeletedTaskUsers(taskID As Long,
                                            Optional whichDate As Date = #1/1/1900#) As List(Of Long)
            Dim str As String = String.Empty
            If whichDate.Year > 1900 Then
                str = String.Format(" and deleted_date >= '{0}'", DbCommon.ConvertDate(whichDate))
            End If
            Dim sql As String = String.Format("select * from om_deleted_task where task_id = {0} {1}",
                                              taskID, str)
            Dim t As DataTable = OTDB.Select(sql)
            Dim r = From row In t Select row.Field(Of Long)("om_user_id")

            Return r.ToList
        End Function

        ''' <summary>
        ''' Converts one om_deleted_task row into its args object.
        ''' </summary>
        Private Function AssignArg(r As DataRow) As OTDeletedTaskArgs
            Dim t As OTDeletedTaskArgs = New OTDeletedTaskArgs()
            t.TaskID = CLng(r("task_id"))
            t.UserID = CLng(r("om_user_id"))
            t.DeletedDate = CDate(r("deleted_date"))
            Return t
        End Function

        ''' <summary>
        ''' Marks many tasks as deleted for a single user; the existing rows are loaded once before
        ''' the loop, not after each insert.
        ''' </summary>
        Public Sub AddDeletedTask(taskIDs As Long(), omUserID As Long)
            Dim sb As New Text.StringBuilder
            Dim l As List(Of OTDeletedTaskArgs) = GetDeletedTasks(taskIDs)
            If l Is Nothing Then l = New List(Of OTDeletedTaskArgs)
            For Each ID In taskIDs
                Dim item = ID
                ' Count = Nothing compares the count with 0, so an INSERT is added only when no
                ' row exists yet for this task and user.
                If l.Where(Function(t) t.TaskID = item AndAlso t.UserID = omUserID).Count = Nothing Then
                    sb.AppendFormat("INSERT INTO om_deleted_task (om_user_id, task_id, deleted_date) VALUES  ({0}, {1}, '{2}');",
                    omUserID,
                    item,
                    DbCommon.ConvertFullDate(Now.ToUniversalTime))
                End If
            Next
            If sb.Length > 0 Then OTDB.Execute(sb.ToString)
        End Sub

        ''' <summary>
        ''' Marks one task as deleted for many users; existing users are read with no date filter,
        ''' so any earlier row for a user blocks a new one.
        ''' </summary>
        Public Sub AddDeletedTask(taskID As Long, userIDs As List(Of Long))
            Dim sb As New Text.StringBuilder
            Dim existDeletedUsers As List(Of Long) = GetDeletedTaskUsers(taskID)
            For Each u In userIDs
                If existDeletedUsers.Contains(u) = False Then
                    sb.AppendFormat("INSERT INTO om_deleted_task (om_user_id, task_id, deleted_date) VALUES  ({0}, {1}, '{2}');",
                    u,
                    taskID,
                    DbCommon.ConvertFullDate(Now.ToUniversalTime))
                End If
            Next
            If sb.Length > 0 Then OTDB.Execute(sb.ToString)
        End Sub

        ''' <summary>
        ''' Check deleted task by given arguments of tasks
        ''' </summary>
        ''' <param name="oTaskArgs">Generally in Sync Out</param>
        ''' <param name="followersWithTaskID">Format: Split("||")(0) = task_id, Split("||")(1) = user ids. Users are spilt with commas</param>
        Public Sub AddDeletedTask(oTaskArgs As List(Of OTProjectTaskArgs),
                                  oTaskUserArgs As List(Of OTProjectTaskUserArgs),
                                  followersWithTaskID As List(Of String))
            ' For each task the users are its followers, its creator and its assignee if positive,
            ' with duplicates removed; e.g. followers "12||3,4", creator 4 and assignee 7 give
            ' users 3, 4 and 7 for task 12.
            Dim sb As New Text.StringBuilder
            Dim allTasks As Long() = (From t In oTaskArgs Select t.TaskID).ToArray
            Dim oExistingTasks As List(Of OTDeletedTaskArgs) = GetDeletedTasks(allTasks)
            Dim itemCount As Int16
            Dim userIDs As New List(Of Long)
            If oExistingTasks Is Nothing Then oExistingTasks = New List(Of OTDeletedTaskArgs)
            Dim taskUserIDs As String()
            For Each oTask In oTaskArgs
                Dim item = oTask
                userIDs = New List(Of Long)
                ' Matching on "12||" rather than "12" keeps entries of task 120 from being taken
                ' for task 12.
                taskUserIDs = (From u In followersWithTaskID Where u.StartsWith(String.Format("{0}||", item.TaskID)) Select Split(u, "||")(1)).ToArray
                If taskUserIDs IsNot Nothing AndAlso taskUserIDs.Count > 0 Then
                    For Each userString In taskUserIDs
                        userIDs.AddRange((From u In userString.Split(","c) Select CLng(u)).ToArray)
                    Next
                End If
                userIDs.Add(item.CreatedBy)
                If item.AssigneeID > 0 Then userIDs.Add(item.AssigneeID)
                userIDs = (From u In userIDs Distinct).ToList
                For Each uid In userIDs
                    If oExistingTasks.Where(Function(t) t.TaskID = item.TaskID AndAlso t.UserID = uid).Count = Nothing Then
                        sb.AppendFormat("INSERT INTO om_deleted_task (om_user_id, task_id, deleted_date) VALUES  ({0}, {1}, '{2}');",
                    uid,
                    item.TaskID,
                    DbCommon.ConvertFullDate(Now.ToUniversalTime))
                        ' Statements are sent in batches of 50; assigning Nothing to the counter
                        ' resets it to 0 for the next batch.
                        itemCount = itemCount + 1
                        If itemCount = 50 Then
                            OTDB.Execute(sb.ToString)
                            sb.Clear()
                            itemCount = Nothing
                        End If
                    End If
                Next
            Next
            ' Sends the last batch of fewer than 50 statements.
            If sb.Length > 0 Then OTDB.Execute(sb.ToString)
        End Sub

        ''' <summary>
        ''' Get last delete date
        ''' </summary>
        Public Function GetLastDeletedDate(omUserID As Long) As Date
            ' Returns the newest deletion time for the user; with no rows FirstOrDefault yields
            ' the default Date value.
            Dim sql As String = String.Format("select deleted_date from om_deleted_task where om_user_id={0} order by deleted_date desc limit 1 ",
                                              omUserID)
            Dim t As DataTable = OTDB.Select(sql)
            Dim r = (From row In t Select row.Field(Of Date)("deleted_date")).FirstOrDefault
            Return r
        End Function

        Public Sub DeleteTasks(taskId As Long, omUserID As Long)
            Dim sql As String = String.Format("DELETE FROM om_deleted_task where om_user_id={0} and task_id={1}",
                                              omUserID, taskId)
            OTDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Removes the deletion rows of one task for the listed users in a single statement.
        ''' </summary>
        Public Sub DeleteTasks(taskId As Long, userIDs As List(Of Long))
            Dim sql As String = String.Format("DELETE FROM om_deleted_task where task_id={0} and om_user_id in ({1})",
                                              taskId, String.Join(",", userIDs))
            OTDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Purges deletion records older than one year before now.
        ''' </summary>
        Public Sub DeleteTasks()
            Dim sql As String = String.Format("delete from om_deleted_task where deleted_date < '{0}'",
DbCommon.ConvertDate(DateAdd(DateInterval.Year, -1, Now)))
            OTDB.Execute(sql)
        End Sub
    End Class

    ''' <summary>
    ''' One om_deleted_task row: the task, the user it was deleted for and when.
    ''' </summary>
    Public Class OTDeletedTaskArgs
        Public TaskID As Long
        Public UserID As Long
        Public DeletedDate As Date
    End Class

    Public Class OTAddBulkDeletedTaskArgs
        Public TaskID As Long
        Public UserIDs As List(Of Long)
    End Class
End Namespace
