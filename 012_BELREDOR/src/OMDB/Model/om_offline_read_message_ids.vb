' Records that a user read a message, identified by the message_id string, with the read date and
' flags. is_acknowledge and is_acknowledged are separate Nullable fields, and each stays Nothing
' until it is set.
Namespace OMDB.Model
Public Class om_offline_read_message_ids
    Public Property read_message_id As Long
    Public Property user_id As Long
    Public Property message_id As String
    Public Property message_read_date As Date
    Public Property table_name As String
    Public Property is_acknowledge As Nullable(Of Boolean)
    Public Property is_acknowledged As Nullable(Of Boolean)
    Public Property groupchat_key As String
    Public Property is_chatroom As Nullable(Of Boolean)
    Public Property type As String
End Class
End Namespace
