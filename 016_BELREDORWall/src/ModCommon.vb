Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin

''' <summary>The Wall plug-in's globals and helpers (DownloadModule, WallConfig).</summary>
Public Module ModCommon
    Public PLUGIN_HOST As IPluginHost
    Public PLUGIN_ID As String

    ''' <summary>The Wall web application's package (an app setting "OutputMessengerWall" names another).</summary>
    Public OUTPUT_MESSENGER_WALL As String = "http://files.vendor.example/files/OutputPlugins/OutputMessengerWall.zip"

    ''' <summary>The Wall's address on the bundled Apache, e.g. http://192.168.1.5:14126/output/wall/.</summary>
    Public Function GetWallUrl() As String
        Return String.Format("http://{0}:{1}/output/wall/", PLUGIN_HOST.GetServerIP, New OutputServices().GetApacheSettings().WebPort)
    End Function

    ''' <summary>True once the download steps have set "Downloaded" (DownloadModule.SetDownloadConfigOpt).</summary>
    Public Function IsWallDownloaded() As Boolean
        Return ConfigOpt.GetOption("Downloaded", "False") = "True"
    End Function

    ''' <summary>Sends the plug-in's details to every user (IPluginHost names no such member; called late bound, as 014 and 021 do).</summary>
    Public Sub UpdatePluginToAll()
        CObj(PLUGIN_HOST).UpdatePluginToAll(PLUGIN_ID)
    End Sub

    ''' <summary>Restarts the server's web API so it serves the Wall's new settings (late bound, as UpdatePluginToAll).</summary>
    Public Sub RestartWebApiOnly()
        CObj(PLUGIN_HOST).RestartWebApiOnly()
    End Sub

    ''' <summary>Puts value in place of the named group of each match, e.g. group "val" of "$x = '(?&lt;val&gt;.*?)';".</summary>
    Public Function ReplaceRegexGroup(text As String, pattern As String, group As String, value As String) As String
        Return Regex.Replace(text, pattern, Function(m) m.Value.Substring(0, m.Groups(group).Index - m.Index) & value & m.Value.Substring(m.Groups(group).Index - m.Index + m.Groups(group).Length))
    End Function

    ''' <summary>Writes the server's web API address into the Wall's application config (client.php).</summary>
    Public Sub UpdateWebApiUrl()
        Dim fname As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "Plugins\Output\www\output\application\config\client.php")
        Dim sContent As String = BELREDOR.Plugin.ModCommon.ReadFile(fname)
        sContent = ReplaceRegexGroup(sContent, "\$config\['web_api_url'\]\s*=\s*'(?<url>.*?)';", "url", String.Format("http://{0}:{1}/", PLUGIN_HOST.GetServerIP, BELREDOR.Plugin.ModCommon.WEB_API_PORT))
        BELREDOR.Plugin.ModCommon.WriteFile(fname, sContent)
    End Sub
End Module

''' <summary>The server module of the Wall plug-in: the server hands it its host and ID (as 014's MainModule).</summary>
Public Class WallModule
    Implements IModule

    Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        ModCommon.PLUGIN_HOST = pluginHost
        ModCommon.PLUGIN_ID = pluginID
    End Sub

    Public Sub Close() Implements IModule.Close
    End Sub

    Public Sub AddHandlers() Implements IModule.AddHandlers
    End Sub
End Class
