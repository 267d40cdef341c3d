''' <summary>
''' One-letter string codes that name the kinds of voice call messages.
''' </summary>
Public Class VoiceCallType
    Public Const VOICE_KEY As String = "K"
    Public Const REQUEST As String = "R"
    Public Const SENDER_CANCELLED As String = "C"
    Public Const [ACCEPT] As String = "A"
    Public Const NO_USER As String = "N"
End Class
