' Defines two data holders. One is a pair of public fields for a group key and a notification
' flag. The other is a membership record whose key and display name strings start empty, while its
' date and owner flag start as Nothing. Neither class holds logic, so values pass through
' unchanged.
Namespace OMDB.DTO
Public Class NotifyGroupChat
    ''' <summary>
    ''' These are public fields rather than properties, with no initializers, so GroupKey starts as
    ''' Nothing and GroupNotification as False.
    ''' </summary>
    Public GroupKey As String
    Public GroupNotification As Boolean
End Class
Public Class GroupChatUser

    Private _GroupChatUserID As Long
    Public Property GroupChatUserID() As Long
        Get
            Return _GroupChatUserID
        End Get
        Set(ByVal value As Long)
            _GroupChatUserID = value
        End Set
    End Property

    Private _GroupChatKey As String = String.Empty
    Public Property GroupChatKey() As String
        Get
            Return _GroupChatKey
        End Get
        Set(ByVal value As String)
            _GroupChatKey = value
        End Set
    End Property

    Private _NewGroupChatKey As String = String.Empty
    Public Property NewGroupChatKey() As String
        Get
            Return _NewGroupChatKey
        End Get
        Set(ByVal value As String)
            _NewGroupChatKey = value
        End Set
    End Property

    Private _DisplayName As String = String.Empty
    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    Private _CreatedDate As Nullable(Of DateTime)
    Public Property CreatedDate() As Nullable(Of DateTime)
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _CreatedDate = value
        End Set
    End Property

    ''' <summary>
    ''' IsOwner is nullable with no default, so an unset membership reads as Nothing rather than
    ''' True or False.
    ''' </summary>
    Private _IsOwner As Nullable(Of Boolean)
    Public Property IsOwner() As Nullable(Of Boolean)
        Get
            Return _IsOwner
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsOwner = value
        End Set
    End Property


End Class
End Namespace
