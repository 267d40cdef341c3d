' Connects the plugin to its host: Init stores the host and ID in shared ModCommon fields before
' running ModCommon.Init, and both enabling and disabling run the same update for all. Each entry
' point writes exceptions to DebugLog instead of raising them to the host.
Imports BELREDOR.Plugin

Public Class MainModule
    Implements IModule

    Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        Try
            ' The host and ID are assigned first so they are already in place when ModCommon.Init
            ' runs.
            ModCommon.PLUGIN_HOST = pluginHost
            ModCommon.PLUGIN_ID = pluginID
            ModCommon.Init()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub Close() Implements IModule.Close

    End Sub

    Public Sub AddHandlers() Implements IModule.AddHandlers

    End Sub
End Class

Public Class PluginActions


    Implements IPluginAction

    Public Sub EnablePlugin() Implements IPluginAction.EnablePlugin
        Try
            ModCommon.UpdatePluginToAll()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub DisablePlugin() Implements IPluginAction.DisablePlugin
        Try
            ModCommon.UpdatePluginToAll()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
