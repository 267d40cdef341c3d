''' <summary>
''' UserListItem pairs a role's display name with its value as two string properties. The classes
''' after it hold fixed string keys: single-letter role codes, grid column names, and user property
''' names.
''' </summary>
Class UserListItem
    Public Property RoleName() As String
        Get
            Return m_RoleName
        End Get
        Set(value As String)
            m_RoleName = Value
        End Set
    End Property
    Private m_RoleName As String

    Public Property RoleValue() As String
        Get
            Return m_RoleValue
        End Get
        Set(value As String)
            m_RoleValue = Value
        End Set
    End Property
    Private m_RoleValue As String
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

Public Class DBNotesUserProperty
    Public Const UserID As String = "UserID"
    Public Const Role As String = "Role"
    ''' <summary>
    ''' Unlike GridColumnName.USERNAME, the user-name key here is "UserDisplayName". The UserID and
    ''' Role keys match the grid's column names.
    ''' </summary>
    Public Const UserName As String = "UserDisplayName"
End Class
