' Holds one membership row of a custom group. It links to its group by custom_group_id and by the
' CustomGroup reference, which are set independently.
Namespace OMDB.Model
Public Class om_custom_group_user_new

    Public Property custom_group_id As Long
    Public Property custom_group_user_id As Long
    Public Property server_user_id As Long
    Public Property group_name As String
    Public Property chatroom_key As String
    Public Property is_active As Boolean
    Public Overridable Property CustomGroup As om_custom_group_new

End Class
End Namespace
