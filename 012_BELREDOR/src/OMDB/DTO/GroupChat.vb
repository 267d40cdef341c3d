' Carries one group chat's data as plain properties, with field initializers choosing the starting
' state. The key and title strings start empty, two nullable members start with a value, and the
' other flags start as Nothing. Nothing in the class derives one property from another, so
' GroupChatKey and NewGroupChatKey change only when a caller sets them.
Namespace OMDB.DTO
Public Class GroupChat
    Private _GroupChatID As Long
    Public Property GroupChatID() As Long
        Get
            Return _GroupChatID
        End Get
        Set(ByVal value As Long)
            _GroupChatID = value
        End Set
    End Property

    Private _CreatedTime As DateTime
    Public Property CreatedTime() As DateTime
        Get
            Return _CreatedTime
        End Get
        Set(ByVal value As DateTime)
            _CreatedTime = value
        End Set
    End Property

    ''' <summary>
    ''' Starting at String.Empty means the keys and title of a new instance can be concatenated or
    ''' compared without a null check, though a caller can still assign Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' IsNotification and IsExit have no initializer, so each can be Nothing, True or False.
    ''' Reading .Value on a new instance throws InvalidOperationException.
    ''' </summary>
    Private _IsNotification As Nullable(Of Boolean)
    Public Property IsNotification() As Nullable(Of Boolean)
        Get
            Return _IsNotification
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsNotification = value
        End Set
    End Property

    Private _IsExit As Nullable(Of Boolean)
    Public Property IsExit() As Nullable(Of Boolean)
        Get
            Return _IsExit
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsExit = value
        End Set
    End Property

    ''' <summary>
    ''' These two initializers give IsRSSingleChat a stored False and RemoteServerID a stored 0, so
    ''' HasValue is True for both before any assignment.
    ''' </summary>
    Private _IsRSSingleChat As Nullable(Of Boolean) = False
    Public Property IsRSSingleChat() As Nullable(Of Boolean)
        Get
            Return _IsRSSingleChat
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsRSSingleChat = value
        End Set
    End Property

    Private _RemoteServerID As Nullable(Of Long) = 0
    Public Property RemoteServerID() As Nullable(Of Long)
        Get
            Return _RemoteServerID
        End Get
        Set(ByVal value As Nullable(Of Long))
            _RemoteServerID = value
        End Set
    End Property

    Private _Title As String = String.Empty
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

End Class
End Namespace
