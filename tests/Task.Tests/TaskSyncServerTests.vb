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

        ''' <summary>As the task list's check box ("C" completes) and approval form and icons (SubmitForApproval, Approve) do,
        ''' once the statuses have come with a full sync (the calendar list's Sync).</summary>
        Public Sub Act(name As String, action As String, Optional comment As String = "")
            Dim db As New OTDatabase(Path.Combine(PluginHost.AppDataPath, "OT.db3"))
            If New OTTaskStatus().GetTaskStatusList(db, "", 0).Count = 0 Then SyncServer.ThreadSyncTasks(-1)
            Dim until = Date.Now.AddSeconds(30)
            While New OTTaskStatus().GetTaskStatusList(db, "", 0).Count = 0 AndAlso Date.Now < until
                Threading.Thread.Sleep(500)
            End While
            Dim id = CLng(db.SelectWith("select server_task_id from om_project_task where task_name=@p0", name).Rows(0)(0))
            If action = "C" Then Actions.UpdateTaskStatus(id, "", "C", 0) Else Actions.SaveTaskSubmitApproval(id, "", 0, action, comment)
        End Sub

        ''' <summary>The status code (system_defined) of the user's copy of the task, once it is the one expected (a change by
        ''' another user is synced 30 s after its notice; the statuses come with a first full sync).</summary>
        Public Function StatusOf(name As String, expected As String) As String
            Dim db As New OTDatabase(Path.Combine(PluginHost.AppDataPath, "OT.db3"))
            If New OTTaskStatus().GetTaskStatusList(db, "", 0).Count = 0 Then SyncServer.ThreadSyncTasks(-1)
            Dim until = Date.Now.AddSeconds(60), code As String
            Do
                Dim rows = db.SelectWith("select s.system_defined from om_project_task t join om_task_status s on s.status_id=t.task_status_id where t.task_name=@p0", name).Rows
                code = If(rows.Count > 0, CStr(rows(0)(0)), "")
                If code = expected OrElse Date.Now > until Then Return code
                Threading.Thread.Sleep(500)
            Loop
        End Function

        ''' <summary>The task's notes (its activity) in the user's copy.</summary>
        Public Function NotesOf(name As String) As String
            Return CStr(New OTDatabase(Path.Combine(PluginHost.AppDataPath, "OT.db3")).SelectWith("select notes from om_project_task where task_name=@p0", name).Rows(0)(0))
        End Function

        ''' <summary>The status changes still waiting for the server's answer (reverted when none comes), once none is left.</summary>
        Public Function PendingStatus() As String
            Dim db As New OTDatabase(Path.Combine(PluginHost.AppDataPath, "OT.db3"))
            Dim until = Date.Now.AddSeconds(30), pending As String
            Do
                Dim rows = db.SelectWith("select value from om_task_settings where type='pending_task_status'").Rows
                pending = If(rows.Count > 0, CStr(rows(0)(0)), "")
                If pending = "" OrElse Date.Now > until Then Return pending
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
    Public Sub TaskThatAnnCreatesForBenIsCompletedAndSubmittedByHimAndApprovedByHer()
        Dim annDomain As AppDomain = Nothing, benDomain As AppDomain = Nothing, annID, benID As Long
        Dim ann = Client("ann", annDomain, annID), ben = Client("ben", benDomain, benID)
        Try
            ann.CreateTask("Quarterly report", benID)
            Assert.Equal({"Quarterly report"}, ben.MyTasks())
            ' Ben completes it and asks for approval; Ann approves (the server's seeded statuses: C, P, C).
            ben.Act("Quarterly report", "C")
            Assert.Equal("C", ann.StatusOf("Quarterly report", "C"))
            ben.Act("Quarterly report", "SubmitForApproval", "Figures checked")
            Assert.Equal("P", ann.StatusOf("Quarterly report", "P"))
            Assert.Contains("""Comment"":""Figures checked""", ann.NotesOf("Quarterly report"))
            ann.Act("Quarterly report", "Approve")
            Assert.Equal("C", ben.StatusOf("Quarterly report", "C"))
            ' The server's answers cleared the pending changes on both sides.
            Assert.Equal("", ben.PendingStatus())
            Assert.Equal("", ann.PendingStatus())
        Finally
            ann.SignOff()
            ben.SignOff()
            AppDomain.Unload(annDomain)
            AppDomain.Unload(benDomain)
        End Try
    End Sub
End Class
