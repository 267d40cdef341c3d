' Defines plain argument classes and the data-access classes that read and write three tables:
' task user assignments, task settings and leave approvers. Every read builds SQL text, runs it
' through OTDB.Select and turns each returned DataRow into an argument object through a private
' AssignArg mapper, or projects a single column. Writes are composed as SQL strings, often several
' statements joined with semicolons in a StringBuilder, and sent in one OTDB.Execute call. Upserts
' first read the existing rows, then choose INSERT or UPDATE per item; timestamps are written as
' UTC through DbCommon.ConvertFullDate.
Option Explicit On

Namespace OutputCalendar
Public Class UserLeaveArgs
    Public Type As String
    Public UserID As Long
End Class
''' <summary>
''' String fields start as String.Empty, except Notes, Source, OriginatedByName and NotifyMessage,
''' which start as Nothing.
''' </summary>
Public Class OTProjectTaskArgs
    Public TaskID As Long
    Public EntityId As Long
    Public ProjectID As Long
    Public TaskTypeID As Long
    Public TaskNumber As Long
    Public TaskName As String = String.Empty
    Public Description As String = String.Empty
    Public Duration As Long
    Public TaskStatusID As Long
    Public TaskStatus As String = String.Empty
    Public StartDate As Date
    Public FinishDate As Date
    Public EstimatedHours As Decimal
    Public IsClosed As Boolean
    Public ServerTaskID As Long
    Public ParentTaskID As Long
    Public PercentageComplete As Long
    Public Notes As String
    Public WorkedHours As Decimal
    Public IsParent As Boolean
    Public HasComments As Boolean
    Public HasAttachments As Boolean
    Public CreatedBy As Long
    Public CreatedDate As Date
    Public ModifiedBy As Long
    Public ModifiedDate As Date
    Public TaskPriority As Long
    Public AssigneeID As Long
    Public Repeat As String = String.Empty
    Public SortOrder As Long
    Public Source As String
    Public AttachmentFiles As String = String.Empty
    Public ChatRoomKey As String = String.Empty
    Public GroupChatKey As String = String.Empty
    Public StatusName As String = String.Empty
    Public OriginatedBy As Long
    Public OriginatedByName As String
    Public NotifyMessage As String
    Public IsWorkflow As Boolean
    Public MessageID As String = String.Empty
End Class
Public Class LeaveSummaryArgs
    Public UserID As Long
    Public LeaveAcceptCount As Long
    Public PermissionAcceptCount As Long
    Public PendingCount As Long
    Public DeclinedCount As Long
    Public CancelledCount As Long
    Public TotalCount As Long
End Class
''' <summary>
''' Reads and maintains the om_project_task_users rows linking a task to users, or to a non-user
''' target identified by type plus key.
''' </summary>
Public Class OTProjectTaskUsers
    Public Function GetProjectTaskUser(ByVal projectTaskUserID As Long) As OTProjectTaskUserArgs
        Dim sql As String = String.Format("select * from om_project_task_users where project_task_user_id={0}", projectTaskUserID)
        ' Yields the mapped first row, or Nothing when no row has that id.
        Return AssignArg(OTDB.Select(sql))
    End Function
    Public Function GetProjectTaskUserList() As List(Of OTProjectTaskUserArgs)
        Dim sql As String = "select * from om_project_task_users"
        Return AssignArgList(OTDB.Select(sql))
    End Function
    ''' <summary>
    ''' Returns the task links of one user whose modified_date is strictly later than modifiedDate;
    ''' rows stamped by UpdateProjectTaskUserIsNew or AddProjectTaskUser reappear here once their
    ''' stamp passes the cutoff.
    ''' </summary>
    Public Function GetProjectTaskUserNotificationList(userID As Long, modifiedDate As Date) As List(Of OTProjectTaskUserNotificationArgs)
        Dim sql As String = $"select * from om_project_task_users where user_id ={userID} and modified_date > '{DbCommon.ConvertFullDate(modifiedDate)}'"
        Dim dt As DataTable = OTDB.Select(sql)
        Return (From r As DataRow In dt
                Select New OTProjectTaskUserNotificationArgs With {.TaskID = r("task_id"),
                                                                   .UserID = r("user_id"),
                                                                   .IsNew = r("is_new"),
                                                                   .ModifiedDate = r("modified_date")}).ToList()
    End Function
    Public Function GetProjectTaskUserList(ByVal taskID() As Long) As List(Of OTProjectTaskUserArgs)
        ' The array is joined with commas into the IN list, so {3, 7} produces "task_id in (3,7)".
        Dim sql As String = String.Format("select * from om_project_task_users where task_id in ({0})", String.Join(",", taskID))
        Return AssignArgList(OTDB.Select(sql))
    End Function
    Public Function GetProjectTaskUserList(ByVal taskIDs As String) As List(Of OTProjectTaskUserArgs)
        ' The comma-separated string is first normalised into numeric ids by ToIDList.
        Dim sql As String = String.Format("select * from om_project_task_users where task_id in ({0})", ToIDList(taskIDs))
        Return AssignArgList(OTDB.Select(sql))
    End Function
    ''' <summary>
    ''' Returns only the user_id column; Field(Of Long) needs that column to come back as a 64-bit
    ''' integer, or it throws InvalidCastException.
    ''' </summary>
    Public Function GetProjectTaskUsers(ByVal taskIDs As String) As List(Of Long)
        Dim sql As String = String.Format("select user_id from om_project_task_users where task_id in ({0})", ToIDList(taskIDs))
        Dim dt As DataTable = OTDB.Select(sql)
        Return (From row As DataRow In dt
                Select row.Field(Of Long)("user_id")).ToList()
    End Function
    Public Function GetProjectTaskInactiveUsers(ByVal taskIDs As String) As List(Of Long)
        ' Same as GetProjectTaskUsers, but limited to rows marked is_active=0.
        Dim sql As String = String.Format("select user_id from om_project_task_users where task_id in ({0}) and is_active=0", ToIDList(taskIDs))
        Dim dt As DataTable = OTDB.Select(sql)
        Return (From row As DataRow In dt
                Select row.Field(Of Long)("user_id")).ToList()
    End Function
    ''' <summary>
    ''' Splits on commas, trims each piece, drops empty pieces and parses the rest as
    ''' invariant-culture integers, so " 5, ,12 " becomes "5,12"; a non-numeric piece throws
    ''' FormatException and an out-of-range one OverflowException. Nothing yields an empty string.
    ''' </summary>
    Private Shared Function ToIDList(ByVal ids As String) As String
        If ids Is Nothing Then Return String.Empty
        Return String.Join(",", ids.Split(","c).
                                    Select(Function(s) s.Trim()).
                                    Where(Function(s) s.Length > 0).
                                    Select(Function(s) Long.Parse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)))
    End Function
    ''' <summary>
    ''' Maps only the first row; an empty table gives Nothing.
    ''' </summary>
    Private Function AssignArg(ByVal dt As DataTable) As OTProjectTaskUserArgs
        Return (From row In dt.AsEnumerable
                     Select AssignArg(row)).FirstOrDefault
    End Function
    Private Function AssignArgList(ByVal dt As DataTable) As List(Of OTProjectTaskUserArgs)
        Return (From row In dt.AsEnumerable
                     Select AssignArg(row)).ToList
    End Function
    ''' <summary>
    ''' Columns are assigned directly from the row's Object values, relying on implicit conversion
    ''' to each field's type.
    ''' </summary>
    Private Function AssignArg(ByVal r As DataRow) As OTProjectTaskUserArgs
        Dim arg As New OTProjectTaskUserArgs

        arg.ProjectTaskUserID = r("project_task_user_id")
        arg.EntityId = r("entity_id")
        arg.TaskID = r("task_id")

        arg.UserID = r("user_id")
        arg.Type = r("type")
        arg.Key = r("key")
        arg.ModifiedDate = r("modified_date")

        Return arg
    End Function
    ''' <summary>
    ''' Replaces the task's user links with args while keeping matching existing rows, and then
    ''' hands the changes in followingUsers to OTDeletedTask.
    ''' </summary>
    Public Sub AddProjectTaskUser(ByVal taskID As Long, ByVal args As List(Of OTProjectTaskUserArgs), Optional ByVal followingUsers As List(Of Long) = Nothing, Optional ByVal oldFollowingUsers As List(Of Long) = Nothing)
        If followingUsers Is Nothing Then followingUsers = New List(Of Long)
        If oldFollowingUsers Is Nothing Then oldFollowingUsers = New List(Of Long)

        Dim sql As New Text.StringBuilder
        ' Existing links are loaded before the batch runs, so each match below is made against the
        ' state before any of these statements.
        Dim olds = GetProjectTaskUserList({taskID})

        ' Every current link is marked inactive first; rows that args match are reactivated below,
        ' and the rest are removed by the final delete.
        sql.AppendFormat("Update om_project_task_users set is_active=0 where task_id={0};", taskID)
        For Each arg In args
            ' The caller's arg.Key is overwritten with the DbCommon.ToSQL result, and that value
            ' is both compared with stored keys and written.
            arg.Key = DbCommon.ToSQL(arg.Key)
            ' A stored row matches when it has the same positive user id, or the same non-empty
            ' type with the same key; the UPDATE below uses the same rule in its WHERE clause.
            If olds.Where(Function(tu) (tu.UserID > 0 AndAlso tu.UserID = arg.UserID) OrElse (Not String.IsNullOrEmpty(tu.Type) AndAlso tu.Type = arg.Type AndAlso tu.Key = arg.Key)).Count = 0 Then
                'insert
                sql.AppendFormat("INSERT INTO om_project_task_users (entity_id, task_id, user_id, type, key, is_active, is_new, modified_date) VALUES  (" &
                                    "{0}, {1}, {2}, '{3}', '{4}', 1, 1, '{5}');",
                                    arg.EntityId,
                                    taskID,
                                    arg.UserID,
                                    DbCommon.ToSQL(arg.Type),
                                    arg.Key,
                                    DbCommon.ConvertFullDate(Now.ToUniversalTime))

            Else
                'update
                sql.AppendFormat("update om_project_task_users set is_active=1, modified_date='{4}', type='{2}' where task_id={0} and ((user_id > 0 and user_id={1}) or (type <> '' and type ='{2}' and Key='{3}'));",
                                 taskID,
                                 arg.UserID,
                                 DbCommon.ToSQL(arg.Type),
                                 arg.Key,
                                 DbCommon.ConvertFullDate(Now.ToUniversalTime))
            End If
        Next
        ' Removes links that no arg matched, since they are still inactive from the first
        ' statement.
        sql.AppendFormat("delete from om_project_task_users where task_id={0} and is_active=0;", taskID)
        If sql.Length > 0 Then
            ' The deactivate, per-arg insert or update, and delete statements all go out in a
            ' single Execute call.
            OTDB.Execute(sql.ToString)
        End If

        ' Example: old followers {1,2,3} and new followers {2,4} send {2,4} to DeleteTasks and
        ' {1,3} to AddDeletedTask.
        Dim delete As New OTDeletedTask()
        If followingUsers.Count > 0 Then
            delete.DeleteTasks(taskID, followingUsers, "")
        End If

        ' Collects the former followers that no longer appear in followingUsers.
        Dim needDelete = oldFollowingUsers.Where(Function(f) Not followingUsers.Contains(f)).ToList
        If needDelete.Count > 0 Then
            delete.AddDeletedTask(taskID, needDelete, "")
        End If
    End Sub
    ''' <summary>
    ''' Sets the is_new flag for one user on one task (False unless given) and refreshes
    ''' modified_date to the current UTC time.
    ''' </summary>
    Public Sub UpdateProjectTaskUserIsNew(ByVal taskID As Long, ByVal userID As Long, Optional ByVal isNew As Boolean = False)
        ' Placeholders are out of order on purpose: {0} is the flag, {1} the task, {2} the user
        ' and {3} the timestamp.
        Dim sql As String = String.Format("update om_project_task_users set is_new={0},modified_date='{3}' where task_id ={1} and user_id={2} ",
                                          DbCommon.CBit(isNew),
                                          taskID,
                                          userID,
                                          DbCommon.ConvertFullDate(Now.ToUniversalTime))
        OTDB.Execute(sql)
    End Sub
    Public Sub DeleteProjectTaskUser(ByVal projectTaskUserID As Long)
        Dim sql As String = String.Format("DELETE FROM om_project_task_users where project_task_user_id={0} ", projectTaskUserID)
        OTDB.Execute(sql)
    End Sub
    ''' <summary>
    ''' Removes the links of every task in the array with one statement.
    ''' </summary>
    Public Sub DeleteProjectTaskUserByTaskID(ByVal taskIDs() As Long)
        Dim sql As String = String.Format("DELETE FROM om_project_task_users where task_id in ({0})", String.Join(",", taskIDs))
        OTDB.Execute(sql)
    End Sub
    ''' <summary>
    ''' Removes all task links that belong to the given entity.
    ''' </summary>
    Public Sub DeleteProjectTaskUserByEntityID(ByVal entityID As Long)
        Dim sql As String = String.Format("DELETE FROM om_project_task_users where entity_id={0}", entityID)
        OTDB.Execute(sql)
    End Sub
End Class
Public Class OTProjectTaskUserArgs
    Public ProjectTaskUserID As Long
    Public EntityId As Long
    Public TaskID As Long
    Public UserID As Long
    Public Type As String
    Public Key As String
    Public ModifiedDate As Date
End Class
''' <summary>
''' Holds the subset of a link row that GetProjectTaskUserNotificationList returns.
''' </summary>
Public Class OTProjectTaskUserNotificationArgs
    Public TaskID As Long
    Public UserID As Long
    Public IsNew As Boolean
    Public ModifiedDate As Date
End Class
Public Class TaskUserType
    Public Const CHATROOM As String = "C"
    Public Const DEPARTMENT As String = "D"
    Public Const MANAGER As String = "M"
    Public Const EMPTY_USER = ""
End Class
''' <summary>
''' Key/value store over om_task_settings, where the type column is the key.
''' </summary>
Public Class OTSettings
    ''' <summary>
    ''' Upsert done in two round trips: a count query picks INSERT when no row has this type,
    ''' otherwise UPDATE.
    ''' </summary>
    Public Sub AddSetting(ByVal type As String, ByVal value As String)
        ' insert/update
        Dim sql As String = String.Format("select count(*) from om_task_settings where type='{0}'", DbCommon.ToSQL(type))
        If OTDB.ExecuteScalar(sql, DataType.integer) = 0 Then
            ' insert
            sql = String.Format("INSERT INTO om_task_settings (type, value) VALUES  ('{0}','{1}') ", DbCommon.ToSQL(type), DbCommon.ToSQL(value))
        Else
            ' update
            sql = String.Format("update om_task_settings set value='{0}' where type='{1}'", DbCommon.ToSQL(value), DbCommon.ToSQL(type))

        End If
        OTDB.Execute(sql)

    End Sub
    ''' <summary>
    ''' Batched upsert: existing types are fetched in one query, then one INSERT or UPDATE per item
    ''' is appended and all are run together.
    ''' </summary>
    Public Sub AddSettings(ByVal settingsArgs As List(Of TaskSettingsArgs))
        Dim olds = GetSettingValues((From s As TaskSettingsArgs In settingsArgs Select s.type).ToArray)

        Dim sql As New Text.StringBuilder
        ' Since olds is read once before the loop, two items with the same new type each produce
        ' an INSERT.
        For Each arg In settingsArgs
            ' insert/update
            If olds.Where(Function(s As TaskSettingsArgs) s.type = arg.type).Count = 0 Then
                'insert
                sql.AppendFormat("INSERT INTO om_task_settings (type, value) VALUES  ('{0}','{1}');", DbCommon.ToSQL(arg.type), DbCommon.ToSQL(arg.value))

            Else
                'update
                sql.AppendFormat("update om_task_settings set value='{1}' where type='{0}';", DbCommon.ToSQL(arg.type), DbCommon.ToSQL(arg.value))
            End If
        Next
        ' An empty settingsArgs leaves the builder empty, so nothing is executed.
        If sql.Length > 0 Then
            OTDB.Execute(sql.ToString)
        End If
    End Sub
    Public Sub DeleteSetting(ByVal type As String)
        Dim sql As String = String.Format("DELETE FROM om_task_settings where type='{0}'", DbCommon.ToSQL(type))
        OTDB.Execute(sql)
    End Sub
    Public Function GetSettingValue(ByVal type As String) As String
        Return GetSettingValue(type, "")
    End Function
    ''' <summary>
    ''' Returns the value column of the first matching row, or defaultValue when the query gives no
    ''' table or no rows; the one-argument overload passes "".
    ''' </summary>
    Public Function GetSettingValue(ByVal type As String, ByVal defaultValue As String) As String
        Dim sql As String = String.Format("select * from om_task_settings where type='{0}'", DbCommon.ToSQL(type))
        Dim dt As DataTable = OTDB.Select(sql)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)("value")
        Else
            Return defaultValue
        End If
    End Function
    Public Function GetSettingValues(ByVal types() As String) As List(Of TaskSettingsArgs)
        ' Each type is passed through DbCommon.ToSQL and joined with "','", so {"a","b"} becomes
        ' "a','b" and, inside the quotes below, "in ('a','b')".
        Dim t As String = String.Join("','", types.Select(Function(x) DbCommon.ToSQL(x)))
        Dim sql As String = String.Format("select * from om_task_settings where type in ('{0}')", t)
        Dim dt As DataTable = OTDB.Select(sql)

        Return (From r As DataRow In dt
                Select New TaskSettingsArgs With {.type = r("type"), .value = r("value")}).ToList
    End Function
End Class
Public Class TaskSettingsArgs
    Public type As String
    Public value As String
End Class
Public Class TaskSettingsType
    Public Const VALUE As String = "value"
    Public Const URL As String = "url"


    Public Const TaskType As String = "tasktype"

    Public Const UserType As String = "usertype"

    Public Const CalendarSettings As String = "CalendarSettings"
    Public Const LeaveSyncDate As String = "LeaveSyncDate"
End Class
''' <summary>
''' Reads and maintains om_leave_approver rows, each tying a user id to text lists of users and of
''' users to notify.
''' </summary>
Public Class OMLeaveApprover
    Public Function GetLeaveApprover(ByVal approverID As Long) As OMLeaveApproverArgs
        Dim sql As String = String.Format("select * from om_leave_approver where approver_id={0}", approverID)
        Return AssignArg(OTDB.Select(sql))
    End Function
    ''' <summary>
    ''' When several rows share the user id, only the first returned is mapped.
    ''' </summary>
    Public Function GetLeaveApproverByUserID(ByVal userID As Long) As OMLeaveApproverArgs
        Dim sql As String = String.Format("select * from om_leave_approver where user_id={0}", userID)
        Return AssignArg(OTDB.Select(sql))
    End Function
    Public Function GetLeaveApproverList() As List(Of OMLeaveApproverArgs)
        Dim sql As String = "select * from om_leave_approver"
        Return AssignArgList(OTDB.Select(sql))
    End Function
    ''' <summary>
    ''' Returns the approver id of the user's first row, or 0 when there is none, since
    ''' FirstOrDefault on Long gives 0.
    ''' </summary>
    Public Function GetLeaveApproverID(userID As Long) As Long
        Dim sql As String = $"select approver_id from om_leave_approver where user_id={userID}"
        Dim dt As DataTable = OTDB.Select(sql)
        Return (From row As DataRow In dt Select row.Field(Of Long)("approver_id")).FirstOrDefault
    End Function
    Private Function AssignArg(ByVal dt As DataTable) As OMLeaveApproverArgs
        Return (From row In dt.AsEnumerable
                     Select AssignArg(row)).FirstOrDefault
    End Function
    Private Function AssignArgList(ByVal dt As DataTable) As List(Of OMLeaveApproverArgs)
        Return (From row In dt.AsEnumerable
                     Select AssignArg(row)).ToList
    End Function
    Private Function AssignArg(ByVal r As DataRow) As OMLeaveApproverArgs
        Dim arg As New OMLeaveApproverArgs
        arg.ApproverID = r("approver_id")
        arg.UserID = r("user_id")
        arg.Users = r("users")
        arg.IsDefault = r("is_default")
        arg.ModifiedDate = r("modified_date")
        arg.NotifyUsers = r("notify_users")
        Return arg
    End Function
    ''' <summary>
    ''' Inserts or updates one approver row and returns its approver id; the args object is modified
    ''' in place.
    ''' </summary>
    Public Function AddLeaveApprover(ByVal args As OMLeaveApproverArgs) As Long
        Dim sql As String = String.Format("select count(*) from om_leave_approver where approver_id={0}", args.ApproverID)
        ' Users and NotifyUsers on the caller's object are replaced with their ToSQL results
        ' before either statement is built.
        args.Users = DbCommon.ToSQL(args.Users)
        args.NotifyUsers = DbCommon.ToSQL(args.NotifyUsers)
        Dim isNew As Boolean
        ' OrElse skips the count query when ApproverID is 0, so a zero id always inserts; a
        ' non-zero id inserts only when no row has it.
        If args.ApproverID = 0 OrElse OTDB.ExecuteScalar(sql, DataType.integer) = 0 Then
            isNew = True
            ' insert
            sql = String.Format("INSERT INTO om_leave_approver (user_id, users, is_default, modified_date, notify_users) VALUES  (" &
                                "{0}, '{1}', {2}, '{3}', '{4}') ",
                                args.UserID,
                                args.Users,
                                DbCommon.CBit(args.IsDefault),
                                DbCommon.ConvertFullDate(Now.ToUniversalTime),
                                args.NotifyUsers)
        Else
            ' update
            sql = String.Format("update om_leave_approver set users='{1}', modified_date='{2}', notify_users='{3}' where approver_id={0} ",
                                args.ApproverID,
                                args.Users,
                                DbCommon.ConvertFullDate(Now.ToUniversalTime),
                                args.NotifyUsers)
        End If
        OTDB.Execute(sql)
        If isNew Then
            ' The new id is taken as the largest approver_id after the insert and stored back on
            ' args, so a caller holding args sees it.
            sql = String.Format("select max(approver_id) from om_leave_approver")
            args.ApproverID = OTDB.ExecuteScalar(sql, DataType.integer)
        End If

        Return args.ApproverID
    End Function
    ''' <summary>
    ''' Inserts a row for each arg with a positive user id that has no approver row yet; existing
    ''' rows are left untouched and notify_users starts empty.
    ''' </summary>
    Public Sub AddDefaultLeaveApprovers(args As List(Of OMLeaveApproverArgs))
        Dim sql As New Text.StringBuilder
        Dim olds = GetLeaveApproverList()
        For Each arg In args
            ' insert
            If arg.UserID > 0 AndAlso olds.Where(Function(a) a.UserID = arg.UserID).Count = 0 Then
                sql.AppendFormat("INSERT INTO om_leave_approver (user_id, users, is_default, modified_date, notify_users) VALUES  (" &
                                 "{0}, '{1}', {2}, '{3}', ''); ",
                                     arg.UserID,
                                     DbCommon.ToSQL(arg.Users),
                                     DbCommon.CBit(arg.IsDefault),
                                     DbCommon.ConvertFullDate(Now.ToUniversalTime))
            End If
        Next

        OTDB.Execute(sql.ToString)
    End Sub
    Public Sub DeleteLeaveApprover(ByVal approverID As Long)
        Dim sql As String = String.Format("DELETE FROM om_leave_approver where approver_id={0}", approverID)
        OTDB.Execute(sql)
    End Sub
    ''' <summary>
    ''' Deletes every approver whose id is in the array with one IN statement.
    ''' </summary>
    Public Sub DeleteLeaveApprover(approverIDs() As Long)
        Dim sql As String = String.Format("DELETE FROM om_leave_approver where approver_id in({0})", String.Join(",", approverIDs))
        OTDB.Execute(sql)
    End Sub
End Class
''' <summary>
''' Users and NotifyUsers start as empty strings rather than Nothing.
''' </summary>
Public Class OMLeaveApproverParentArgs
    Public ApproverID As Long
    Public UserID As Long
    Public Users As String = String.Empty
    Public NotifyUsers As String = String.Empty
End Class
Public Class OMLeaveApproverArgs
    Inherits OMLeaveApproverParentArgs
    Public IsDefault As Boolean
    ''' <summary>
    ''' Starts at 1 January 1900 until a value is assigned or read from a row.
    ''' </summary>
    Public ModifiedDate As Date = New Date(1900, 1, 1)
End Class
End Namespace
