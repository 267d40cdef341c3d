' Holds one file record as plain get/set properties, with no validation or logic between them, so
' every value arrives exactly as a caller or mapper assigns it. The only behaviour beyond storage
' is the constructor, which gives RemoteServerID a starting value. All other members keep the
' language defaults until they are set.
Namespace OMDB.DTO
Public Class DriveFiles
    Public Sub New()
        ' Assigning 0 makes RemoteServerID a Nullable that holds a value, so HasValue is True on a
        ' new instance. Code that tests for Nothing to detect an unset server will not see it
        ' unless a caller sets it back to Nothing.
        Me.RemoteServerID = 0
    End Sub
    Private _FileID As Long
    Public Property FileID() As Long
        Get
            Return _FileID
        End Get
        Set(ByVal value As Long)
            _FileID = value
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

    ''' <summary>
    ''' String members here start as Nothing, not String.Empty, because no initializer or
    ''' constructor assignment covers them.
    ''' </summary>
    Private _RoomKey As String
    Public Property RoomKey() As String
        Get
            Return _RoomKey
        End Get
        Set(ByVal value As String)
            _RoomKey = value
        End Set
    End Property

    Private _FileKey As String
    Public Property FileKey() As String
        Get
            Return _FileKey
        End Get
        Set(ByVal value As String)
            _FileKey = value
        End Set
    End Property

    Private _FileName As String
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Private _FilePath As String
    Public Property FilePath() As String
        Get
            Return _FilePath
        End Get
        Set(ByVal value As String)
            _FilePath = value
        End Set
    End Property

    ''' <summary>
    ''' ModifiedDate and LastAccessDate are plain DateTime values, so an unset one reads as
    ''' DateTime.MinValue rather than Nothing; check for that value before treating it as a real
    ''' timestamp.
    ''' </summary>
    Private _ModifiedDate As DateTime
    Public Property ModifiedDate() As DateTime
        Get
            Return _ModifiedDate
        End Get
        Set(ByVal value As DateTime)
            _ModifiedDate = value
        End Set
    End Property

    ''' <summary>
    ''' FileSize is a Long with no range check, so a zero or negative value passes straight through.
    ''' </summary>
    Private _FileSize As Long
    Public Property FileSize() As Long
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Private _VersionKey As String
    Public Property VersionKey() As String
        Get
            Return _VersionKey
        End Get
        Set(ByVal value As String)
            _VersionKey = value
        End Set
    End Property

    Private _CreatedBy As Long
    Public Property CreatedBy() As Long
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Long)
            _CreatedBy = value
        End Set
    End Property

    Private _LastAccessDate As DateTime
    Public Property LastAccessDate() As DateTime
        Get
            Return _LastAccessDate
        End Get
        Set(ByVal value As DateTime)
            _LastAccessDate = value
        End Set
    End Property

    Private _Role As String
    Public Property Role() As String
        Get
            Return _Role
        End Get
        Set(ByVal value As String)
            _Role = value
        End Set
    End Property

    Private _RemoteServerID As Nullable(Of Long)
    Public Property RemoteServerID() As Nullable(Of Long)
        Get
            Return _RemoteServerID
        End Get
        Set(ByVal value As Nullable(Of Long))
            _RemoteServerID = value
        End Set
    End Property

    Private _CreatedByName As String
    Public Property CreatedByName() As String
        Get
            Return _CreatedByName
        End Get
        Set(ByVal value As String)
            _CreatedByName = value
        End Set
    End Property
    
End Class
End Namespace
