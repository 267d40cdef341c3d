Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports BELREDOR.Host
Imports BELREDOR.OMDB
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.Task
Imports Xunit

''' <summary>
''' The client task plug-in (021) as the client program joins it: the host's AddPlugin (Init with the host and the
''' user's folder, here a temp folder) and the elements the host hands on. The test plays the server: it takes the
''' requests the plug-in sends and hands back the answers.
''' </summary>
Public Class TaskClientTests
    Implements IDisposable

    Private Const Me_ As Long = 7
    Private ReadOnly _config As String = Path.Combine(Path.GetTempPath(), "taskclient-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New TaskModule
    Private ReadOnly _sent As New BlockingCollection(Of Message)
    Private ReadOnly _onSend As TaskEventHandlers.BeforeTaskSendMessageEventHandler = Sub(id, type, msg) _sent.Add(msg)

    Public Sub New()
        ' The user's folder (ApplicationData) is XDG_CONFIG_HOME under Mono.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _config)
        _host.CurrentUser = New User.UserInfo With {.UserId = Me_, .Key = "7", .JKey = New Jid("7@srv"), .Name = "ann", .DisplayName = "Ann"}
        AddHandler TaskEventHandlers.BeforeTaskSendMessage, _onSend
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler TaskEventHandlers.BeforeTaskSendMessage, _onSend
        _module.SignOff() ' as at sign-out: the next user's folder opens its own database
        SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(_config, True)
        Catch ex As IOException
        End Try
    End Sub

    Private ReadOnly Property DbPath As String
        Get
            Return Path.Combine(_config, Client.Constants.PRODUCT_FOLDER_NAME, "OT.db3")
        End Get
    End Property

    Private Sub Join()
        ' What the host's LoadPlugins finds for BELREDOR.Task.dll by 020's names; then the plug-in is enabled.
        _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Task"}, .Module = _module, .Assembly = GetType(TaskModule).Assembly,
                        .ListClassName = PluginListClassNames.OUTPUT_TASK, .DetailClassName = PluginDetailClassNames.TASK})
        _module.Enabled(Path.GetDirectoryName(DbPath))
    End Sub

    Private Function NextRequest(type As String) As Message
        Dim m As Message = Nothing
        Do
            Assert.True(_sent.TryTake(m, 10000), "the plug-in sent no " & type)
        Loop Until m.GetAttribute("tasktype") = type
        Return m
    End Function

    ''' <summary>The server's answer to a task request (command OTTASK_SYNC), as the host hands it to the plug-ins.</summary>
    Private Sub Answer(request As Message, body As String)
        Dim m As New Message With {.Id = request.Id, .Body = body}
        m.SetAttribute("cmd", 118)
        m.SetAttribute("pluginid", request.GetAttribute("pluginid"))
        m.SetAttribute("tasktype", request.GetAttribute("tasktype"))
        m.SetAttribute("success", "true")
        _host.HandToPlugins(m)
    End Sub

    Private Function MyList() As List(Of OTProjectTaskArgs)
        ' The query of the task list's "My" tab (TaskList.LoadTask).
        Return New OTProjectTask().GetProjectTaskList(New OTDatabase(DbPath), 0, "D", "M", Me_, 0, 20, "", 0, False, False, 0, "", "", False, False, True)
    End Function

    ''' <summary>The server's task list answer, in its own type (026 OutputCalendar.ProjectTaskResponse).</summary>
    Private Shared Function TaskJson(id As Long, name As String) As String
        Dim r As New OutputCalendar.ProjectTaskResponse
        r.tasks.Add(New OutputCalendar.ProjectTasks With {.task_id = id, .task_number = id, .name = name, .assignee_id = Me_, .created_by = Me_,
                    .task_status_id = 1, .groupchat_key = "g" & id, .start_date = Today.ToString("yyyy-MM-dd"), .finish_date = Today.AddDays(2).ToString("yyyy-MM-dd"),
                    .created_date = Now.ToString("yyyy-MM-dd HH:mm:ss"), .followers = {}})
        Return Newtonsoft.Json.JsonConvert.SerializeObject(r)
    End Function

    <Fact>
    Public Sub HostJoinsTheModuleWhichReadsTheTaskDatabaseInTheUsersFolder()
        Directory.CreateDirectory(Path.GetDirectoryName(DbPath))
        Dim db As New OTDatabase(DbPath)
        Dim t As New OTProjectTaskArgs With {.ServerTaskID = 41, .TaskNumber = 41, .TaskName = "Plan &amp; write", .GroupChatKey = "g41", .AssigneeID = Me_,
            .CreatedBy = Me_, .ModifiedBy = Me_, .TaskStatusID = 1, .CreatedDate = Now, .ModifiedDate = Now, .Followers = New List(Of OTProjectTaskUserArgs)}
        Call New OTProjectTask().AddProjectTask(db, {t}.ToList(), "", Nothing, Me_)

        Join()

        ' The task chat's header: the task's name and number from the module's database.
        Dim tab = _module.GetTabInfo("g41")
        Assert.Equal("Plan & write", tab.ChatHeader)
        Assert.Equal(Me_, tab.Assignee)
        ' The Task tab shows the plug-in's own list with the host.
        _host.ChangeTaskListTab()
        Assert.IsType(Of TaskList)(_host.GetListForm())
        Assert.Equal({"Plan &amp; write"}, MyList().Select(Function(x) x.TaskName))
    End Sub

    <Fact>
    Public Sub TaskCreatedOnTheDetailPageIsSentAndItsAnswerReported()
        Join()
        Dim reported As PostTaskArg = Nothing
        Dim onAdd As TaskEventHandlers.AddResponseEventHandler = Sub(ok, arg, err) If ok Then reported = arg
        AddHandler TaskEventHandlers.AddResponse, onAdd
        Try
            Dim due = Today.AddDays(3).ToShortDateString()
            ' What the detail page's script calls on Save.
            Call New TaskScriptHelper(New TaskDetail(0)).AddTask("Write report", Today.ToShortDateString(), "", due, "", "12", "12||", "1", "0", "1",
                                                                 "", "Quarterly", "0", "Bob", "")
            Dim request = NextRequest("ADDTASK")
            Dim posted = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PostTaskArg)(request.Body)
            Assert.Equal({"Write report", "12", "Bob", "12||"}, {posted.taskname, CStr(posted.assigneeid), posted.assigneename, posted.followers})

            Answer(request, "{""task_id"":""51""}")
            Assert.Equal(51L, reported.taskid)
            Assert.Equal("Write report", reported.taskname)
        Finally
            RemoveHandler TaskEventHandlers.AddResponse, onAdd
        End Try
    End Sub

    <Fact>
    Public Sub ServersSyncNoticeMakesThePluginAskForTasksAndStoreTheAnswer()
        Join()
        _host.Client.Authenticated = True
        Dim notice As New Message With {.From = New Jid("7@srv")}
        notice.SetAttribute("cmd", 116)
        notice.SetAttribute("source", "")
        notice.SetAttribute("tasktype", "addtask")
        _host.HandToPlugins(notice)

        Dim request = NextRequest("TASK")
        Assert.Equal(Me_, CLng(Newtonsoft.Json.Linq.JObject.Parse(request.Body)("userid")))
        Answer(request, TaskJson(52, "Synced task"))
        Assert.Equal({"Synced task"}, MyList().Select(Function(x) x.TaskName))
    End Sub

    <Fact>
    Public Sub BoardOpenedThroughTheModulePutsALateTaskInTheOverdueColumn()
        Join()
        Dim open As New Message
        open.SetAttribute("openseparatewindow", "1")
        _host.HandToPlugins(open)

        Dim board = Application.OpenForms.OfType(Of TaskBoard)().Single()
        Try
            Dim status = board.GetTaskDueStatus("O", Today.AddDays(-5), Today.AddDays(-5), Now.AddDays(-2), Now).Split("|"c)
            Assert.Equal({"Overdue: 2 days", "OverDue", "overdue-text"}, status)
            Assert.Equal("Tomorrow", board.GetTaskDueStatus("O", Today, New Date(1900, 1, 1), Today.AddDays(1).AddHours(9), Now).Split("|"c)(1))
        Finally
            board.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The client program with the task plug-in in a domain of its own: the board keeps its choices in the client's
    ''' database (012, EF6), whose configuration a domain takes once, and the server tests' helpers take EF6's default
    ''' in the test's domain.
    ''' </summary>
    Public Class BoardProgram
        Inherits MarshalByRefObject

        ''' <summary>Turns the board's "Display in systray" on, then the board is gone (as after a restart); opens it
        ''' again and closes it. Returns whether it was hidden instead of closed.</summary>
        Public Function ReopenedBoardHidesOnClose(folder As String) As Boolean
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
            Dim host As New PluginHost
            host.CurrentUser = New User.UserInfo With {.UserId = Me_, .Key = "7", .JKey = New Jid("7@srv"), .Name = "ann", .DisplayName = "Ann"}
            Dim taskModule As New TaskModule
            host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Task"}, .Module = taskModule, .Assembly = GetType(TaskModule).Assembly,
                           .ListClassName = PluginListClassNames.OUTPUT_TASK, .DetailClassName = PluginDetailClassNames.TASK})
            taskModule.Enabled(Path.Combine(folder, Client.Constants.PRODUCT_FOLDER_NAME))
            Dim open As New Message
            open.SetAttribute("openseparatewindow", "1")
            host.HandToPlugins(open)
            Dim first = Application.OpenForms.OfType(Of TaskBoard)().Single()
            first.SetLoadChange(True)
            first.Dispose()

            host.HandToPlugins(open)
            Dim board = Application.OpenForms.OfType(Of TaskBoard)().Single()
            Try
                board.Close()
                Return board IsNot first AndAlso Not board.IsDisposed AndAlso Not board.Visible
            Finally
                board.Dispose()
                taskModule.SignOff()
            End Try
        End Function
    End Class

    <Fact>
    Public Sub BoardOpenedAgainKeepsDisplayInSystraySoClosingHidesIt()
        ' The test's domain builds its EF model first (as ServerProcess.CompanyUsersApart does).
        Dim first As New System.Data.Entity.DbModelBuilder()
        Dim domain = AppDomain.CreateDomain("board", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim program = CType(domain.CreateInstanceAndUnwrap(GetType(BoardProgram).Assembly.FullName, GetType(BoardProgram).FullName), BoardProgram)
            ' With the stored choice the board hides to the tray instead of closing.
            Assert.True(program.ReopenedBoardHidesOnClose(_config))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub NewTaskAskedFromAChatAsksTheCalendarForATaskWithThatUser()
        Join()
        Dim calendar As New CalendarInbox
        _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {PluginNames.MEETING}, .Module = calendar.GetTransparentProxy()})
        ' A user's chat asks the task plug-in for a new task with that user (user ids run past 32767).
        Dim ask As New Message With {.Id = "40000@srv"}
        ask.SetAttribute("newtask", "1")
        _module.OnReceived(ask)

        ' The calendar is asked to open its event window for a new task assigned to him.
        Dim e As Message = Nothing
        Assert.True(calendar.Received.TryTake(e, 5000), "the calendar was not asked")
        Assert.Equal({"1", "40000"}, {e.GetAttribute("newtask"), e.GetAttribute("assignee")})
    End Sub

    ''' <summary>
    ''' The calendar plug-in as far as the task plug-in reaches it: a client module (020's IModule, whose name the
    ''' server contract shares here) that keeps the messages it is handed.
    ''' </summary>
    Private Class CalendarInbox
        Inherits Runtime.Remoting.Proxies.RealProxy
        Public ReadOnly Received As New BlockingCollection(Of Message)

        Public Sub New()
            MyBase.New(GetType(TaskModule).GetInterface("IModule"))
        End Sub

        Public Overrides Function Invoke(msg As Runtime.Remoting.Messaging.IMessage) As Runtime.Remoting.Messaging.IMessage
            Dim c = CType(msg, Runtime.Remoting.Messaging.IMethodCallMessage)
            If c.MethodName = "OnReceived" Then Received.Add(CType(c.Args(0), Message))
            Return New Runtime.Remoting.Messaging.ReturnMessage(Nothing, Nothing, 0, c.LogicalCallContext, c)
        End Function
    End Class
End Class
