' Reads and writes calendar projects in om_project, and purges old closed tasks. Each public
' method formats a SQL string and sends it through OTDB. Reads map the returned rows into
' OTProjectArgs through the private AssignArg overloads, whose column names must match the select
' * queries. AddProject works as find-or-insert, keyed on project name plus source.
Namespace OutputCalendar
Public Class OTProject
    Public Function GetProject(ByVal projectID As Long) As OTProjectArgs
        Dim sql = String.Format("select * from om_project where project_id={0}", projectID)
        Return AssignArg(OTDB.Select(sql))
    End Function

    Public Function GetProjects(ByVal projectIDs() As Long) As List(Of OTProjectArgs)
        Dim sql = String.Format("select * from om_project where project_id in ({0})", String.Join(",", projectIDs))
        Return AssignArgList(OTDB.Select(sql))
    End Function

    ''' <summary>
    ''' Returns 0 when no match exists or the query throws. A 0 does not prove the project is absent.
    ''' </summary>
    Public Function GetProjectID(ByVal projectName As String, ByVal source As String) As Long
        Try
            Dim sql = String.Format("select project_id from om_project where project_name='{0}' and source='{1}'", ToSQL(projectName), ToSQL(source))
            Dim dt = OTDB.Select(sql)
            Return (From row In dt.AsEnumerable() Select row.Field(Of Long)("project_id")).FirstOrDefault
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function AssignArg(ByVal dt As DataTable) As OTProjectArgs
        Return (From row In dt.AsEnumerable() Select AssignArg(row)).FirstOrDefault
    End Function

    Private Function AssignArgList(ByVal dt As DataTable) As List(Of OTProjectArgs)
        Return (From row In dt.AsEnumerable() Select AssignArg(row)).ToList
    End Function

    Private Function AssignArg(ByVal r As DataRow) As OTProjectArgs
        Return New OTProjectArgs With {
            .ProjectID = r.Item("project_id"),
            .ProjectName = r.Item("project_name"),
            .BgColor = r.Item("bg_color"),
            .ModifiedDate = r.Item("modified_date"),
            .Source = r.Item("source")}
    End Function

    Public Function GetProjectList(Optional ByVal syncDate As Date = #12/30/1899#) As List(Of OTProjectArgs)
        Dim sql As String
        ' The default date falls before 1900, so calling without a date, or with any date in 1900
        ' or earlier, returns every project. A later date keeps only rows modified strictly after
        ' it.
        If (syncDate.Year > 1900) Then
            sql = String.Format("select * from om_project where modified_date > '{0}'", ConvertFullDate(syncDate))
        Else
            sql = "select * from om_project"
        End If
        Return AssignArgList(OTDB.Select(sql))
    End Function

    Public Function AddProject(args As OTProjectArgs) As Long
        Dim sql = String.Format("select project_id from om_project where project_name='{0}' and source='{1}'", ToSQL(args.ProjectName), ToSQL(args.Source))
        ' FirstOrDefault gives 0 when no project has this name and source, and 0 is what selects
        ' the insert branch below.
        args.ProjectID = (From row In OTDB.Select(sql).AsEnumerable() Select row.Field(Of Long)("project_id")).FirstOrDefault
        ' These assignments change the caller's object too: after the call, ProjectName and
        ' BgColor hold their ToSQL forms.
        args.ProjectName = ToSQL(args.ProjectName)
        args.BgColor = ToSQL(args.BgColor)
        Dim blnInsert As Boolean
        If args.ProjectID = 0 Then
            blnInsert = True
            sql = String.Format("INSERT INTO om_project (project_name, bg_color, modified_date, source) VALUES  ('{0}','{1}','{2}','{3}') ",
                         args.ProjectName, args.BgColor, ConvertFullDate(Now.ToUniversalTime), ToSQL(args.Source))
        Else
            'no need update since project is created only for synchronization
        End If
        ' When the project already exists, sql still holds the lookup query from above, so that
        ' select is what runs here and nothing is written.
        OTDB.Execute(sql)
        If blnInsert Then
            sql = String.Format("select max(project_id) from om_project")
            ' The new id is read back as the largest project_id in the table after the insert.
            args.ProjectID = OTDB.ExecuteScalar(sql, DataType.integer)
        End If

        Return args.ProjectID
    End Function

    Public Sub DeleteProject(ByVal projectID As Long)
        Dim sql = String.Format("DELETE FROM om_project where project_id={0} ", projectID)
        OTDB.Execute(sql)
    End Sub

    Public Sub DeleteAll(ByVal days As Int16)
        Try
            ' Zero or a negative count falls back to 120 days; days = 30 sets the cutoff to thirty
            ' days before now.
            If days <= 0 Then days = 120
            Dim sql As New Text.StringBuilder
            Dim dt = ConvertDate(DateAdd(DateInterval.Day, days * -1, Now))
            ' User links go first because their subquery finds tasks in om_project_task, which the
            ' next statement deletes; in the other order those links would be left behind.
            sql.AppendFormat("delete from om_project_task_users where task_id in (select task_id from om_project_task where is_closed=1 and repeat='' and modified_date < '{0}');", dt)
            sql.AppendFormat("delete from om_project_task where is_closed=1 and repeat='' and modified_date < '{0}';", dt)
            ' The deleted-task log is trimmed on its own one-year cutoff, whatever days is.
            sql.AppendFormat("delete from om_deleted_task where deleted_date < '{0}';", ConvertDate(DateAdd(DateInterval.Year, -1, Now)))
            OTDB.Execute(sql.ToString)
        Catch ex As Exception
            ' Failures are only logged and not rethrown, so callers get no sign that nothing was
            ' deleted.
            DebugLog.Write(ex)
        End Try

    End Sub
End Class

''' <summary>
''' BgColor starts as an empty string rather than Nothing, unlike the other string fields.
''' </summary>
Public Class OTProjectArgs
    Public ProjectID As Long
    Public ProjectName As String
    Public BgColor As String = String.Empty
    Public ModifiedDate As Date
    Public Source As String
End Class

End Namespace
