' Stores one message from one user id to another, with its date, a client key and an
' is_update_client flag.
Namespace BELREDOR.CALTANIA.Model
Public Class om_offline_message

    Public Property offline_message_id As Long
    Public Property from_id As Long?
    Public Property to_id As Long?
    Public Property message As String
    Public Property message_date As Date?
    Public Property is_update_client As Boolean?
    Public Property client_key As String

End Class
End Namespace
