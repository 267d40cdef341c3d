' Holds the string keys for a user's ID, role, name and department fields.
Namespace BELREDOR.Drive
Public Class DBUserProperty

    Public Const UserID As String = "UserID"
    Public Const Role As String = "Role"
    Public Const UserName As String = "UserName"
    Public Const Department As String = "Department"

End Class
End Namespace
