' Reads and writes the om_project table of project names, background colors and modified dates.
' Every query result is mapped into OTProjectArgs through the shared AssignArg helpers. AddProject
' looks a project up by name through GetProjectID and inserts a row only when that lookup returns
' 0. DeleteAll is a cleanup that also reaches into the task, task user and deleted task tables.
Imports BELREDOR.Plugin

Namespace DB.SQLite
    Public Class OTProject
        Public Function GetProject(projectID As Long) As OTProjectArgs
            Dim sql As String = String.Format("select * from om_project where project_id={0}",
                                              projectID)
            Return AssignArg(OTDB.Select(sql))
        End Function

        Public Function GetProjects(projectIDs As Long()) As List(Of OTProjectArgs)
            Dim sql As String = String.Format("select * from om_project where project_id in ({0})",
                                              String.Join(",", projectIDs))
            Return AssignArgList(OTDB.Select(sql))
        End Function

        Public Function GetProjectID(projectName As String) As Long
            Try
                Dim sql As String = String.Format("select project_id from om_project where project_name='{0}'",
                                                  DbCommon.ToSQL(projectName))
                Dim t As DataTable = OTDB.Select(sql)
                Dim r = (From row In t Select row.Field(Of Long)("project_id")).FirstOrDefault
                Return r
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Returns the first row's args, or Nothing when the table is empty.
        ''' </summary>
        Private Function AssignArg(dt As DataTable) As OTProjectArgs
            Dim lst = From r In dt Select AssignArg(r)
            Return lst.FirstOrDefault
        End Function

        Private Function AssignArgList(dt As DataTable) As List(Of OTProjectArgs)
            Return (From r In dt Select AssignArg(r)).ToList
        End Function

        ''' <summary>
        ''' Assigns the row's Object values straight to typed fields, relying on implicit
        ''' conversion.
        ''' </summary>
        Private Function AssignArg(r As DataRow) As OTProjectArgs
            Dim oMe As OTProjectArgs = New OTProjectArgs
            oMe.ProjectID = r("project_id")
            oMe.ProjectName = r("project_name")
            oMe.BgColor = r("bg_color")
            oMe.ModifiedDate = r("modified_date")
            Return oMe
        End Function

        ''' <summary>
        ''' Get project list for Sync Out task
        ''' </summary>
        ''' <param name="syncDate">Only projects modified after this date</param>
        ''' <returns>List of OTProjectArgs</returns>
        Public Function GetProjectList(Optional syncDate As Date = #1/1/1900#) As List(Of OTProjectArgs)
            Dim sql As String
            ' The default date leaves the year at 1900, which selects every project; a later date
            ' keeps only projects modified strictly after it.
            If syncDate.Year > 1900 Then
                sql = String.Format("select * from om_project where modified_date > '{0}'", DbCommon.ConvertFullDate(syncDate))
            Else
                sql = "select * from om_project"
            End If
            Return AssignArgList(OTDB.Select(sql))
        End Function

        Public Function AddProject(args As OTProjectArgs) As Long
            Dim sql As String = String.Format("select count(*) from om_project where project_name='{0}'",
                                              DbCommon.ToSQL(args.ProjectName))
            ' An existing name yields its id, so no duplicate row is inserted and that id is
            ' returned.
            args.ProjectID = GetProjectID(args.ProjectName)
            ' The name and color are passed through DbCommon.ToSQL on the caller's own args
            ' object, so the caller sees the changed values afterwards.
            args.ProjectName = DB.DbCommon.ToSQL(args.ProjectName)
            args.BgColor = DB.DbCommon.ToSQL(args.BgColor)
            Dim isInsert As Boolean
            If args.ProjectID = 0 Then
                isInsert = True
                sql = String.Format("INSERT INTO om_project (project_name, bg_color, modified_date) VALUES  ('{0}', '{1}', '{2}') ",
             args.ProjectName,
             args.BgColor,
             DbCommon.ConvertFullDate(Now.ToUniversalTime))
            Else
            End If
            OTDB.Execute(sql)
            If isInsert Then
                ' The new id is read back as the largest project_id, which assumes the inserted
                ' row got the highest id.
                sql = String.Format("select max(project_id) from om_project")
                args.ProjectID = OTDB.ExecuteScalar(sql, DataType.integer)
            End If
            Return args.ProjectID
        End Function

        Public Sub DeleteProject(projectID As Long)
            Dim sql As String = String.Format("DELETE FROM om_project where project_id={0} ",
                                              projectID)
            OTDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Delete done task record older then x days
        ''' </summary>
        ''' <param name="days">Default 30 days</param>
        Public Sub DeleteAll(days As Short)
            Try
                ' Zero or negative values fall back to 30 days.
                If days <= 0 Then days = 30
                Dim sb As New Text.StringBuilder
                Dim toDeleteDate As String = DbCommon.ConvertDate(DateAdd(DateInterval.Day, -1 * days, Now))
                ' Task user rows are deleted before their tasks because the subquery finds the
                ' closed tasks in om_project_task; run after the task delete, it would match
                ' nothing and leave those user rows behind.
                sb.AppendFormat("delete from om_project_task_users where task_id in (select task_id from om_project_task where is_closed=1 and modified_date < '{0}');", toDeleteDate)
                sb.AppendFormat("delete from om_project_task where is_closed=1 and modified_date < '{0}';", toDeleteDate)
                ' Deletion records use a fixed one-year cutoff, independent of days.
                sb.AppendFormat("delete from om_deleted_task where deleted_date < '{0}';",
DbCommon.ConvertDate(DateAdd(DateInterval.Year, -1, Now)))
                OTDB.Execute(sb.ToString)
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End Sub
    End Class

    Public Class OTProjectArgs
        Public ProjectID As Long
        Public ProjectName As String
        Public BgColor As String = String.Empty
        Public ModifiedDate As Date
    End Class

End Namespace
