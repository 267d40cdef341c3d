' Carries a note together with its sharing records as plain property bags. Notes holds the note's
' content, sticky-note layout, snooze time, module links and two user collections. NotesUserList,
' a list of NotesUser objects, is visible outside the assembly. INotesUser, a Friend sequence of
' Model.om_notes_user, can be read or set only by code inside the same assembly. No member fills
' one collection from the other. The NotesUser constructor fixes two defaults, while Notes relies
' on language defaults plus one string initializer.
Namespace OMDB.DTO
Public Class Notes
#Region "Notes"
    ''' <summary>
    ''' ServerNoteId is nullable and starts as Nothing, while NoteID is a Long that starts as 0;
    ''' nothing in the class keeps the two in step.
    ''' </summary>
    Private _NoteID As Long
    Public Property NoteID() As Long
        Get
            Return _NoteID
        End Get
        Set(ByVal value As Long)
            _NoteID = value
        End Set
    End Property

    Private _Title As String
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property


    ''' <summary>
    ''' Most flags in this class are Nullable(Of Boolean) with no initializer, so on a new instance
    ''' they are Nothing rather than False. Test them with GetValueOrDefault or HasValue, because
    ''' .Value on Nothing throws InvalidOperationException.
    ''' </summary>
    Private _IsDeleted As Nullable(Of Boolean)
    Public Property IsDeleted() As Nullable(Of Boolean)
        Get
            Return _IsDeleted
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsDeleted = value
        End Set
    End Property


    ''' <summary>
    ''' Revision is a non-nullable Int32, so a new note reads revision 0, and nothing here
    ''' increments it when other properties change.
    ''' </summary>
    Private _Revision As Int32
    Public Property Revision() As Int32
        Get
            Return _Revision
        End Get
        Set(ByVal value As Int32)
            _Revision = value
        End Set
    End Property


    ''' <summary>
    ''' LastModifiedDate is a plain DateTime and reads DateTime.MinValue until set, whereas
    ''' CreatedDate is nullable and reads Nothing, so the two need different unset checks.
    ''' </summary>
    Private _LastModifiedDate As DateTime
    Public Property LastModifiedDate() As DateTime
        Get
            Return _LastModifiedDate
        End Get
        Set(ByVal value As DateTime)
            _LastModifiedDate = value
        End Set
    End Property


    ''' <summary>
    ''' LastModifiedBy is nullable while UserID is a plain Long, so an unset LastModifiedBy is
    ''' Nothing but an unset UserID is 0.
    ''' </summary>
    Private _LastModifiedBy As Nullable(Of Long)
    Public Property LastModifiedBy() As Nullable(Of Long)
        Get
            Return _LastModifiedBy
        End Get
        Set(ByVal value As Nullable(Of Long))
            _LastModifiedBy = value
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


    Private _MsgFormat As String
    Public Property MsgFormat() As String
        Get
            Return _MsgFormat
        End Get
        Set(ByVal value As String)
            _MsgFormat = value
        End Set
    End Property

    Private _MessageID As String
    Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property

    Private _IsStickyNotes As Nullable(Of Boolean)
    Public Property IsStickyNotes() As Nullable(Of Boolean)
        Get
            Return _IsStickyNotes
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsStickyNotes = value
        End Set
    End Property

    Private _IsStar As Nullable(Of Boolean)
    Public Property IsStar() As Nullable(Of Boolean)
        Get
            Return _IsStar
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsStar = value
        End Set
    End Property
    ''' <summary>
    ''' The position and size values are nullable Int32 with no range checks, so negative or zero
    ''' sizes pass through, and Nothing in any of them leaves that dimension without a stored value.
    ''' </summary>
    Private _XLocation As Nullable(Of Int32)
    Public Property XLocation() As Nullable(Of Int32)
        Get
            Return _XLocation
        End Get
        Set(ByVal value As Nullable(Of Int32))
            _XLocation = value
        End Set
    End Property
    Private _YLocation As Nullable(Of Int32)
    Public Property YLocation() As Nullable(Of Int32)
        Get
            Return _YLocation
        End Get
        Set(ByVal value As Nullable(Of Int32))
            _YLocation = value
        End Set
    End Property
    Private _StickyHeight As Nullable(Of Int32)
    Public Property StickyHeight() As Nullable(Of Int32)
        Get
            Return _StickyHeight
        End Get
        Set(ByVal value As Nullable(Of Int32))
            _StickyHeight = value
        End Set
    End Property
    Private _StickyWidth As Nullable(Of Int32)
    Public Property StickyWidth() As Nullable(Of Int32)
        Get
            Return _StickyWidth
        End Get
        Set(ByVal value As Nullable(Of Int32))
            _StickyWidth = value
        End Set
    End Property
    ''' <summary>
    ''' StickyColor is the only string in Notes with an initializer, so it starts as String.Empty
    ''' while every other string starts as Nothing.
    ''' </summary>
    Private _StickyColor As String = String.Empty
    Public Property StickyColor() As String
        Get
            Return _StickyColor
        End Get
        Set(ByVal value As String)
            _StickyColor = value
        End Set
    End Property
    Private _CreatedDate As Nullable(Of DateTime)
    Public Property CreatedDate() As Nullable(Of DateTime)
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _CreatedDate = value
        End Set
    End Property
    Private _Type As String
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property
    Private _Arg1 As String
    Public Property Arg1() As String
        Get
            Return _Arg1
        End Get
        Set(ByVal value As String)
            _Arg1 = value
        End Set
    End Property
    Private _Arg2 As String
    Public Property Arg2() As String
        Get
            Return _Arg2
        End Get
        Set(ByVal value As String)
            _Arg2 = value
        End Set
    End Property

    Private _ServerNoteId As Nullable(Of Long)
    Public Property ServerNoteId() As Nullable(Of Long)
        Get
            Return _ServerNoteId
        End Get
        Set(ByVal value As Nullable(Of Long))
            _ServerNoteId = value
        End Set
    End Property

    Private _ModuleType As String
    Public Property ModuleType() As String
        Get
            Return _ModuleType
        End Get
        Set(ByVal value As String)
            _ModuleType = value
        End Set
    End Property

    Private _ModuleID As Nullable(Of Long)
    Public Property ModuleID() As Nullable(Of Long)
        Get
            Return _ModuleID
        End Get
        Set(ByVal value As Nullable(Of Long))
            _ModuleID = value
        End Set
    End Property

    ''' <summary>
    ''' SnoozeTime starts as Nothing and is stored exactly as given, with no check that it lies in
    ''' the future.
    ''' </summary>
    Private _SnoozeTime As Nullable(Of DateTime)
    Public Property SnoozeTime() As Nullable(Of DateTime)
        Get
            Return _SnoozeTime
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _SnoozeTime = value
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

    Private _IsLockedStickyNotes As Nullable(Of Boolean)
    Public Property IsLockedStickyNotes() As Nullable(Of Boolean)
        Get
            Return _IsLockedStickyNotes
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsLockedStickyNotes = value
        End Set
    End Property

    ''' <summary>
    ''' NotesUserList has no initializer, so it is Nothing until assigned; calling Add on it in a
    ''' new Notes throws NullReferenceException, so assign a new List first.
    ''' </summary>
    Private _NotesUserList As List(Of NotesUser)
    Public Property NotesUserList() As List(Of NotesUser)
        Get
            Return _NotesUserList
        End Get
        Set(ByVal value As List(Of NotesUser))
            _NotesUserList = value
        End Set
    End Property

    ''' <summary>
    ''' Friend scope keeps this sequence out of the public surface, so code outside the assembly
    ''' sees only NotesUserList. As an IEnumerable it may be evaluated lazily and again on each
    ''' enumeration.
    ''' </summary>
    Private _INotesUser As IEnumerable(Of Model.om_notes_user)
    Friend Property INotesUser() As IEnumerable(Of Model.om_notes_user)
        Get
            Return _INotesUser
        End Get
        Set(ByVal value As IEnumerable(Of Model.om_notes_user))
            _INotesUser = value
        End Set
    End Property
#End Region

End Class
Public Class NotesUser
    ''' <summary>
    ''' Setting IsStar to False gives each new NotesUser a definite unstarred value, unlike
    ''' Notes.IsStar, which starts as Nothing. Role likewise starts empty rather than Nothing, so
    ''' string comparisons on it need no null check.
    ''' </summary>
    Public Sub New()
        Me.Role = String.Empty
        Me.IsStar = False
    End Sub
#Region "NotesUser"
    Private _NoteUserID As Long
    Public Property NoteUserID() As Long
        Get
            Return _NoteUserID
        End Get
        Set(ByVal value As Long)
            _NoteUserID = value
        End Set
    End Property

    ''' <summary>
    ''' This NoteID is stored on its own, and nothing ties it to the NoteID of the Notes instance
    ''' whose NotesUserList holds this object.
    ''' </summary>
    Private _NoteID As Long
    Public Property NoteID() As Long
        Get
            Return _NoteID
        End Get
        Set(ByVal value As Long)
            _NoteID = value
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

    Private _Role As String
    Public Property Role() As String
        Get
            Return _Role
        End Get
        Set(ByVal value As String)
            _Role = value
        End Set
    End Property

    ''' <summary>
    ''' IsActive is a plain Boolean, so a new NotesUser reads False until it is set to True.
    ''' </summary>
    Private _IsActive As Boolean
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            _IsActive = value
        End Set
    End Property

    Private _IsStar As Nullable(Of Boolean)
    Public Property IsStar() As Nullable(Of Boolean)
        Get
            Return _IsStar
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsStar = value
        End Set
    End Property

    Private _UserDisplayName As String
    Public Property UserDisplayName() As String
        Get
            Return _UserDisplayName
        End Get
        Set(ByVal value As String)
            _UserDisplayName = value
        End Set
    End Property

#End Region


   
End Class
End Namespace
