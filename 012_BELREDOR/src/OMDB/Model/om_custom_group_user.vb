' Record tying a server user id to a custom group through custom_group_id, with a reference back
' to the group object.
Namespace OMDB.Model
Partial Public Class om_custom_group_user
    Public Property custom_group_id As Long
    Public Property custom_group_user_id As Long
    Public Property server_user_id As Long
    Public Property groupname As String

    'Foreign Keys
    Public Overridable Property customgroup As om_custom_group


End Class
End Namespace
