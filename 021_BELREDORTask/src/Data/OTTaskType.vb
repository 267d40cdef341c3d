' Reads and writes rows of om_task_type through an OTDatabase, building SQL as formatted strings
' with names escaped by DbCommon.ToSQL. Selects are turned into OTTaskTypeArgs by the shared
' AssignArg helpers. The two AddTaskType overloads upsert either a single record, returning its
' ID, or a batch of records.
Imports System.Data.SqlClient
Imports System.Text
Namespace Global.BELREDOR

Public Class OTTaskType
    Public Function GetTaskType(ByVal OTDB As OTDatabase, ByVal taskStatusID As Long) As OTTaskTypeArgs
        ' The parameter is matched against task_type_id, and the result is the matching row or
        ' Nothing when none exists.
        Dim strSQL As String = String.Format("select * from om_task_type where task_type_id={0}", taskStatusID)
        Return AssignArg(OTDB.Select(strSQL))
    End Function

    Public Function GetTaskTypeList(ByVal OTDB As OTDatabase) As List(Of OTTaskTypeArgs)
        ' There is no order by, so the list comes back in whatever order the database returns.
        Dim strSQL As String = "select * from om_task_type"
        Return AssignArgList(OTDB.Select(strSQL))
    End Function

    Public Function GetTaskTypeID(ByVal OTDB As OTDatabase, ByVal systemDefined As String) As Long
        Dim strSQL As String = String.Format("select task_type_id from om_task_type where system_defined='{0}'", DbCommon.ToSQL(systemDefined))
        ' Returns 0 when no row has this system_defined value.
        Return (From row In OTDB.Select(strSQL).AsEnumerable() Select row.Field(Of Long)("task_type_id")).FirstOrDefault()
    End Function

    Private Function AssignArg(ByVal dt As DataTable) As OTTaskTypeArgs
        Return (From r As DataRow In dt.AsEnumerable() Select AssignArg(r)).FirstOrDefault()
    End Function

    Private Function AssignArgList(ByVal dt As DataTable) As List(Of OTTaskTypeArgs)
        Return (From r As DataRow In dt.AsEnumerable() Select AssignArg(r)).ToList()
    End Function

    Private Function AssignArg(ByVal r As DataRow) As OTTaskTypeArgs
        Return New OTTaskTypeArgs With {
                .TaskTypeId = r("task_type_id"),
                .TaskTypeName = r("task_type_name"),
                .ModifiedDate = r("modified_date")
            }
    End Function

    ''' <summary>
    ''' Inserts when TaskTypeId is 0 or no row has that ID, and otherwise updates. The count query
    ''' runs only for a non-zero ID because OrElse short-circuits. Both the escaped name and, after
    ''' an insert, the new ID are written back into args.
    ''' </summary>
    Public Function AddTaskType(ByVal OTDB As OTDatabase, ByVal args As OTTaskTypeArgs) As Long
        Dim sql As String = String.Format("select count(*) from om_task_type where task_type_id={0}", args.TaskTypeId)
        args.TaskTypeName = DbCommon.ToSQL(args.TaskTypeName)
        Dim isInsert As Boolean
        If args.TaskTypeId = 0 OrElse OTDB.ExecuteScalar(sql, DataType.integer) = 0 Then
            isInsert = True
            sql = String.Format("INSERT INTO om_task_type (task_type_id, task_type_name, modified_date) VALUES  ({0}, '{1}', '{2}') ", args.TaskTypeId, args.TaskTypeName, DbCommon.ConvertFullDate(args.ModifiedDate))
        Else
            sql = String.Format("update om_task_type set task_type_name='{1}', modified_date='{2}' where task_type_id={0} ", args.TaskTypeId, args.TaskTypeName, DbCommon.ConvertFullDate(args.ModifiedDate))
        End If
        OTDB.Execute(sql)

        If isInsert Then
            ' After an insert, the returned ID is the table's largest task_type_id, read by a
            ' separate query rather than taken from the insert itself.
            sql = String.Format("select max(task_type_id) from om_task_type")
            args.TaskTypeId = OTDB.ExecuteScalar(sql, DataType.integer)
        End If

        Return args.TaskTypeId
    End Function

    ''' <summary>
    ''' Upserts each record by comparing its ID with the rows read first, then sends all statements
    ''' as one batched command. Unlike AddTaskStatus, stored types missing from args are kept.
    ''' </summary>
    Public Sub AddTaskType(ByVal OTDB As OTDatabase, ByVal args As List(Of OTTaskTypeArgs))
        Dim autoList As List(Of OTTaskTypeArgs) = GetTaskTypeList(OTDB)

        Dim sql As New StringBuilder
        For Each arg In args
            ' Escapes the name in place, which changes the caller's objects.
            arg.TaskTypeName = DbCommon.ToSQL(arg.TaskTypeName)
            If (From cal As OTTaskTypeArgs In autoList Where cal.TaskTypeId = arg.TaskTypeId).Count() = 0 Then
                sql.AppendFormat("INSERT INTO om_task_type (task_type_id, task_type_name, modified_date) VALUES  ({0}, '{1}', '{2}');", arg.TaskTypeId, arg.TaskTypeName, DbCommon.ConvertFullDate(arg.ModifiedDate))
            Else
                sql.AppendFormat("update om_task_type set task_type_name='{1}', modified_date='{2}' where task_type_id={0};", arg.TaskTypeId, arg.TaskTypeName, DbCommon.ConvertFullDate(arg.ModifiedDate))
            End If
        Next
        If sql.Length > 0 Then
            OTDB.Execute(sql.ToString())
        End If
    End Sub

    Public Sub DeleteTaskType(ByVal OTDB As OTDatabase, ByVal taskStatusID As Long)
        Dim strSQL As String = String.Format("DELETE FROM om_task_type where task_type_id={0} ", taskStatusID)
        OTDB.Execute(strSQL)
    End Sub
End Class
End Namespace
