' Holds one group chat record. created_date is a plain DateTime, while the flags and
' remoteserver_id are nullable, so Nothing marks an unset value.
Namespace OMDB.Model
Public Class om_groupchat

    Public Property groupchat_id As Long
    Public Property created_date As DateTime
    Public Property groupchat_key As String
    Public Property groupchat_new_key As String
    Public Property is_notification As Nullable(Of Boolean)
    Public Property is_exit As Nullable(Of Boolean)
    Public Property is_rs_single_chat As Nullable(Of Boolean)
    Public Property remoteserver_id As Nullable(Of Long)
    Public Property title As String

End Class
End Namespace
