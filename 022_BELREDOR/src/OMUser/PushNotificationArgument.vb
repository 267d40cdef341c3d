Namespace OMUser
    ''' <summary>What IPushNotification.SendMessage is given; its callers read no member of it yet.</summary>
    Public Class PushNotificationArgument
    End Class
End Namespace
