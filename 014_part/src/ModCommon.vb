Imports BELREDOR.Plugin

''' <summary>The plug-in's globals: the server host and the ID it gave the plug-in (MainModule.Init).</summary>
Public Module ModCommon
    Public PLUGIN_HOST As IPluginHost
    Public PLUGIN_ID As String

    Public Sub Init()
        DebugLog.Write(String.Format("VideoConference-Init: {0}", PLUGIN_ID))
    End Sub

    ''' <summary>Sends the plug-in's details to every user after it is enabled or disabled.</summary>
    Public Sub UpdatePluginToAll()
        ' IPluginHost names no such member; the server host's public UpdatePluginToAll is called late bound (as 021 does).
        CObj(PLUGIN_HOST).UpdatePluginToAll(PLUGIN_ID)
    End Sub
End Module
