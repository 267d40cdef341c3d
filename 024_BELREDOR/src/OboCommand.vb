''' <summary>
''' The message types the server and the Obo server exchange (OboDataDetails.type; OboClient, OboActions) and the
''' mail controller's chat command. The Obo server is outside this repo, so each value is its own name.
''' </summary>
Public Class Command
    Public Const AUTHENTICATE_CLIENT As String = "AUTHENTICATE_CLIENT"
    Public Const VALIDATE_USER_PASSWORD As String = "VALIDATE_USER_PASSWORD"
    Public Const VALIDATE_USERKEY As String = "VALIDATE_USERKEY"
    Public Const INVALID_CREDENTIAL As String = "INVALID_CREDENTIAL"
    Public Const SEND_OUM_USERS As String = "SEND_OUM_USERS"
    Public Const SEND_OUM_CHATROOMS As String = "SEND_OUM_CHATROOMS"
    Public Const SEND_EMBED_MESSAGE As String = "SEND_EMBED_MESSAGE"
    Public Const UPDATE_SETTINGS As String = "UPDATE_SETTINGS"
    Public Const PING As String = "PING"
    Public Const CLIENT_CHAT_MESSAGE As String = "CLIENT_CHAT_MESSAGE"
End Class
