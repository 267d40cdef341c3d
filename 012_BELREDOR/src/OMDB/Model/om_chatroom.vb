' Holds one chat room's data as auto-properties with no logic. Nullable(Of ...) members use
' Nothing for an unset value, which is different from False or a zero date.
Namespace OMDB.Model
Public Class om_chatroom

    Public Property chatroom_id As Long
    Public Property chatroom_name As String
    Public Property chatroom_key As String
    Public Property chatroom_new_name As String
    Public Property photo_key As String
    Public Property chatroom_new_key As String
    Public Property chatroom_Notification As Nullable(Of Boolean)
    Public Property updated_date As Nullable(Of DateTime)
    Public Property leave_room As Nullable(Of Boolean)
    Public Property admin_only_chat As Nullable(Of Boolean)
    Public Property last_message_date As Nullable(Of DateTime)
    Public Property is_remote_server As Nullable(Of Boolean)
    Public Property remote_server_id As Nullable(Of Long)
    Public Property is_active As Nullable(Of Boolean)
    Public Property last_message_id As String
    Public Property pin_message As String
    Public Property draft_message As String
    ''' <summary>
    ''' Refers to one om_chatroom_user, not a collection. That class points back through its
    ''' chatroom property, but setting either side leaves the other unchanged.
    ''' </summary>
    Public Overridable Property chatroomusers As om_chatroom_user

End Class
End Namespace
