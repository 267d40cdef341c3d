' Stores one user photo; its user_id and server_user_id repeat om_user_master fields and are not
' synced with User.
Namespace OMDB.Model
Public Class om_user_photo
    Public Property photo_id As Long
    Public Property user_id As Long
    Public Property server_user_id As Long
    Public Property photo_key As String
    Public Property photo_format As String

    Public Overridable Property User As om_user_master
End Class
End Namespace
