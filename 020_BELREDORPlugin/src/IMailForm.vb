Namespace BELREDOR.Plugin
    ''' <summary>
    ''' Read-only contract: callers can read these values but never set them.
    ''' </summary>
    Public Interface IMailForm
        ReadOnly Property MessgaeID As String
        ReadOnly Property IsCompose As Boolean
    End Interface
End Namespace
