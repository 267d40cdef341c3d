' Holds a user ID, a message ID and a group chat key as three settable properties with no other
' logic. With no constructor, both strings start as Nothing and UserID starts at 0, unlike the log
' classes here that set empty defaults.
Namespace OMDB.DTO
Public Class StarredMsgUserLog

#Region "Properties"
    Private _UserID As Long
    Public Property UserID As Long
        Get
            UserID = _UserID
        End Get
        Set(value As Long)
            _UserID = value
        End Set
    End Property
    Private _MessageID As String
    Public Property MessageID As String
        Get
            MessageID = _MessageID
        End Get
        Set(value As String)
            _MessageID = value
        End Set
    End Property
    Private _GroupchatKey As String
    Public Property GroupchatKey As String
        Get
            GroupchatKey = _GroupchatKey
        End Get
        Set(value As String)
            _GroupchatKey = value
        End Set
    End Property
#End Region

End Class
End Namespace
