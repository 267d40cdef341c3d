' Holds one member of a chat room. chatroom_id and the chatroom reference both point to the room,
' but they are set independently.
Namespace OMDB.Model
Public Class om_chatroom_user

    Public Property chatroom_id As Long
    Public Property chatroom_user_id As Long
    Public Property server_user_id As Long
    Public Property role As String
    Public Property is_active As Nullable(Of Boolean)
    Public Property user_display_name As String
    Public Overridable Property chatroom As om_chatroom

End Class
End Namespace
