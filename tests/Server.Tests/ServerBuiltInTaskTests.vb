Imports System.Net
Imports BELREDOR.CALTANIA
Imports Xunit

''' <summary>
''' The server program's built-in tasks (024 BuiltInTask over 026 OutputCalendar): the server opens its task database
''' (OutputTask.db3 beside it) at start, so a task posted to its Web API (TaskController) is stored there.
''' </summary>
Public Class ServerBuiltInTaskTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _server As ServerProcess
    Private ReadOnly _run As ServerRunTests

    Public Sub New(server As ServerProcess)
        _server = server
        _run = New ServerRunTests(server)
    End Sub

    <Fact>
    Public Sub ATaskPostedToTheWebApiIsStoredInTheServersTaskDatabase()
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
        Dim assignee = db.GetUser(_run.CompanyUser("tad", "Tasks"))
        Using ctx As New Entity.JalriVia(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            ctx.AddToom_api(New Model.om_api With {.company_id = assignee.CompanyID, .name = "tasks", .api_key = "key-tad"})
            ctx.SaveChanges()
        End Using
        Dim answer As String = Nothing
        Dim until = Date.Now.AddSeconds(60)
        Do
            Try
                Using web As New WebClient()
                    web.Headers("API-Key") = "key-tad"
                    web.Headers("Content-Type") = "application/json"
                    answer = web.UploadString("http://localhost:14126/api/task", "{""taskname"":""Write the report"",""assignee"":""tad"",""duedate"":""2030-01-31""}")
                End Using
            Catch ex As WebException When Date.Now < until AndAlso ex.Response Is Nothing
                Threading.Thread.Sleep(1000)
            End Try
        Loop While answer Is Nothing
        Assert.Contains("""success"":true", answer)

        modCommon.OpenCalendarDBConnection(Path.Combine(_server.Folder, "OutputTask.db3"))
        Dim task = New OutputCalendar.OTProjectTask().GetProjectTaskList(assignee.UserID).Single()
        Assert.Equal("Write the report", task.TaskName)
        Assert.Equal(assignee.UserID, task.AssigneeID)
    End Sub
End Class
