' Groups small types for user role lists: a role name and value pair, one-letter codes for the
' owner, read and write roles, and string keys naming grid columns.
Namespace BELREDOR.Drive
Class UserListItem

    Property RoleName As String

    Property RoleValue As String

End Class

Class RoleType

    Public Const Owner As String = "O"
    Public Const Read As String = "R"
    Public Const Write As String = "W"


End Class

Class GridColumnName
    Public Const USERID As String = "UserID"
    Public Const Role As String = "Role"
    Public Const RoleLabel As String = "RoleLabel"
    Public Const DELETE As String = "Delete"
    Public Const USERNAME As String = "UserName"
End Class
End Namespace
