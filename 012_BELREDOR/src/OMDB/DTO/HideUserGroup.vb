' Links a user identifier to a group name under its own filter identifier, using three plain
' properties whose values start as 0, 0 and Nothing until set.
Namespace OMDB.DTO
Public Class HideUserGroup
    Private _FilterId As Long
    Public Property FilterId() As Long
        Get
            Return _FilterId
        End Get
        Set(ByVal value As Long)
            _FilterId = value
        End Set
    End Property

    Private _UserId As Long
    Public Property UserId() As Long
        Get
            Return _UserId
        End Get
        Set(ByVal value As Long)
            _UserId = value
        End Set
    End Property

    Private _GroupName As String
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property
End Class
End Namespace
