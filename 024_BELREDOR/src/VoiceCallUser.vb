''' <summary>
''' Pairs a key with its voice call entries and the Long values of declined users.
''' </summary>
Public Class VoiceCallUser
    Public Key As String
    Public VoiceCalls As New List(Of VoiceCallUserDetail)
    Public DeclinedUsers As New List(Of Long)
End Class
