' Extends AcknowledgedUserLog with one more string, GroupChatKey; the base constructor still sets
' the inherited defaults, but GroupChatKey starts as Nothing.
Namespace OMDB.DTO
Public Class AcknowledgedGroupLog
    Inherits AcknowledgedUserLog
#Region "Properties"
    Private _GroupChatKey As String
    Public Property GroupChatKey As String
        Get
            GroupChatKey = _GroupChatKey
        End Get
        Set(value As String)
            _GroupChatKey = value
        End Set
    End Property
#End Region
End Class
End Namespace
