''' <summary>
''' Holds Friend-scoped string constants with readable, spaced captions such as "Server IP
''' Address/Host Name". Several keys match those in GridColumnName, and SERVER_USERID and
''' SERVER_USERNAME carry identical text, so a caption alone cannot tell those two apart.
''' </summary>
Friend Class GridColumnHeaderText
    Public Const EMPTY As String = ""
    Public Const SERVER_USERID As String = "Messenger User"
    Public Const SERVER_USERNAME As String = "Messenger User"

    Public Const USERNAME As String = "User Name"
    Public Const SERVERIP As String = "Server IP Address/Host Name"
    Public Const PASSWORD As String = "Password"
    Public Const IDENTIFICATION_NAME As String = "Identification Name"

    Public Const LOGINNAME As String = "Login Name"
    Public Const DISPLAYNAME As String = "Display Name"
    Public Const DEPARTMENT As String = "Department"

    Public Const ACCEPT As String = "Accept"
    Public Const STATUS As String = "Status"
End Class
