''' <summary>
''' Describes a chat room and its members, each member holding a key and a role string; Users is
''' never created here, so it stays Nothing until a caller assigns a list.
''' </summary>
Public Class ChatRoomResult
    Public Property RoomName As String
    Public Property RoomKey As String
    Public Property AdminOnlyChat As Boolean
    Public Property Users As List(Of ChatRoomUserResult)
End Class
Public Class ChatRoomUserResult
    Public Property JKey As String
    Public Property Role As String
End Class
