' Contract pairing a Boolean new-version check with its String message.
Namespace BELREDOR.Plugin
Public Interface INotificationModule
    Function NewVersionAvailable() As Boolean
    Function NewVersionMessage() As String

End Interface
End Namespace
