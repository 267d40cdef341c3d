''' <summary>
''' One voice call entry: its sender key, voice key, and chatroom flag.
''' </summary>
Public Class VoiceCallUserDetail
    Public FromKey As String
    Public VoiceKey As String
    Public IsChatroom As Boolean
End Class
