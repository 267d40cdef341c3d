Imports BELREDOR.Host
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports BELREDOR.Task
Imports Xunit

''' <summary>
''' Tasks sync through the server program (Server.Tests' ServerProcess): two client programs (030's host with the task
''' plug-in) signed in as Ann and Ben. Each runs in an AppDomain and user folder of its own, as the plug-in keeps its
''' host and task database in shared fields.
''' </summary>
Public Class TaskSyncServerTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "tasksync-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben")
    End Sub

    ''' <summary>A client program with the task plug-in, in the domain it is made in.</summary>
    Public Class TaskClient
        Inherits MarshalByRefObject
        Private _host As PluginHost

        ''' <summary>Signs in with the user's folder as ApplicationData; returns the user's id.</summary>
        Public Function SignIn(folder As String, name As String) As Long
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
            _host = New PluginHost
            _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Task"}, .Module = New TaskModule, .Assembly = GetType(TaskModule).Assembly,
                            .ListClassName = PluginListClassNames.OUTPUT_TASK, .DetailClassName = PluginDetailClassNames.TASK})
            Dim err = _host.SignIn("127.0.0.1", 14120, name, name & "-pw")
            If err IsNot Nothing Then Throw New InvalidOperationException(err)
            Return _host.CurrentUser.UserId
        End Function

        ''' <summary>What the detail page's script calls on Save for a new task.</summary>
        Public Sub CreateTask(name As String, assignee As Long)
            Call New TaskScriptHelper(New TaskDetail(0)).AddTask(name, Today.ToShortDateString(), "", Today.AddDays(3).ToShortDateString(), "",
                                                                 CStr(assignee), assignee & "||", "1", "0", "1", "", "", "0", "", "")
        End Sub

        ''' <summary>The "My" tab of the user's task list (TaskList.LoadTask's query), once it lists a task.</summary>
        Public Function MyTasks() As String()
            Dim db As New OTDatabase(Path.Combine(PluginHost.AppDataPath, "OT.db3"))
            Dim until = Date.Now.AddSeconds(30)
            Dim names As String()
            Do
                names = New OTProjectTask().GetProjectTaskList(db, 0, "D", "M", _host.CurrentUser.UserId, 0, 20, "", 0, False, False, 0, "", "", False, False, True).
                    Select(Function(t) t.TaskName).ToArray()
                If names.Length > 0 OrElse Date.Now > until Then Return names
                Threading.Thread.Sleep(500)
            Loop
        End Function

        Public Sub SignOff()
            _host.SignOff()
        End Sub
    End Class

    Private Function Client(name As String, ByRef domain As AppDomain, ByRef id As Long) As TaskClient
        domain = AppDomain.CreateDomain(name, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim c = CType(domain.CreateInstanceAndUnwrap(GetType(TaskClient).Assembly.FullName, GetType(TaskClient).FullName), TaskClient)
        id = c.SignIn(Path.Combine(_folder, name), name)
        Return c
    End Function

    <Fact>
    Public Sub TaskThatAnnCreatesForBenIsListedByBensClient()
        Dim annDomain As AppDomain = Nothing, benDomain As AppDomain = Nothing, annID, benID As Long
        Dim ann = Client("ann", annDomain, annID), ben = Client("ben", benDomain, benID)
        Try
            ann.CreateTask("Quarterly report", benID)
            Assert.Equal({"Quarterly report"}, ben.MyTasks())
        Finally
            ann.SignOff()
            ben.SignOff()
            AppDomain.Unload(annDomain)
            AppDomain.Unload(benDomain)
        End Try
    End Sub
End Class
