Imports BELREDOR.Plugin

Public Class DeskModule
    Implements IModule

    ''' <summary>
    ''' Host and plugin ID are stored before startup runs; any startup exception is logged and never
    ''' reaches the host.
    ''' </summary>
    Public Sub Init(pluginHost As IPluginHost, pluginID As String) Implements IModule.Init
        Try
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
            ModCommon.Init()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Close only clears the shared database reference.
    ''' </summary>
    Public Sub Close() Implements IModule.Close
        If Not DDB Is Nothing Then
            DDB = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The server's third IModule call; this module has no handlers of its own (its chat side is DeskChatModule).
    ''' </summary>
    Public Sub AddHandlers() Implements IModule.AddHandlers
    End Sub

End Class
