''' <summary>
''' Code finds grid columns by these names; renaming one means updating every lookup, unlike header
''' text.
''' </summary>
Friend Class GridColumnName

    Public Const SERVER_USERID As String = "ServerUserID"
    Public Const USERNAME As String = "Username"
    Public Const PASSWORD As String = "Password"
    Public Const DELETE As String = "Delete"
    Public Const INFORMATION As String = "Information"
    Public Const ERROR_MESSAGE As String = "ErrorMessage"

End Class

Friend Class GridColumnHeaderText

    ''' <summary>
    ''' Header for a column with no visible caption.
    ''' </summary>
    Public Const EMPTY As String = ""
    Public Const SERVER_USERID As String = "Messenger User"
    Public Const USERNAME As String = "Email"
    Public Const PASSWORD As String = "Password"

End Class
