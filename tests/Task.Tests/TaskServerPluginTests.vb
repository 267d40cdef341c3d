Imports System.Data.SQLite
Imports BELREDOR.PluginService
Imports Xunit

''' <summary>The server's "Output Task" plug-in (021 Server) over the server's task database (026 OutputCalendar).</summary>
Public Class TaskServerPluginTests
    Implements IDisposable

    Private ReadOnly _path As String = Path.Combine(Path.GetTempPath(), "outputtask-" & Guid.NewGuid().ToString("N") & ".db3")

    Public Sub New()
        modCommon.OpenCalendarDBConnection(_path)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        IO.File.Delete(_path)
    End Sub

    <Fact>
    Public Sub PluginServiceFindsTheTaskPluginInformation()
        Dim dir = Path.GetDirectoryName(GetType(BELREDOR.Task.OutputInformation).Assembly.Location)
        Dim found = PluginServices.ReadPlugins(dir).Where(Function(p) p.IInformationClassName = "BELREDOR.Task.OutputInformation").ToList()
        Assert.Single(found)
        Dim info = CType(PluginServices.CreateInstance(found(0).AssemblyPath, found(0).IInformationClassName), BELREDOR.Plugin.IPluginInformation)
        Assert.Equal("Output Task", info.Title)
        Assert.NotNull(info.Logo)
    End Sub

    <Fact>
    Public Sub DetailsGrantAllUsersOrTheSelectedOnes()
        Dim m As New BELREDOR.Task.ServiceModule()
        m.Init(Nothing, "OutputTask")
        Dim settings As New OutputCalendar.OTSettings()
        settings.AddSetting("url", "http://127.0.0.1:8080/tasks")
        Dim details = m.GetDetails()
        Assert.Equal("Output Task", details.Name)
        Assert.Equal("http://127.0.0.1:8080/tasks", details.URL)
        Assert.Equal({-1L}, details.GrandUsers)

        settings.AddSetting("usertype", "S")
        Assert.Equal({0L}, m.GetDetails().GrandUsers)
        OTDB.Execute("insert into om_task_user (om_user_id) values (5); insert into om_task_user (om_user_id) values (8)")
        Assert.Equal({5L, 8L}, m.GetDetails().GrandUsers)
    End Sub
End Class
