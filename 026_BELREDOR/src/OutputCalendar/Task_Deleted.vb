' Keeps per-user records of deleted tasks in om_deleted_task, one row per task, user and type
' string, each stamped with the UTC time it was added. Sync callers use these rows to learn which
' tasks disappeared for a user since a date. Each AddDeletedTask overload first reads the existing
' rows and inserts only the missing task-user-type combinations, sending the inserts as
' semicolon-separated batches. The DeleteTasks overloads remove rows for one user, for a list of
' users, or older than one year. A type of Nothing is treated as the empty string.
Namespace OutputCalendar
Public Class OTDeletedTask
    Public Function GetDeletedTasks(ByVal omUserID As Long, Optional ByVal syncDate As Date = #12/30/1899#,
                                    Optional ByVal type As String = "") As Long()
        If type Is Nothing Then type = ""
        Dim sql As String

        ' The default date falls before 1900, so no date filter applies; otherwise only rows
        ' deleted strictly after syncDate are returned, ordered by task id.
        If (syncDate.Year > 1900) Then
            sql = String.Format("select task_id from om_deleted_task where om_user_id={0} and deleted_date > '{1}' and type='{2}' order by task_id", omUserID, ConvertFullDate(syncDate), ToSQL(type))
        Else
            sql = String.Format("select task_id from om_deleted_task where om_user_id={0} and type='{1}' order by task_id", omUserID, ToSQL(type))
        End If

        Dim dt = OTDB.Select(sql)
        Return (From row In dt.AsEnumerable() Select row.Field(Of Long)("task_id")).ToArray()
    End Function

    ''' <summary>
    ''' Returns rows for every user, which the AddDeletedTask overloads use to skip combinations
    ''' already recorded.
    ''' </summary>
    Public Function GetDeletedTasks(ByVal tasks() As Long, Optional ByVal type As String = "") As List(Of OTDeletedTaskArgs)
        If type Is Nothing Then type = ""
        Dim sql As String = String.Format("select * from om_deleted_task where task_id in ({0}) and type='{1}'", String.Join(",", tasks), ToSQL(type))
        Dim dt = OTDB.Select(sql)
        Return (From row In dt.AsEnumerable() Select AssignArg(row)).ToList
    End Function

    Public Function GetDeletedTaskUsers(ByVal taskID As Long, Optional ByVal whichDate As Date = #12/30/1899#, Optional ByVal type As String = "") As List(Of Long)
        Dim condDate = String.Empty
        If type Is Nothing Then type = ""
        ' Unlike GetDeletedTasks, this filter is inclusive and formats the date with ConvertDate
        ' instead of ConvertFullDate.
        If (whichDate.Year > 1900) Then
            condDate = String.Format(" and deleted_date >= '{0}'", ConvertDate(whichDate))
        End If
        Dim sql = String.Format("select * from om_deleted_task where task_id = {0} {1} and type='{2}'", taskID, condDate, ToSQL(type))
        Dim dt = OTDB.Select(sql)
        Return (From row In dt.AsEnumerable() Select row.Field(Of Long)("om_user_id")).ToList
    End Function

    Private Function AssignArg(ByVal r As DataRow) As OTDeletedTaskArgs
        Return New OTDeletedTaskArgs With {
            .TaskID = r.Item("task_id"),
            .UserID = r.Item("om_user_id"),
            .DeletedDate = r.Item("deleted_date"),
            .Type = r.Item("type")}
    End Function

    Public Sub AddDeletedTask(ByVal taskIDs() As Long, ByVal omUserID As Long, Optional ByVal type As String = "")

        Dim sql = New Text.StringBuilder
        ' The lookup runs before type is normalised, but GetDeletedTasks normalises its own copy,
        ' so a Nothing type still queries for the empty string.
        Dim deletedTasks = GetDeletedTasks(taskIDs, type)
        If type Is Nothing Then type = ""
        If deletedTasks Is Nothing Then deletedTasks = New List(Of OTDeletedTaskArgs)
        For Each taskID In taskIDs
            ' A task is skipped only when a row already exists for this same user and type; rows
            ' for other users do not count.
            If (From t In deletedTasks Where t.TaskID = taskID And t.UserID = omUserID AndAlso t.Type = type).Count = 0 Then
                sql.AppendFormat("INSERT INTO om_deleted_task (om_user_id, task_id, deleted_date, type) VALUES  ({0}, {1}, '{2}', '{3}');",
                             omUserID, taskID, ConvertFullDate(Now.ToUniversalTime), ToSQL(type))
            End If
        Next
        If sql.Length > 0 Then OTDB.Execute(sql.ToString)
    End Sub

    Public Sub AddDeletedTask(ByVal taskID As Long, ByVal userIDs As List(Of Long), Optional ByVal type As String = "")
        Dim sql = New Text.StringBuilder
        ' With the date left out, this returns every user already recorded for the task and type.
        Dim deletedUsers = GetDeletedTaskUsers(taskID, , type)
        If type Is Nothing Then type = ""
        For Each userID In userIDs
            If deletedUsers.Contains(userID) = False Then
                sql.AppendFormat("INSERT INTO om_deleted_task (om_user_id, task_id, deleted_date, type) VALUES  ({0}, {1}, '{2}', '{3}');",
                             userID, taskID, ConvertFullDate(Now.ToUniversalTime), ToSQL(type))
            End If
        Next
        If sql.Length > 0 Then OTDB.Execute(sql.ToString)
    End Sub

    ''' <summary>
    ''' Entries in followersWithTaskID have the form taskID||id,id. For task 42 the entry 42||7,9
    ''' adds users 7 and 9, and task 4 does not match that entry because the prefix includes the
    ''' separator.
    ''' </summary>
    Public Sub AddDeletedTask(ByVal oTaskArgs As List(Of OTProjectTaskArgs), ByVal oTaskUserArgs As List(Of OTProjectTaskUserArgs), ByVal followersWithTaskID As List(Of String))
        Dim sql = New Text.StringBuilder
        Dim taskIDs = (From t In oTaskArgs Select t.TaskID).ToArray
        Dim deletedTasks = GetDeletedTasks(taskIDs)
        Dim cnt As Int16
        Dim users As New List(Of Long)
        Dim type = ""
        If deletedTasks Is Nothing Then deletedTasks = New List(Of OTDeletedTaskArgs)
        For Each t In oTaskArgs
            users = New List(Of Long)
            Dim strUsers = (From f In followersWithTaskID Where f.StartsWith(String.Format("{0}||", t.TaskID)) Select Split(f, "||")(1)).ToArray
            If strUsers IsNot Nothing AndAlso strUsers.Count > 0 Then
                For Each u In strUsers
                    ' A piece that is not numeric makes CLng throw, leaving any batches already
                    ' flushed in the database.
                    users.AddRange((From x In u.Split(",") Select CLng(x)).ToArray)
                Next
            End If
            ' The creator and a positive assignee are added, then duplicates are removed; creator
            ' 7 with followers 7 and 9 gives users 7 and 9.
            users.Add(t.CreatedBy)
            If t.AssigneeID > 0 Then users.Add(t.AssigneeID)
            users = (From l In users Select l).Distinct.ToList
            For Each userID In users
                ' type is always empty in this overload, so only untyped rows count as already
                ' recorded.
                If (From dt In deletedTasks Where dt.TaskID = t.TaskID And dt.UserID = userID And dt.Type = type).Count = 0 Then
                    sql.AppendFormat("INSERT INTO om_deleted_task (om_user_id, task_id, deleted_date, type) VALUES  ({0}, {1}, '{2}', '{3}');",
                                     userID, t.TaskID, ConvertFullDate(Now.ToUniversalTime), ToSQL(type))
                    cnt += 1
                    ' Every 50 inserts the batch is executed and cleared; 120 new rows run as two
                    ' batches of 50 here and the last 20 after the loop.
                    If cnt = 50 Then
                        OTDB.Execute(sql.ToString)
                        sql.Clear()
                        cnt = 0
                    End If
                End If
            Next
        Next

        If sql.Length > 0 Then OTDB.Execute(sql.ToString)
    End Sub

    Public Function GetLastDeletedDate(omUserID As Long, Optional type As String = "") As Date
        If type Is Nothing Then type = ""
        Dim sql = String.Format("select deleted_date from om_deleted_task where om_user_id={0} and type='{1}' order by deleted_date desc limit 1 ", omUserID, ToSQL(type))
        Dim dt = OTDB.Select(sql)
        ' With no rows this returns the default Date, whose year is 1, so passing it back as
        ' syncDate to GetDeletedTasks selects with no date filter.
        Return (From row In dt.AsEnumerable() Select row.Field(Of Date)("deleted_date")).FirstOrDefault
    End Function

    Public Sub DeleteTasks(ByVal taskId As Long, ByVal omUserID As Long, Optional ByVal type As String = "")
        If type Is Nothing Then type = ""
        Dim sql = String.Format("DELETE FROM om_deleted_task where om_user_id={0} and task_id={1} and type='{2}'", omUserID, taskId, ToSQL(type))
        OTDB.Execute(sql)
    End Sub

    Public Sub DeleteTasks(ByVal taskId As Long, ByVal userIDs As List(Of Long), Optional ByVal type As String = "")
        If type Is Nothing Then type = ""
        Dim sql = String.Format("DELETE FROM om_deleted_task where task_id={0} and om_user_id in ({1}) and type='{2}'", taskId, String.Join(",", userIDs), ToSQL(type))
        OTDB.Execute(sql)
    End Sub

    Public Sub DeleteTasks()
        Dim sql = String.Format("delete from om_deleted_task where deleted_date < '{0}'", ConvertDate(DateAdd(DateInterval.Year, -1, Now)))
        OTDB.Execute(sql)
    End Sub
End Class

Public Class OTDeletedTaskArgs
    Public TaskID As Long
    Public UserID As Long
    Public DeletedDate As Date
    Public Type As String
End Class

''' <summary>
''' Pairs one task id with several user ids, the same shape the second AddDeletedTask overload
''' receives as separate arguments.
''' </summary>
Public Class OTAddBulkDeletedTaskArgs
    Public TaskID As Long
    Public UserIDs As List(Of Long)
End Class

End Namespace
