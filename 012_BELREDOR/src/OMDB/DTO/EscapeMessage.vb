' Pairs a numeric identifier with a message text in two unvalidated properties; the text starts as
' Nothing and the identifier as 0 until they are assigned.
Namespace OMDB.DTO
Public Class EscapeMessage
    Private _EscapeMsgID As Long
    Public Property EscapeMsgID() As Long
        Get
            Return _EscapeMsgID
        End Get
        Set(ByVal value As Long)
            _EscapeMsgID = value
        End Set
    End Property

    Private _EscapeMsg As String
    Public Property EscapeMsg() As String
        Get
            Return _EscapeMsg
        End Get
        Set(ByVal value As String)
            _EscapeMsg = value
        End Set
    End Property

   
End Class
End Namespace
