Namespace OMDB.DTO
''' <summary>
''' Mutable data holder for one activity entry: every property is a plain read-write wrapper over
''' its private field, with no validation, conversion or change notification.
''' </summary>
Public Class ActivityLog
    ''' <summary>
    ''' Only DisplayName is initialised. The other strings start as Nothing, and UpdatedDate starts
    ''' at DateTime.MinValue, not the 1900 default used by the acknowledgement and request records.
    ''' </summary>
    Public Sub New()
        _DisplayName = String.Empty
    End Sub
    Private _Type As String
    Public Property Type As String
        Get
            ' Assigning to the property name inside the getter sets VB's implicit return value, so
            ' this behaves like Return _Type; the other getters follow the same pattern.
            Type = _Type
        End Get
        Set(value As String)
            _Type = value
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
    ''' An unset UserID reads as 0, so a zero id cannot be told apart from one that was never
    ''' assigned.
    ''' </summary>
    Private _UserID As Long
    Public Property UserID As Long
        Get
            UserID = _UserID
        End Get
        Set(value As Long)
            _UserID = value
        End Set
    End Property
    Private _UpdatedDate As DateTime
    Public Property UpdatedDate As DateTime
        Get
            UpdatedDate = _UpdatedDate
        End Get
        Set(value As DateTime)
            _UpdatedDate = value
        End Set
    End Property
    Private _GroupChatKey As String
    Public Property GroupChatKey As String
        Get
            GroupChatKey = _GroupChatKey
        End Get
        Set(value As String)
            _GroupChatKey = value
        End Set
    End Property
    ''' <summary>
    ''' Nullable, so it has three states: True, False, or Nothing when never assigned.
    ''' </summary>
    Private _IsAcknowledgement As Boolean?
    ''' <summary>
    ''' Reading .Value while this is Nothing throws, so callers should check HasValue or use
    ''' GetValueOrDefault.
    ''' </summary>
    Public Property IsAcknowledgement As Boolean?
        Get
            IsAcknowledgement = _IsAcknowledgement
        End Get
        Set(value As Boolean?)
            _IsAcknowledgement = value
        End Set
    End Property
    Private _AcknowledgedUsers As String
    ''' <summary>
    ''' Stored as one opaque string, never split or parsed here, so its format is whatever the
    ''' caller supplies.
    ''' </summary>
    Public Property AcknowledgedUsers As String
        Get
            AcknowledgedUsers = _AcknowledgedUsers
        End Get
        Set(value As String)
            _AcknowledgedUsers = value
        End Set
    End Property
    Private _DisplayName As String
    Public Property DisplayName As String
        Get
            DisplayName = _DisplayName
        End Get
        Set(value As String)
            ' The setter accepts Nothing, so the empty-string start from the constructor does not
            ' guarantee a non-Nothing value later.
            _DisplayName = value
        End Set
    End Property

End Class
End Namespace
