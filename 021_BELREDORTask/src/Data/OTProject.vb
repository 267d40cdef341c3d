Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Namespace Global.BELREDOR

''' <summary>
''' Data access for om_project and its related task tables. Every method builds SQL text and runs it
''' through the passed OTDatabase. Project queries turn their rows into OTProjectArgs through the
''' AssignArg overloads.
''' </summary>
Public Class OTProject

    ''' <summary>
    ''' Looks up a project by the triple of project_id, source and remote_server_id. It returns
    ''' Nothing when no row matches, because AssignArg takes FirstOrDefault.
    ''' </summary>
    Public Function GetProject(ByVal OTDB As OTDatabase, ByVal source As String, ByVal projectID As Long, Optional ByVal remoteServerID As Long = 0) As OTProjectArgs
        Dim sSql = String.Format("select * from om_project where project_id={0} and source='{1}' and remote_server_id={2}", projectID, source, remoteServerID)
        Return AssignArg(OTDB.Select(sSql))
    End Function

    Public Function GetProjectByName(ByVal OTDB As OTDatabase, ByVal projectName As String, ByVal source As String) As OTProjectArgs
        ' Only the name goes through DbCommon.ToSQL; source is placed into the text as given. The
        ' result is the first matching row, or Nothing.
        Dim sSql = String.Format("select * from om_project where project_name='{0}' and source='{1}' order by source desc", DbCommon.ToSQL(projectName), source)
        Return AssignArg(OTDB.Select(sSql))
    End Function

    ''' <summary>
    ''' The count is limited to one source and one remote server, which defaults to 0, so the same
    ''' name under another source or server does not count.
    ''' </summary>
    Public Function CheckProjectNameExists(ByVal OTDB As OTDatabase, ByVal projectName As String, ByVal source As String, Optional ByVal remoteServerID As Long = 0) As Boolean
        Dim sSql = String.Format("select count(*) from om_project where project_name='{0}' and source='{1}' and remote_server_id={2}", DbCommon.ToSQL(projectName), source, remoteServerID)
        Return OTDB.ExecuteScalar(sSql, DataType.integer) > 0
    End Function

    ''' <summary>
    ''' Returns True as soon as the table holds any row, whatever its source or server.
    ''' </summary>
    Public Function CheckProjectsExists(ByVal OTDB As OTDatabase) As Boolean
        Dim sSql = "select count(*) from om_project"
        Return OTDB.ExecuteScalar(sSql, DataType.integer) > 0
    End Function

    Public Function GetProjectsWithTaskCount(ByVal OTDB As OTDatabase, ByVal OT_USER_ID As Long, Optional ByVal source As String = "", _
                                             Optional ByVal countDate As Date = #1/1/1900#) As List(Of OTProjectTaskCountArgs)
        ' sWhere ends up inside the ON clause of the task join, not in a WHERE clause. Closed or
        ' out-of-window tasks are therefore dropped from the count, but their project still
        ' appears with a count of 0, since count(t.project_id) skips the NULLs of the outer join.
        Dim sWhere = " and t.is_closed = 0 "

        Dim sProjectWhere = String.Empty
        If source = "mt" Then
            sProjectWhere = " where p.source='mt' "

            ' A countDate after 1900 adds a date window. A task counts if its date is set, meaning
            ' later than the 1900 empty date, and is on or after countDate or equal to its
            ' empty-hours form.
            If countDate.Year > 1900 Then
                Dim emptyDate = DbCommon.ConvertDate(#1/1/1900#)
                Dim fullDate = DbCommon.ConvertFullDate(countDate)
                Dim fullDateEmpty = DbCommon.ConvertFullDateEmptyHours(countDate)
                sWhere &= String.Format(" and ((t.finish_date > '{0}' and (t.finish_date >= '{1}' or t.finish_date = '{2}')) ", emptyDate, fullDate, fullDateEmpty)
                ' The placeholders are in a different order than on the line above, but each
                ' comparison receives the same value as in the finish_date clause.
                sWhere &= String.Format(" or (t.start_date > '{1}' and (t.start_date >= '{0}' or t.start_date = '{2}'))) ", fullDate, emptyDate, fullDateEmpty)
            End If
        ElseIf OT_USER_ID = 0 Then
            sProjectWhere = " where p.source='' "
        End If

        ' todayValue limits which tasks are borrowed from a same-named "mt" project p2. Such tasks
        ' count only if they start or finish today or later, or have a non-empty repeat; tasks of
        ' p itself count regardless of date. For example, an mt task "Home" finishing yesterday
        ' with no repeat is not added to a local "Home" project, but one finishing tomorrow is.
        Dim todayValue = DbCommon.ConvertFullDate(Now.Date)
        Dim sSql = String.Format("select p.source, p.project_id, p.project_name, p.remote_server_id, count(t.[project_id]) as task_count " & _
                                 "from om_project p left outer join om_project p2 on p2.project_name=p.project_name and p2.source ='{2}' " & _
                                 "left outer join om_project_task t on (t.project_id=p.project_id or (t.project_id=p2.project_id and (t.start_date >='{3}' or t.finish_date >='{3}' or repeat<>''))) and t.remote_server_id=p.remote_server_id {0} {1} " & _
                                 "group by p.source, p.project_id, p.remote_server_id",
                                 sWhere, sProjectWhere, "mt", todayValue)

        Return OTDB.Select(sSql).AsEnumerable.Select(Function(row)
                                                         Return New OTProjectTaskCountArgs With {.ProjectID = CLng(row("project_id")),
                                                         .ProjectName = CStr(row("project_name")),
                                                         .TaskCount = CInt(row("task_count")),
                                                         .Source = row("source"),
                                                         .RemoteServerID = CLng(row("remote_server_id"))}
                                                     End Function).ToList
    End Function

    ''' <summary>
    ''' Excluded sources are joined into an IN list, so {"a","b"} gives " and source not in
    ''' ('a','b')". With the descending order, the highest remaining source string is returned, or
    ''' Nothing when no row is left.
    ''' </summary>
    Public Function GetProjectSource(ByVal OTDB As OTDatabase, ByVal projectname As String, ByVal ParamArray exceptSources As String()) As String
        Dim sWhere = String.Format(" and source not in ('{0}')", String.Join("','", exceptSources))

        Dim sql = String.Format("select source from om_project where project_name='{0}' {1} order by source desc", DbCommon.ToSQL(projectname), sWhere)
        Return OTDB.Select(sql).AsEnumerable.Select(Function(row)
                                                        Return row("source")
                                                    End Function).FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns the first mapped row, or Nothing for an empty table.
    ''' </summary>
    Private Function AssignArg(dt As DataTable) As OTProjectArgs
        Return (From r In dt.AsEnumerable Select AssignArg(r)).FirstOrDefault
    End Function

    Private Function AssignArgList(dt As DataTable) As List(Of OTProjectArgs)
        Return (From r In dt.AsEnumerable Select AssignArg(r)).ToList
    End Function

    ''' <summary>
    ''' Copies each column straight into the property, relying on Visual Basic's implicit conversion
    ''' from the row's Object values.
    ''' </summary>
    Private Function AssignArg(r As DataRow) As OTProjectArgs
        Return New OTProjectArgs With {.ProjectID = r("project_id"),
            .ProjectName = r("project_name"),
            .BgColor = r("bg_color"),
            .ModifiedDate = r("modified_date"),
            .Source = r("source"),
            .RemoteServerID = r("remote_server_id")}

    End Function

    ''' <summary>
    ''' A syncDate after 1900 returns only rows modified strictly after it. The default returns
    ''' every project of the given remote server.
    ''' </summary>
    Public Function GetProjectList(ByVal OTDB As OTDatabase, Optional ByVal syncDate As Date = #1/1/1900#, Optional ByVal remoteServerID As Long = 0) As List(Of OTProjectArgs)
        Dim sSql As String
        If syncDate.Year > 1900 Then
            sSql = String.Format("select * from om_project where modified_date > '{0}' and remote_server_id={1}", DbCommon.ConvertFullDate(syncDate), remoteServerID)
        Else
            sSql = String.Format("select * from om_project where remote_server_id={0}", remoteServerID)
        End If

        Return AssignArgList(OTDB.Select(sSql))
    End Function

    ''' <summary>
    ''' Returns the newest modified_date for the source and server. With no rows, FirstOrDefault
    ''' yields the default Date value.
    ''' </summary>
    Public Function GetLastModifiedDate(ByVal OTDB As OTDatabase, Optional ByVal source As String = "", Optional ByVal remoteServerID As Long = 0) As Date
        Dim sSql = String.Format("select modified_date from om_project where source='{0}' and remote_server_id={1} order by modified_date desc limit 1", source, remoteServerID)
        Return OTDB.Select(sSql).AsEnumerable.Select(Function(row)
                                                         Return row.Field(Of DateTime)("modified_date")
                                                     End Function).FirstOrDefault
    End Function

    Public Sub AddProjects(ByVal OTDB As OTDatabase, ByVal args As List(Of OTProjectArgs), Optional remoteServerID As Long = 0)
        ' The existing projects are loaded once, before the loop, and every new arg is checked
        ' against this list.
        Dim projectList = GetProjectList(OTDB, , remoteServerID)

        Dim sbSql As New StringBuilder
        Dim counter As Short = 0
        For Each arg In args
            ' ProjectName and BgColor are escaped in place, so the caller's objects keep the
            ' escaped text after the call.
            arg.ProjectName = DbCommon.ToSQL(arg.ProjectName)
            arg.BgColor = DbCommon.ToSQL(arg.BgColor)

            ' A project is inserted only when no stored project of this remote server has the same
            ' Source and ProjectID.
            If projectList.Where(Function(p) p.Source = arg.Source AndAlso p.ProjectID = arg.ProjectID).Count = 0 Then
                sbSql.AppendFormat("INSERT INTO om_project (project_id, project_name, bg_color, modified_date, source, remote_server_id) VALUES  ({0}, '{1}', '{2}', '{3}', '{4}', {5});",
                                   arg.ProjectID, arg.ProjectName, arg.BgColor, DbCommon.ConvertFullDate(arg.ModifiedDate), arg.Source, remoteServerID)
            End If

            ' The counter advances for every arg, including skipped ones. The batch is therefore
            ' sent every 50 args processed, not every 50 inserts.
            counter += 1
            If counter >= 50 Then
                OTDB.Execute(sbSql.ToString)
                sbSql.Clear()
                counter = 0
            End If
        Next

        ' Sends the statements left over from the last partial batch.
        If sbSql.Length > 0 Then OTDB.Execute(sbSql.ToString)
    End Sub

    ''' <summary>
    ''' Removes only the project row; its tasks are left in place.
    ''' </summary>
    Public Sub DeleteProject(ByVal OTDB As OTDatabase, ByVal projectID As Long, ByVal source As String)
        Dim sSql = String.Format("DELETE FROM om_project where project_id={0} and source='{1}'", projectID, source)
        OTDB.Execute(sSql)
    End Sub

    Public Sub DeleteAll(ByVal OTDB As OTDatabase, ByVal source As String, ByVal syncKey As String, ByVal deleteSyncKey As String)
        ' An empty source returns early, so no statement is built and no table is cleared.
        If String.IsNullOrEmpty(source) Then Return

        Dim sql As New StringBuilder
        sql.AppendFormat("delete from om_project where source='{0}';", source)
        sql.AppendFormat("delete from om_project_task where source='{0}';", source)
        sql.AppendFormat("delete from om_project_task_users where source='{0}';", source)
        sql.AppendFormat("delete from om_task_status where source='{0}';", source)
        ' Settings rows are matched by type against the two sync keys, not by source.
        sql.AppendFormat("delete from om_task_settings where type='{0}' or type='{1}';", deleteSyncKey, syncKey)

        OTDB.Execute(sql.ToString)
    End Sub

    ''' <summary>
    ''' Clears every row of the four project and task tables, whatever the source. It also removes
    ''' the settings rows for the four keys and for each key in syncKeyList.
    ''' </summary>
    Public Sub DeleteAll(ByVal OTDB As OTDatabase, ByVal syncKey As String, ByVal otSyncKey As String, ByVal deleteSyncKey As String, _
                         ByVal otDeleteSyncKey As String, ByVal syncKeyList As List(Of String))

        Dim sql As New StringBuilder
        sql.Append("delete from om_project;")
        sql.Append("delete from om_project_task;")
        sql.Append("delete from om_project_task_users;")
        sql.Append("delete from om_task_status;")
        sql.AppendFormat("delete from om_task_settings where type='{0}' or type='{1}' or type='{2}' or type='{3}' or type in('{4}');", deleteSyncKey, otDeleteSyncKey, syncKey, otSyncKey, String.Join("','", syncKeyList.ToArray))

        OTDB.Execute(sql.ToString)
    End Sub

    Public Sub DeleteClosedTasks(OTDB As OTDatabase, days As Int16)
        Try
            ' A non-positive days value falls back to 90. The cutoff is now minus days, formatted
            ' as a date only.
            If days <= 0 Then days = 90

            Dim sSql As New StringBuilder()
            Dim sDate = DbCommon.ConvertDate(DateAdd(DateInterval.Day, -1 * days, Now))

            ' User rows must be deleted first, because their subquery reads from om_project_task;
            ' deleting the tasks first would leave those user rows behind.
            sSql.AppendFormat("delete from om_project_task_users where server_task_id in (select server_task_id from om_project_task where is_closed=1 and modified_date < '{0}');", sDate)
            sSql.AppendFormat("delete from om_project_task where is_closed=1 and modified_date < '{0}';", sDate)

            OTDB.Execute(sSql.ToString)
        Catch ex As Exception
            ' Any failure is logged and swallowed, so callers never see an exception from this
            ' cleanup.
            DebugLog.LogData(ex)
        End Try
    End Sub

End Class
End Namespace
