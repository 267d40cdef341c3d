' Links one user to a chat room with a role, active and notify flags, and a last-seen date.
Namespace BELREDOR.CALTANIA.Model
Public Class om_chat_room_user

    Public Property chat_room_user_id As Long
    ''' <summary>
    ''' Both chat_room_id and user_id are nullable, so a row can lack either link.
    ''' </summary>
    Public Property chat_room_id As Long?
    Public Property user_id As Long?
    Public Property user_key As String
    Public Property role As String
    Public Property is_active As Boolean?
    Public Property is_notify As Boolean?
    Public Property last_seen_date As Date?

    Public Overridable Property ChatRoom As om_chat_room

End Class
End Namespace
