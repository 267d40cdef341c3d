Imports System.Reflection
Imports OutputCalendar
Imports Xunit

''' <summary>
''' The server program's task side: its loading of the task plug-in (021 Server, found by 027) and the repeat-task
''' step of its daily timer (TaskActions.ProcessRepeatTasks), both over the server's task database (026 OutputCalendar).
''' </summary>
Public Class ServerTaskTests
    Public Sub New()
        OpenCalendarDBConnection(Path.Combine(Path.GetTempPath(), "outputtask-" & Guid.NewGuid().ToString("N") & ".db3"))
    End Sub

    <Fact>
    Public Sub LoadPlugins_InitsTheTaskDisplayModuleAndListsItForTheUsersItGrants()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim dll = GetType(BELREDOR.Task.ServiceModule).Assembly.Location
        File.Copy(dll, Path.Combine(dir, Path.GetFileName(dll)))
        Call New OTSettings().AddSetting("usertype", "S")
        OTDB.Execute("insert into om_task_user (om_user_id) values (5)")

        MainListener.LoadPlugins(dir)

        Dim listed = CType(GetType(MainListener).Assembly.GetType("modCommon").GetField("gOutputPlugins").GetValue(Nothing), BELREDOR.Plugin.PluginList)
        Dim task = listed.Plugins.Single(Function(p) p.Name = "Output Task")
        Assert.Equal({5L}, task.GrandUsers)
        Dim modCommon = Assembly.LoadFrom(Path.Combine(dir, Path.GetFileName(dll))).GetTypes().Single(Function(m) m.Name = "ModCommon")
        Assert.Same(ServerPluginHost.Instance, modCommon.GetField("PLUGIN_SERVICE_HOST").GetValue(Nothing))
        Assert.Equal(PluginAction.GetPluginID("BELREDOR.Task.Server"), modCommon.GetField("PLUGIN_ID").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub ProcessRepeatTasks_ReopensAPastDailyTaskForToday()
        Call New OTTaskStatus().AddTaskStatus(New List(Of OTTaskStatusArgs) From {New OTTaskStatusArgs With {.TaskStatusName = "Open", .SystemDefined = "O"},
                                                                                  New OTTaskStatusArgs With {.TaskStatusName = "Closed", .SystemDefined = "C", .IsClosed = True}})
        Dim statuses = New OTTaskStatus().GetTaskStatusList("")
        Dim tasks As New OTProjectTask
        Dim id = tasks.AddProjectTask(New OTProjectTaskArgs With {.TaskName = "Stand-up notes", .Source = "", .CreatedBy = 1, .AssigneeID = 4, .CreatedDate = Now,
                                                                  .StartDate = Now.AddDays(-3), .FinishDate = Now.AddDays(-3), .Repeat = "0", .IsClosed = True,
                                                                  .TaskStatusID = statuses.Single(Function(s) s.SystemDefined = "C").TaskStatusId})

        TaskActions.ProcessRepeatTasks()

        Dim task = tasks.GetProjectTask(id)
        Assert.False(task.IsClosed)
        Assert.Equal(statuses.Single(Function(s) s.SystemDefined = "O").TaskStatusId, task.TaskStatusID)
        Assert.Equal(Today.ToUniversalTime().Date, task.FinishDate.Date)
    End Sub
End Class
