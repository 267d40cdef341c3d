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
End Class
