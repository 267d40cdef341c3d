' Acts as a static event hub: four shared events, each paired with a public method that raises it,
' let any caller broadcast to handlers attached to the class itself, not an instance.
Namespace BELREDOR.Plugin
    Public Class PluginServices

        Public Shared Event OnToDoTimer()
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so calling it early raises no
        ''' error.
        ''' </summary>
        Public Shared Sub RaiseEvent_OnToDoTimer()
            RaiseEvent OnToDoTimer()
        End Sub

        Public Shared Event OnPluginBeignInvokeCallBack(ByVal invokeKey As String)
        Public Shared Sub RaiseEvent_OnPluginBeignInvokeCallBack(ByVal invokeKey As String)
            RaiseEvent OnPluginBeignInvokeCallBack(invokeKey)
        End Sub

        Public Shared Event OnApplicationActivated()
        Public Shared Sub RaiseEvent_OnApplicationActivated()
            RaiseEvent OnApplicationActivated()
        End Sub

        Public Shared Event OnApplicationDeactivated()
        Public Shared Sub RaiseEvent_OnApplicationDeactivated()
            RaiseEvent OnApplicationDeactivated()
        End Sub

    End Class
End Namespace
