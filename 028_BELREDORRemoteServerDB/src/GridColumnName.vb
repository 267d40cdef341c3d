''' <summary>
''' Holds Friend-scoped string constants with compact, identifier-style values such as "ServerIP"
''' and "IsNewDisplay", all distinct from one another. Most keys share a name with a
''' GridColumnHeaderText constant, pairing an identifier with a caption. EDIT, DELETE, ISNEWDISPLAY,
''' ISNEW, INFORMATION, ERROR_MESSAGE and SERVER_ID have no counterpart there.
''' </summary>
Friend Class GridColumnName
    Public Const SERVER_USERID As String = "ServerUserID"
    Public Const SERVER_USERNAME As String = "ServerUserName"
    Public Const IDENTIFICATION_NAME As String = "IdentificationName"
    Public Const SERVERIP As String = "ServerIP"
    Public Const USERNAME As String = "Username"
    Public Const PASSWORD As String = "Password"
    Public Const EDIT As String = "Edit"
    Public Const DELETE As String = "Delete"
    Public Const ISNEWDISPLAY As String = "IsNewDisplay"
    Public Const ISNEW As String = "IsNew"
    Public Const INFORMATION As String = "Information"
    Public Const ERROR_MESSAGE As String = "ErrorMessage"

    Public Const SERVER_ID As String = "Server_ID"
    Public Const DISPLAYNAME As String = "DisplayName"
    Public Const LOGINNAME As String = "LoginName"

    Public Const ACCEPT As String = "Accept"
    Public Const DEPARTMENT As String = "Department"
    Public Const STATUS As String = "Status"
End Class
