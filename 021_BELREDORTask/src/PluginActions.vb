Imports BELREDOR.Plugin

''' <summary>
''' Plugin actions class which will help the implementation of Enable and Disable plugin action events.
''' </summary>
Public Class PluginActions
    Implements IPluginAction

#Region "Public Functions - Implement IPluginAction"
    ''' <summary>
    ''' This function will be called once plugin is enabled.
    ''' </summary>
    Public Sub EnablePlugin() Implements IPluginAction.EnablePlugin
        ' Enabling and disabling both run the same refresh and pass no state. Errors are only
        ' logged, so the host never sees a failure from either call.
        Try
            ModCommon.UpdatePluginToAll()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This function will be called once plugin is disabled.
    ''' </summary>
    Public Sub DisablePlugin() Implements IPluginAction.DisablePlugin
        Try
            ModCommon.UpdatePluginToAll()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

End Class
