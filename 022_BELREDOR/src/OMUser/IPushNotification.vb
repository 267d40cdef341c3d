' Contract for a push sender that sends a notification argument and returns a string.
Imports BELREDOR.OMSockets

Namespace OMUser
    Public Interface IPushNotification
        Property MessageTuner As BELREDOR.OMSockets.TuneMessage
        Function SendMessage(pushNotifyArg As PushNotificationArgument) As String
        Sub Dispose()
    End Interface
End Namespace
