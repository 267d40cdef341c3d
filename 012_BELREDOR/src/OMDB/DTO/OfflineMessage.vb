' Carries one message record as a flat set of independently settable properties, with no
' validation or cross-field logic. Text values are strings, the identifiers and creation time are
' nullable numbers and dates, and most flags are nullable Booleans, so each flag can be True,
' False or unset. The constructor decides which strings start empty and which start as Nothing.
' Nothing else in the class runs until a caller assigns values.
Namespace OMDB.DTO
Public Class OfflineMessage

    ''' <summary>
    ''' Seventeen string fields are set to empty here; FromName, ToName, FileDescription and
    ''' ActionType are not, so they start as Nothing, and every nullable field starts with HasValue
    ''' False.
    ''' </summary>
    Public Sub New()
        _MessageID = String.Empty
        _Message = String.Empty
        _Format = String.Empty
        _Plugin = String.Empty
        _Serverkey = String.Empty
        _Subject = String.Empty
        _Priority = String.Empty
        _ReadUsers = String.Empty
        _FilesAttached = String.Empty
        _FileName = String.Empty
        _FilePath = String.Empty
        _FileSize = String.Empty
        _FileMode = String.Empty
        _CCusers = String.Empty
        _AutoClose = String.Empty
        _SID = String.Empty
        _ReplyMessageID = String.Empty
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Unlike the DateTime fields in the other log classes, the creation time is nullable, so an
    ''' unset value is Nothing rather than an early fixed date.
    ''' </summary>
    Private _CreatedTime As Date?
    Public Property CreatedTime As Date?
        Get
            ' Assigning to the property name inside Get sets the implicit return value in Visual
            ' Basic; it reads the backing field and does not call the property again, and each
            ' getter in the class works this way.
            CreatedTime = _CreatedTime
        End Get
        Set(value As Date?)
            _CreatedTime = value
        End Set
    End Property

    ''' <summary>
    ''' FromID and FromName are stored separately, and setting one never changes the other, so a
    ''' caller that fills only one leaves the other at its default.
    ''' </summary>
    Private _FromID As Int64?
    Public Property FromID As Int64?
        Get
            FromID = _FromID
        End Get
        Set(value As Int64?)
            _FromID = value
        End Set
    End Property

    ''' <summary>
    ''' This UserID is a nullable Int64, while AcknowledgedUserLog uses a plain Long; copying across
    ''' needs .Value or GetValueOrDefault, and .Value throws InvalidOperationException when nothing
    ''' was assigned.
    ''' </summary>
    Private _UserID As Int64?
    Public Property UserID As Int64?
        Get
            UserID = _UserID
        End Get
        Set(value As Int64?)
            _UserID = value
        End Set
    End Property

    Private _FromName As String
    Public Property FromName As String
        Get
            FromName = _FromName
        End Get
        Set(value As String)
            _FromName = value
        End Set
    End Property

    Private _ToName As String
    Public Property ToName As String
        Get
            ToName = _ToName
        End Get
        Set(value As String)
            _ToName = value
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

    ''' <summary>
    ''' PluginID and the Plugin string are separate fields, and no code here keeps them consistent
    ''' with each other.
    ''' </summary>
    Private _PluginID As Int64?
    Public Property PluginID As Int64?
        Get
            PluginID = _PluginID
        End Get
        Set(value As Int64?)
            _PluginID = value
        End Set
    End Property

    Private _Message As String
    Public Property Message As String
        Get
            Message = _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property

    Private _Format As String
    Public Property Format As String
        Get
            Format = _Format
        End Get
        Set(value As String)
            _Format = value
        End Set
    End Property

    Private _Plugin As String
    Public Property Plugin As String
        Get
            Plugin = _Plugin
        End Get
        Set(value As String)
            _Plugin = value
        End Set
    End Property

    Private _Serverkey As String
    Public Property Serverkey As String
        Get
            Serverkey = _Serverkey
        End Get
        Set(value As String)
            _Serverkey = value
        End Set
    End Property

    Private _Subject As String
    Public Property Subject As String
        Get
            Subject = _Subject
        End Get
        Set(value As String)
            _Subject = value
        End Set
    End Property

    ''' <summary>
    ''' Priority is kept as text that starts empty, so ordering or comparing priorities means the
    ''' caller has to parse it first.
    ''' </summary>
    Private _Priority As String
    Public Property Priority As String
        Get
            Priority = _Priority
        End Get
        Set(value As String)
            _Priority = value
        End Set
    End Property

    Private _ReadUsers As String
    Public Property ReadUsers As String
        Get
            ReadUsers = _ReadUsers
        End Get
        Set(value As String)
            _ReadUsers = value
        End Set
    End Property

    ''' <summary>
    ''' In an If test Visual Basic treats an unset Boolean? as False, so an IsUnread that was never
    ''' assigned behaves like False unless the caller checks HasValue.
    ''' </summary>
    Private _IsUnread As Boolean?
    Public Property IsUnread As Boolean?
        Get
            IsUnread = _IsUnread
        End Get
        Set(value As Boolean?)
            _IsUnread = value
        End Set
    End Property

    Private _IsChatRoom As Boolean?
    Public Property IsChatRoom As Boolean?
        Get
            IsChatRoom = _IsChatRoom
        End Get
        Set(value As Boolean?)
            _IsChatRoom = value
        End Set
    End Property

    Private _IsEdit As Boolean?
    Public Property IsEdit As Boolean?
        Get
            IsEdit = _IsEdit
        End Get
        Set(value As Boolean?)
            _IsEdit = value
        End Set
    End Property

    Private _IsAnnouncement As Boolean?
    Public Property IsAnnouncement As Boolean?
        Get
            IsAnnouncement = _IsAnnouncement
        End Get
        Set(value As Boolean?)
            _IsAnnouncement = value
        End Set
    End Property

    Private _IsMail As Boolean?
    Public Property IsMail As Boolean?
        Get
            IsMail = _IsMail
        End Get
        Set(value As Boolean?)
            _IsMail = value
        End Set
    End Property

    Private _IsHtml As Boolean?
    Public Property IsHtml As Boolean?
        Get
            IsHtml = _IsHtml
        End Get
        Set(value As Boolean?)
            _IsHtml = value
        End Set
    End Property

    Private _IsFile As Boolean?
    Public Property IsFile As Boolean?
        Get
            IsFile = _IsFile
        End Get
        Set(value As Boolean?)
            _IsFile = value
        End Set
    End Property

    ''' <summary>
    ''' As a nullable Boolean, MType can hold only True, False or Nothing.
    ''' </summary>
    Private _MType As Boolean?
    Public Property MType As Boolean?
        Get
            MType = _MType
        End Get
        Set(value As Boolean?)
            _MType = value
        End Set
    End Property

    Private _FilesAttached As String
    Public Property FilesAttached As String
        Get
            FilesAttached = _FilesAttached
        End Get
        Set(value As String)
            _FilesAttached = value
        End Set
    End Property

    Private _FileName As String
    Public Property FileName As String
        Get
            FileName = _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Private _FilePath As String
    Public Property FilePath As String
        Get
            FilePath = _FilePath
        End Get
        Set(value As String)
            _FilePath = value
        End Set
    End Property

    ''' <summary>
    ''' The size is a string that starts empty, so arithmetic needs a parse that can fail on the
    ''' default; for example, Long.Parse on an empty string throws FormatException.
    ''' </summary>
    Private _FileSize As String
    Public Property FileSize As String
        Get
            FileSize = _FileSize
        End Get
        Set(value As String)
            _FileSize = value
        End Set
    End Property

    Private _FileMode As String
    Public Property FileMode As String
        Get
            FileMode = _FileMode
        End Get
        Set(value As String)
            _FileMode = value
        End Set
    End Property

    ''' <summary>
    ''' All CC recipients share one string field, so any list of users has to be packed into and
    ''' split out of that string by the caller.
    ''' </summary>
    Private _CCusers As String
    Public Property CCusers As String
        Get
            CCusers = _CCusers
        End Get
        Set(value As String)
            _CCusers = value
        End Set
    End Property

    Private _AutoClose As String
    Public Property AutoClose As String
        Get
            AutoClose = _AutoClose
        End Get
        Set(value As String)
            _AutoClose = value
        End Set
    End Property

    Private _SID As String
    Public Property SID As String
        Get
            SID = _SID
        End Get
        Set(value As String)
            _SID = value
        End Set
    End Property

    ''' <summary>
    ''' IsRetryFile is independent of IsFile and starts unset; neither flag is derived from the
    ''' other.
    ''' </summary>
    Private _IsRetryFile As Boolean?
    Public Property IsRetryFile As Boolean?
        Get
            IsRetryFile = _IsRetryFile
        End Get
        Set(value As Boolean?)
            _IsRetryFile = value
        End Set
    End Property

    ''' <summary>
    ''' ReplyMessageID starts as an empty string, not Nothing, so a test with IsNothing misses an
    ''' unset reply reference; String.IsNullOrEmpty covers both this default and an explicit
    ''' Nothing.
    ''' </summary>
    Private _ReplyMessageID As String
    Public Property ReplyMessageID As String
        Get
            ReplyMessageID = _ReplyMessageID
        End Get
        Set(value As String)
            _ReplyMessageID = value
        End Set
    End Property

    Private _IsAcknowledgement As Boolean?
    Public Property IsAcknowledgement As Boolean?
        Get
            IsAcknowledgement = _IsAcknowledgement
        End Get
        Set(value As Boolean?)
            _IsAcknowledgement = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike FileName, this field is not set by the constructor and reads Nothing until assigned,
    ''' so calling .Length on it in a fresh instance throws NullReferenceException.
    ''' </summary>
    Private _FileDescription As String
    Public Property FileDescription As String
        Get
            FileDescription = _FileDescription
        End Get
        Set(value As String)
            _FileDescription = value
        End Set
    End Property

    Private _IsReactMessage As Boolean?
    Public Property IsReactMessage As Boolean?
        Get
            IsReactMessage = _IsReactMessage
        End Get
        Set(value As Boolean?)
            _IsReactMessage = value
        End Set
    End Property

    ''' <summary>
    ''' ActionType is also left out of the constructor and starts as Nothing rather than an empty
    ''' string.
    ''' </summary>
    Private _ActionType As String
    Public Property ActionType As String
        Get
            ActionType = _ActionType
        End Get
        Set(value As String)
            _ActionType = value
        End Set
    End Property

#End Region


End Class
End Namespace
