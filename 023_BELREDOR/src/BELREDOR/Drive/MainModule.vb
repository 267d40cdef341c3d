' Entry point the host calls on load. Init stores the host and plugin ID in shared ModCommon
' fields before ModCommon.Init runs, and any failure is only logged. Close and AddHandlers do
' nothing.
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Class MainModule
    Implements IModule
    Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        Try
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
End Namespace
