' Holds a shared user's ID, role, type and department, and GridSharedUser adds a UserName to those
' fields.
Namespace BELREDOR.Drive
Public Class SharedUser

    Public Property UserID As Long
    Public Property Role As String
    Public Property Type As String
    Public Property Department As String

End Class

Public Class GridSharedUser
    Inherits SharedUser
    Public Property UserName As String
End Class
End Namespace
