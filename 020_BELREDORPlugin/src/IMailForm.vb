Namespace BELREDOR.Plugin
    ''' <summary>
    ''' Read-only contract: callers can read these values but never set them.
    ''' </summary>
    Public Interface IMailForm
        ReadOnly Property MessgaeID As String
        ReadOnly Property IsCompose As Boolean
        ' What the mail forms offer each other (002 frmMailCompose, frmMailDisplay).
        Function ReplaceEmojiToCode(htm As String) As String
        Function ReplaceEmojiCodeToUniCode(htm As String) As String
        Function GetHtmlHeaderStyle() As String
    End Interface
End Namespace
