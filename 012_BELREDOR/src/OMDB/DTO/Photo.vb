' Holds one photo record as plain properties, with two separate user identifiers and a key and
' format stored as strings. Neither identifier is derived from the other; both start at 0, and the
' strings start as Nothing until assigned.
Namespace OMDB.DTO
Public Class Photo
    Private _PhotoID As Long
    Public Property PhotoID() As Long
        Get
            Return _PhotoID
        End Get
        Set(ByVal value As Long)
            _PhotoID = value
        End Set
    End Property

    Private _UserID As Long
    Public Property UserID() As Long
        Get
            Return _UserID
        End Get
        Set(ByVal value As Long)
            _UserID = value
        End Set
    End Property

    Private _ServerUserID As Long
    Public Property ServerUserID() As Long
        Get
            Return _ServerUserID
        End Get
        Set(ByVal value As Long)
            _ServerUserID = value
        End Set
    End Property

    Private _PhotoKey As String
    Public Property PhotoKey() As String
        Get
            Return _PhotoKey
        End Get
        Set(ByVal value As String)
            _PhotoKey = value
        End Set
    End Property

    ''' <summary>
    ''' PhotoFormat is stored as given, with no check that it names a known format.
    ''' </summary>
    Private _PhotoFormat As String
    Public Property PhotoFormat() As String
        Get
            Return _PhotoFormat
        End Get
        Set(ByVal value As String)
            _PhotoFormat = value
        End Set
    End Property

End Class
End Namespace
