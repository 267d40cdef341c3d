Imports System.Reflection
Imports BELREDOR.Plugin
Imports Xunit

''' <summary>The server program's own plug-in loading (024 MainListener.LoadPlugins) with its real host.</summary>
Public Class ServerHostPluginTests

    <Fact>
    Public Sub LoadPlugins_InitsVideoConferenceAndWallWithTheServerHost()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each t In {GetType(VideoConferenceInformation), GetType(BELREDOR.Wall.WallInformation)}
            File.Copy(t.Assembly.Location, Path.Combine(dir, Path.GetFileName(t.Assembly.Location)))
        Next

        MainListener.LoadPlugins(dir)

        For Each t In {GetType(VideoConferenceInformation), GetType(BELREDOR.Wall.WallInformation)}
            Dim pluginID = PluginAction.GetPluginID(t.Assembly.GetName().Name)
            Assert.True(PluginAction.IsPluginEnabled(pluginID))
            Dim modCommon = Assembly.LoadFrom(Path.Combine(dir, Path.GetFileName(t.Assembly.Location))).GetTypes().Single(Function(m) m.Name = "ModCommon")
            Assert.Same(ServerPluginHost.Instance, modCommon.GetField("PLUGIN_HOST").GetValue(Nothing))
            Assert.Equal(pluginID, modCommon.GetField("PLUGIN_ID").GetValue(Nothing))
        Next
        Assert.Equal("Video Conference Integration", PluginAction.GetPluginDetails(PluginAction.GetPluginID("BELREDOR.VideoConference")).Name)
    End Sub

    ''' <summary>Each module's AddHandlers runs after its Init: the interlink plug-in (028) then hears the server's plug-in update check.</summary>
    <Fact>
    Public Sub LoadPlugins_AddsTheModulesHandlers()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim plugins = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "024_BELREDOR", "src", "bin", "Debug", "Plugins"))
        For Each f In {"BELREDOR.RemoteServer.dll", "BELREDOR.Client.dll", "BELREDOR.File.dll"}
            File.Copy(Path.Combine(plugins, f), Path.Combine(dir, f))
        Next

        MainListener.LoadPlugins(dir)

        Dim handlers = CType(GetType(ServerPluginHost).GetField("CheckPluginUpdatesEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ServerPluginHost.Instance), [Delegate])
        Assert.Contains(handlers.GetInvocationList(), Function(d) d.Method.DeclaringType.Assembly.GetName().Name = "BELREDOR.RemoteServer")
    End Sub
End Class
