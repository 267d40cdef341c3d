' Codec name constants plus one bit-rate key; values are case-sensitive strings.
Namespace BELREDOR.CALTANIA.DTO
Public Class VoiceCodecTypes
    Public Const OPUS As String = "OPUS"
    Public Const SPEEX As String = "Speex"
    Public Const SPEEX_BIT_RATE As String = "SpeexBitRate"
End Class
End Namespace
