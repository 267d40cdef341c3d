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
        Using ctx As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            ctx.AddToom_api(New Model.om_api With {.company_id = assignee.CompanyID, .name = "tasks", .api_key = "key-tad"})
            ctx.SaveChanges()
        End Using
        Assert.Contains("""success"":true", PostToWebApi("key-tad", "task", "{""taskname"":""Write the report"",""assignee"":""tad"",""duedate"":""2030-01-31""}"))

        modCommon.OpenCalendarDBConnection(Path.Combine(_server.Folder, "OutputTask.db3"))
        Dim task = New OutputCalendar.OTProjectTask().GetProjectTaskList(assignee.UserID).Single()
        Assert.Equal("Write the report", task.TaskName)
        Assert.Equal(assignee.UserID, task.AssigneeID)
    End Sub

    ''' <summary>A leave posted to the Web API (api/leave, LeaveController) names its type in other letters than the
    ''' stored one: it is stored with that type.</summary>
    <Fact>
    Public Sub ALeavePostedToTheWebApiFindsItsTypeWhateverItsLetters()
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
        Dim lou = db.GetUser(_run.CompanyUser("lou", "Leaves"))
        Using ctx As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            ctx.AddToom_api(New Model.om_api With {.company_id = lou.CompanyID, .name = "leaves", .api_key = "key-lou"})
            ctx.SaveChanges()
        End Using
        modCommon.OpenCalendarDBConnection(Path.Combine(_server.Folder, "OutputTask.db3"))
        Dim status As New OutputCalendar.OTTaskStatus()
        status.AddTaskStatus(New List(Of OutputCalendar.OTTaskStatusArgs) From {New OutputCalendar.OTTaskStatusArgs With {.TaskStatusName = "Sick", .Source = "le"}})
        Dim sick = status.GetTaskStatusList("le").Single()
        Assert.Contains("""success"":true", PostToWebApi("key-lou", "leave", "{""user"":""lou"",""startdate"":""2030-02-04T00:00:00Z"",""type"":""SICK""}"))
        Dim leave = New OutputCalendar.OTProjectTask().GetProjectTaskList(lou.UserID).Single(Function(t) t.Source = "le")
        Assert.Equal(sick.TaskStatusId, leave.TaskStatusID)
    End Sub

    ''' <summary>A reminder posted to the Web API (api/reminder, ReminderController) with details keeps them.</summary>
    <Fact>
    Public Sub AReminderPostedToTheWebApiKeepsItsDetails()
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
        Dim rex = db.GetUser(_run.CompanyUser("rex", "Reminders"))
        Using ctx As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            ctx.AddToom_api(New Model.om_api With {.company_id = rex.CompanyID, .name = "reminders", .api_key = "key-rex"})
            ctx.SaveChanges()
        End Using
        Assert.Contains("""success"":true", PostToWebApi("key-rex", "reminder", "{""title"":""Call the bank"",""user"":""rex"",""date"":""2030-03-04T09:00:00Z"",""details"":""Ask for the March statement""}"))
        Using ctx As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            Assert.Equal("Ask for the March statement", ctx.om_notes.Single(Function(n) n.title = "Call the bank").description)
        End Using
    End Sub

    ''' <summary>Posts JSON to the running server's Web API with the company's API key, once its port answers.</summary>
    Private Shared Function PostToWebApi(apiKey As String, route As String, json As String) As String
        Dim until = Date.Now.AddSeconds(60)
        Do
            Try
                Using web As New WebClient()
                    web.Headers("API-Key") = apiKey
                    web.Headers("Content-Type") = "application/json"
                    Return web.UploadString("http://localhost:14126/api/" & route, json)
                End Using
            Catch ex As WebException When Date.Now < until AndAlso ex.Response Is Nothing
                Threading.Thread.Sleep(1000)
            End Try
        Loop
    End Function
End Class
