' Reads and writes rows of the om_task_status table through an OTDatabase, building each SQL
' statement as a formatted string with text values passed through DbCommon.ToSQL. The getters run
' a select and turn rows into OTTaskStatusArgs through the shared AssignArg helpers. AddTaskStatus
' makes the stored rows for one source and remote server match a supplied list. Rows are matched
' by status ID plus remote_server_id and usually source, and a source of "-1" or a server of -1
' drops that filter where the code checks for it.
Imports System.Data.SqlClient
Imports System.Text
Namespace Global.BELREDOR

Public Class OTTaskStatus
    ''' <summary>
    ''' Returns the first row with this status ID on the given server, across all sources, or
    ''' Nothing when none matches.
    ''' </summary>
    Public Function GetTaskStatus(ByVal OTDB As OTDatabase, ByVal taskStatusID As Long, Optional ByVal remoteServerID As Long = 0) As OTTaskStatusArgs
        Dim strSQL As String = String.Format("select * from om_task_status where status_id={0} and remote_server_id={1}", taskStatusID, remoteServerID)
        Return AssignArg(OTDB.Select(strSQL))
    End Function

    Public Function GetTaskStatus(ByVal OTDB As OTDatabase, ByVal source As String, ByVal taskStatusID As Long, Optional remoteServerID As Long = 0) As OTTaskStatusArgs
        Dim strSQL As String = String.Format("select * from om_task_status where source='{0}' and status_id={1} and remote_server_id={2}", DbCommon.ToSQL(source), taskStatusID, remoteServerID)
        Return AssignArg(OTDB.Select(strSQL))
    End Function

    ''' <summary>
    ''' Each filter is optional: a source of "-1" skips the source test and a server ID of -1 skips
    ''' the server test. For example, source "-1" with server 0 gives "where remote_server_id=0",
    ''' and both at -1 give no where clause, so every row is returned.
    ''' </summary>
    Public Function GetTaskStatusList(ByVal OTDB As OTDatabase, ByVal source As String, Optional remoteServerID As Long = 0) As List(Of OTTaskStatusArgs)
        Dim wc As String = String.Empty
        If (source <> "-1") Then wc = String.Format(" source='{0}'", DbCommon.ToSQL(source))
        If remoteServerID <> -1 Then
            If Not String.IsNullOrEmpty(wc) Then wc &= " and "
            wc &= String.Format(" remote_server_id={0}", remoteServerID)
        End If
        If Not String.IsNullOrEmpty(wc) Then wc = String.Format(" where {0}", wc)
        Dim strSQL As String = String.Format("select * from om_task_status {0} order by status_id", wc)
        Return AssignArgList(OTDB.Select(strSQL))
    End Function

    Public Function GetTaskStatusList(ByVal OTDB As OTDatabase) As List(Of OTTaskStatusArgs)
        Dim strSQL As String = "select * from om_task_status order by status_id"
        Return AssignArgList(OTDB.Select(strSQL))
    End Function

    Public Function GetTaskStatusCount(ByVal OTDB As OTDatabase) As Int16
        Dim strSQL As String = "select count(*) as statuscount from om_task_status"
        Return (From row In OTDB.Select(strSQL).AsEnumerable() Select row.Field(Of Int64)("statuscount")).FirstOrDefault()
    End Function

    Public Function GetTaskStatusID(ByVal OTDB As OTDatabase, ByVal systemDefined As String, ByVal source As String, Optional ByVal remoteServerID As Long = 0) As Long
        Dim strSQL As String = String.Format("select status_id from om_task_status where system_defined='{0}' and source='{1}' and remote_server_id={2}", DbCommon.ToSQL(systemDefined), DbCommon.ToSQL(source), remoteServerID)
        ' Returns 0 when no row matches, because FirstOrDefault over Long yields its default, and
        ' the first returned row when several match.
        Return (From row In OTDB.Select(strSQL).AsEnumerable() Select row.Field(Of Long)("status_id")).FirstOrDefault()
    End Function

    Public Function GetOtherTaskStatusID(ByVal OTDB As OTDatabase, ByVal taskname As String, ByVal source As String, Optional ByVal remoteServerID As Long = 0) As Long
        Dim strSQL As String = String.Format("select status_id from om_task_status where status_name='{0}' and source='{1}' and remote_server_id={2}", DbCommon.ToSQL(taskname), DbCommon.ToSQL(source), remoteServerID)
        Return (From row In OTDB.Select(strSQL).AsEnumerable() Select row.Field(Of Long)("status_id")).FirstOrDefault()
    End Function

    Public Function GetTaskStatusName(ByVal OTDB As OTDatabase, ByVal statusID As String, ByVal source As String, Optional ByVal remoteServerID As Long = 0) As String
        ' statusID arrives as a string and is converted with CLng, so a non-numeric value raises
        ' an exception before any query runs.
        Dim strSQL As String = String.Format("select status_name from om_task_status where status_id={0} and source='{1}' and remote_server_id={2} ", CLng(statusID), DbCommon.ToSQL(source), remoteServerID)
        Return (From row In OTDB.Select(strSQL).AsEnumerable() Select row.Field(Of String)("status_name")).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Builds one or-clause per remote-server row (remote_server_id &gt; 0) that matches
    ''' systemDefined and source, each testing columns of a table aliased t. The result is meant to
    ''' be appended to a caller's existing condition, and is an empty string when no such rows
    ''' exist.
    ''' </summary>
    Public Function GetRemoteServerTaskStatusWhereCondition(ByVal OTDB As OTDatabase, ByVal systemDefined As String, ByVal source As String, Optional ByVal isExceptHold As Boolean = True, Optional showMeeting As Boolean = True) As String
        Dim strSQL As String = String.Format("select status_id, remote_server_id from om_task_status where system_defined='{0}' and source='{1}' and remote_server_id >0", DbCommon.ToSQL(systemDefined), DbCommon.ToSQL(source))
        ' Only status_id and remote_server_id are read, so the other properties of these
        ' OTTaskStatusArgs stay unset.
        Dim remServTaskStatusList As List(Of OTTaskStatusArgs) = (From row In OTDB.Select(strSQL).AsEnumerable() Select New OTTaskStatusArgs With {.TaskStatusId = row("status_id"), .RemoteServerID = row("remote_server_id")}).ToList()

        Dim sqlCon As New StringBuilder
        If (Not remServTaskStatusList Is Nothing AndAlso remServTaskStatusList.Count > 0) Then
            For Each item As OTTaskStatusArgs In remServTaskStatusList
                ' With both flags True, a task on that server passes when its status differs from
                ' this one or its source is "mt", and its source is not "ot". With isExceptHold
                ' False, it passes only when its status equals this one and its source is not
                ' "ot".
                If isExceptHold Then
                    If (showMeeting) Then
                        sqlCon.AppendFormat(" or ((t.task_status_id <> {1} or t.source='{3}')  and t.source <>'{0}' and t.remote_server_id={2}) ", "ot", item.TaskStatusId, item.RemoteServerID, "mt")
                    Else
                        sqlCon.AppendFormat(" or (t.task_status_id <> {1} and t.source = '{0}' and t.remote_server_id={2}) ", String.Empty, item.TaskStatusId, item.RemoteServerID)
                    End If
                Else
                    sqlCon.AppendFormat(" or (t.task_status_id = {1} and t.source <>'{0}' and t.remote_server_id={2}) ", "ot", item.TaskStatusId, item.RemoteServerID)
                End If
            Next
        End If

        Return sqlCon.ToString()
    End Function
    ''' <summary>
    ''' Maps only the first row of the table and returns Nothing for an empty table.
    ''' </summary>
    Private Function AssignArg(ByVal dt As DataTable) As OTTaskStatusArgs
        Return (From r As DataRow In dt.AsEnumerable() Select AssignArg(r)).FirstOrDefault()
    End Function

    Private Function AssignArgList(ByVal dt As DataTable) As List(Of OTTaskStatusArgs)
        Return (From r As DataRow In dt.AsEnumerable() Select AssignArg(r)).ToList()
    End Function

    Private Function AssignArg(ByVal r As DataRow) As OTTaskStatusArgs
        Return New OTTaskStatusArgs With {
                .TaskStatusId = r("status_id"),
                .TaskStatusName = r("status_name"),
                .TextColor = r("text_color"),
                .BgColor = r("bg_color"),
                .IsClosed = r("is_closed"),
                .SystemDefined = r("system_defined"),
                .ModifiedDate = r("modified_date"),
                .Source = r("source"),
                .RemoteServerID = r("remote_server_id")
            }
    End Function

    ''' <summary>
    ''' Updates IDs already stored for this source and server, inserts new IDs, and deletes stored
    ''' IDs absent from args. For example, stored IDs 1, 2, 3 and args with IDs 2 and 4 give an
    ''' update of 2, an insert of 4 and a delete of 1 and 3.
    ''' </summary>
    Public Sub AddTaskStatus(ByVal OTDB As OTDatabase, ByVal args As List(Of OTTaskStatusArgs), ByVal source As String, Optional remoteServerID As Long = 0)
        Dim taskStatusList As List(Of OTTaskStatusArgs) = GetTaskStatusList(OTDB, source, remoteServerID)

        Dim sql As New StringBuilder
        Dim listItemIDs As Long() = (From s As OTTaskStatusArgs In args Select s.TaskStatusId).ToArray
        ' The delete list comes from the rows read before any write, so rows inserted below are
        ' never in it.
        Dim dlist As Long() = (From s1 As OTTaskStatusArgs In taskStatusList Where Not listItemIDs.Contains(s1.TaskStatusId) Select s1.TaskStatusId).ToArray
        For Each arg In args
            ' Escapes the name in place, so the caller's objects keep the escaped text after the
            ' call.
            arg.TaskStatusName = DbCommon.ToSQL(arg.TaskStatusName)
            If (From cal As OTTaskStatusArgs In taskStatusList Where cal.TaskStatusId = arg.TaskStatusId).Count() = 0 Then
                ' The insert takes its source from arg.Source rather than the source parameter,
                ' and its server ID from remoteServerID.
                sql.AppendFormat("INSERT INTO om_task_status (status_id, status_name, text_color, bg_color, is_closed, system_defined, modified_date, source, remote_server_id) VALUES  ({0}, '{1}', '{2}', '{3}', {4}, '{5}', '{6}', '{7}', {8});", arg.TaskStatusId, arg.TaskStatusName, DbCommon.ToSQL(arg.TextColor), DbCommon.ToSQL(arg.BgColor), DbCommon.CBit(arg.IsClosed), DbCommon.ToSQL(arg.SystemDefined), DbCommon.ConvertFullDate(arg.ModifiedDate), DbCommon.ToSQL(arg.Source), remoteServerID)
            Else
                ' An update leaves is_closed, system_defined and source unchanged. It matches on
                ' id, server and source.
                sql.AppendFormat("update om_task_status set status_name='{1}', text_color='{2}', bg_color='{3}', modified_date='{4}' where status_id={0} and remote_server_id={5}{6};", arg.TaskStatusId, arg.TaskStatusName, DbCommon.ToSQL(arg.TextColor), DbCommon.ToSQL(arg.BgColor), DbCommon.ConvertFullDate(arg.ModifiedDate), remoteServerID, SourceCondition(source))
            End If
        Next
        ' All inserts and updates go out as one command of semicolon-separated statements. The
        ' delete runs afterwards as a separate command.
        If sql.Length > 0 Then
            OTDB.Execute(sql.ToString())
        End If

        ' delete item
        If Not dlist Is Nothing AndAlso dlist.Count > 0 Then
            OTDB.Execute(String.Format("DELETE FROM om_task_status where status_id in({0}) and remote_server_id={1}{2}", String.Join(",", dlist), remoteServerID, SourceCondition(source)))
        End If
    End Sub

    ''' <summary>
    ''' Follows the "-1" convention of GetTaskStatusList: with no source test, updates and deletes
    ''' apply across all sources on the server.
    ''' </summary>
    Private Function SourceCondition(ByVal source As String) As String
        If source = "-1" Then Return String.Empty
        Return String.Format(" and source='{0}'", DbCommon.ToSQL(source))
    End Function

    ''' <summary>
    ''' Unlike the delete in AddTaskStatus, this removes the listed IDs on the server for every
    ''' source.
    ''' </summary>
    Public Sub DeleteTaskStatus(ByVal OTDB As OTDatabase, ByVal taskStatusIDs As Long(), Optional remoteServerID As Long = 0)
        Dim strSQL As String = String.Format("DELETE FROM om_task_status where status_id in({0}) and remote_server_id={1}", String.Join(",", taskStatusIDs), remoteServerID)
        OTDB.Execute(strSQL)
    End Sub
End Class
End Namespace
