' Describes a user-defined group whose member rows, om_custom_group_user_new, are reached through
' CustomGroupUsers and carry the same custom_group_id.
Namespace OMDB.Model
Public Class om_custom_group_new

    Public Property custom_group_id As Long
    Public Property custom_group_name As String
    Public Property server_custom_group_id As Long
    Public Property sort_order As Long
    Public Property is_default As Boolean
    Public Overridable Property CustomGroupUsers As ICollection(Of om_custom_group_user_new)

End Class
End Namespace
