' Pairs a message ID with a creation timestamp; the constructor sets an empty ID and the same
' early fixed date AcknowledgedUserLog uses, so an unassigned record is recognisable by those two
' values.
Namespace OMDB.DTO
Public Class RequestLogDetails

#Region "Properties"

    Public Sub New()
        _MessageID = String.Empty
        _CreatedDate = #1/1/1900#
    End Sub
    Private _MessageID As String
    Public Property MessageID As String
        Get
            MessageID = _MessageID
        End Get
        Set(value As String)
            _MessageID = value
        End Set
    End Property
    Private _CreatedDate As DateTime
    Public Property CreatedDate As DateTime
        Get
            CreatedDate = _CreatedDate
        End Get
        Set(value As DateTime)
            _CreatedDate = value
        End Set
    End Property
#End Region

End Class
End Namespace
