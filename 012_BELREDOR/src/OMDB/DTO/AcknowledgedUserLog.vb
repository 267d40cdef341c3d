' Holds one acknowledgement record as five settable properties: a message ID, a string of
' acknowledged users, a type string, a numeric user ID and a last-read timestamp. The constructor
' gives each field a non-null default, so a fresh instance reads as empty strings, zero and a
' fixed early date, never Nothing.
Namespace OMDB.DTO
Public Class AcknowledgedUserLog
#Region "Properties"
    Public Sub New()
        _MessageID = String.Empty
        _AcknowledgedUsers = String.Empty
        _Type = String.Empty
        _UserID = 0
        ' LastReadDate is a non-nullable DateTime and cannot be Nothing, so a caller that needs to
        ' know whether it was ever set has to compare it against this same literal.
        _LastReadDate = #1/1/1900#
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
    Private _AcknowledgedUsers As String
    Public Property AcknowledgedUsers As String
        Get
            AcknowledgedUsers = _AcknowledgedUsers
        End Get
        Set(value As String)
            _AcknowledgedUsers = value
        End Set
    End Property
    Private _Type As String
    Public Property Type As String
        Get
            Type = _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Private _UserID As Long
    Public Property UserID As Long
        Get
            UserID = _UserID
        End Get
        Set(value As Long)
            _UserID = value
        End Set
    End Property
    Private _LastReadDate As DateTime
    Public Property LastReadDate As DateTime
        Get
            LastReadDate = _LastReadDate
        End Get
        Set(value As DateTime)
            _LastReadDate = value
        End Set
    End Property
#End Region
End Class
End Namespace
