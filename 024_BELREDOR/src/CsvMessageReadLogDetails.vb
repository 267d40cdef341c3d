' Declares the row shapes for several CSV logs that LINQtoCSV reads and writes; each public
' property or field marked with CsvColumn supplies one column at the position its FieldIndex
' gives. Every column value is kept as text, times and yes/no flags included, so parsing and
' conversion happen outside these classes, for example through CsvCommon.CBit and CBoolean for
' flags. CanBeNull:=True on each column lets empty cells load instead of raising a missing-field
' error. CsvLogMessageType at the end gathers the short text codes for kinds of log entry. The
' classes share no state, and each instance is one row.
Imports LINQtoCSV

''' <summary>
''' One row of a read log with three mapped columns; its two unattributed properties are held on the
''' object but only become columns if the file description does not enforce the CsvColumn attribute.
''' </summary>
Public Class CsvMessageReadLogDetails
    ''' <summary>
    ''' Backing fields start as String.Empty, so a freshly created row reports empty text rather
    ''' than Nothing until a reader or caller assigns a value.
    ''' </summary>
    Private _MessageID As String = String.Empty
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)> Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property

    Private _CreatedTime As String = String.Empty
    <CsvColumn(FieldIndex:=2, CanBeNull:=True)> Public Property CreatedTime() As String
        Get
            Return _CreatedTime
        End Get
        Set(ByVal value As String)
            _CreatedTime = value
        End Set
    End Property

    Private _UserID As String = String.Empty
    <CsvColumn(FieldIndex:=3, CanBeNull:=True)> Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property

    ''' <summary>
    ''' No CsvColumn attribute: when EnforceCsvColumnAttribute is on, this value is neither written
    ''' nor read and lives only in memory; when it is off, LINQtoCSV includes it as an extra column.
    ''' </summary>
    Private _GroupChatKey As String = String.Empty
    Public Property GroupChatKey() As String
        Get
            Return _GroupChatKey
        End Get
        Set(ByVal value As String)
            _GroupChatKey = value
        End Set
    End Property

    ''' <summary>
    ''' Also unattributed, so it follows the same rule as GroupChatKey; giving either one a
    ''' CsvColumn attribute would add a fourth or fifth numbered column.
    ''' </summary>
    Private _TableName As String = String.Empty
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property
End Class

''' <summary>
''' Activity log row with six ordered columns; names shared with the read log sit at other positions
''' here (MessageID is 2 here and 1 there), so the two layouts are not interchangeable by position.
''' </summary>
Public Class CsvMessageActivityLogDetails

    Private _Type As String = String.Empty
    ''' <summary>
    ''' Type is free text; nothing here checks it against the codes in CsvLogMessageType.
    ''' </summary>
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)> Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property

    Private _MessageID As String = String.Empty
    <CsvColumn(FieldIndex:=2, CanBeNull:=True)> Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property

    Private _UserID As String = String.Empty
    <CsvColumn(FieldIndex:=3, CanBeNull:=True)> Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property

    Private _GroupChatKey As String = String.Empty

    ''' <summary>
    ''' Unlike the read log, GroupChatKey and TableName are mapped here, as columns 4 and 6.
    ''' </summary>
    <CsvColumn(FieldIndex:=4, CanBeNull:=True)> Public Property GroupChatKey() As String
        Get
            Return _GroupChatKey
        End Get
        Set(ByVal value As String)
            _GroupChatKey = value
        End Set
    End Property

    Private _CreatedTime As String = String.Empty
    ''' <summary>
    ''' Kept as text, so no date format is imposed or validated on reading, and comparisons on this
    ''' value are string comparisons unless a caller parses it first.
    ''' </summary>
    <CsvColumn(FieldIndex:=5, CanBeNull:=True)> Public Property CreatedTime() As String
        Get
            Return _CreatedTime
        End Get
        Set(ByVal value As String)
            _CreatedTime = value
        End Set
    End Property

    Private _TableName As String = String.Empty
    <CsvColumn(FieldIndex:=6, CanBeNull:=True)> Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property
End Class

''' <summary>
''' Offline log row with a single MessageID column, so each line of such a file yields one instance.
''' </summary>
Public Class CsvMessageOfflineLogDetails
    Private _MessageID As String = String.Empty
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)> Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property
End Class

''' <summary>
''' Notes row with a title and its details as columns 1 and 2; commas or quotes inside Details are
''' handled by LINQtoCSV's field quoting, not by this class.
''' </summary>
Public Class CsvNotesLogDetails
    Private _Title As String = String.Empty
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)> Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Private _Details As String = String.Empty
    <CsvColumn(FieldIndex:=2, CanBeNull:=True)> Public Property Details() As String
        Get
            Return _Details
        End Get
        Set(ByVal value As String)
            _Details = value
        End Set
    End Property
End Class

''' <summary>
''' Main message log row, with 44 columns numbered 1 to 44 without gaps, spread over properties and
''' public fields that LINQtoCSV maps the same way. FieldIndex, not declaration order, sets each
''' column's position. A new column should therefore take the next unused index, 45, rather than
''' renumber existing ones, or files already written would be read into the wrong members when read
''' without a header row.
''' </summary>
Public Class CsvLogDetails
    Private _CreatedTime As String = String.Empty
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)> Public Property CreatedTime() As String
        Get
            Return _CreatedTime
        End Get
        Set(ByVal value As String)
            _CreatedTime = value
        End Set
    End Property

    Private _UserID As String = String.Empty
    <CsvColumn(FieldIndex:=2, CanBeNull:=True)> Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property

    Private _Type As String = String.Empty
    <CsvColumn(FieldIndex:=3, CanBeNull:=True)> Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property

    Private _DisplayName As String = String.Empty
    <CsvColumn(FieldIndex:=4, CanBeNull:=True)> Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    Private _MessageID As String = String.Empty
    <CsvColumn(FieldIndex:=5, CanBeNull:=True)> Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property

    Private _Message As String = String.Empty
    <CsvColumn(FieldIndex:=6, CanBeNull:=True)> Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Private _IsUnread As String = String.Empty
    ''' <summary>
    ''' Flags such as IsUnread are strings; if converted with CsvCommon, CBit writes True as "1" and
    ''' False as empty, and CBoolean treats only "1" as True, so any other text, such as "True",
    ''' reads as False.
    ''' </summary>
    <CsvColumn(FieldIndex:=7, CanBeNull:=True)> Public Property IsUnread() As String
        Get
            Return _IsUnread
        End Get
        Set(ByVal value As String)
            _IsUnread = value
        End Set
    End Property

    Private _GroupChatKey As String = String.Empty
    <CsvColumn(FieldIndex:=8, CanBeNull:=True)> Public Property GroupChatKey() As String
        Get
            Return _GroupChatKey
        End Get
        Set(ByVal value As String)
            _GroupChatKey = value
        End Set
    End Property

    Private _IsGroupChat As String = String.Empty
    <CsvColumn(FieldIndex:=9, CanBeNull:=True)> Public Property IsGroupChat() As String
        Get
            Return _IsGroupChat
        End Get
        Set(ByVal value As String)
            _IsGroupChat = value
        End Set
    End Property

    Private _IsFile As String = String.Empty
    <CsvColumn(FieldIndex:=10, CanBeNull:=True)> Public Property IsFile() As String
        Get
            Return _IsFile
        End Get
        Set(ByVal value As String)
            _IsFile = value
        End Set
    End Property

    Private _IsCustomMessage As String = String.Empty
    <CsvColumn(FieldIndex:=11, CanBeNull:=True)> Public Property IsCustomMessage() As String
        Get
            Return _IsCustomMessage
        End Get
        Set(ByVal value As String)
            _IsCustomMessage = value
        End Set
    End Property

    Private _MailType As String = String.Empty
    <CsvColumn(FieldIndex:=12, CanBeNull:=True)> Public Property MailType() As String
        Get
            Return _MailType
        End Get
        Set(ByVal value As String)
            _MailType = value
        End Set
    End Property

    Private _MailSubject As String = String.Empty
    <CsvColumn(FieldIndex:=13, CanBeNull:=True)> Public Property MailSubject() As String
        Get
            Return _MailSubject
        End Get
        Set(ByVal value As String)
            _MailSubject = value
        End Set
    End Property

    ''' <summary>
    ''' _FilesAttached and _PluginID are the only backing fields in this class without an
    ''' initializer, so a new row returns Nothing for them until set; callers that concatenate these
    ''' values or call methods on them must allow for Nothing.
    ''' </summary>
    Private _FilesAttached As String
    <CsvColumn(FieldIndex:=14, CanBeNull:=True)> Public Property FilesAttached() As String
        Get
            Return _FilesAttached
        End Get
        Set(ByVal value As String)
            _FilesAttached = value
        End Set
    End Property

    Private _PluginID As String
    <CsvColumn(FieldIndex:=15, CanBeNull:=True)> Public Property PluginID() As String
        Get
            Return _PluginID
        End Get
        Set(ByVal value As String)
            _PluginID = value
        End Set
    End Property

    ''' <summary>
    ''' A public field rather than a property, yet it still holds column 16 between two properties,
    ''' because LINQtoCSV reads and writes fields and properties alike.
    ''' </summary>
    <CsvColumn(FieldIndex:=16, CanBeNull:=True)> Public FromServerKey As String = String.Empty

    Private _IsEdit As String = String.Empty
    <CsvColumn(FieldIndex:=17, CanBeNull:=True)> Public Property IsEdit() As String
        Get
            Return _IsEdit
        End Get
        Set(ByVal value As String)
            _IsEdit = value
        End Set
    End Property

    Private _IsDelete As String = String.Empty
    <CsvColumn(FieldIndex:=18, CanBeNull:=True)> Public Property IsDelete() As String
        Get
            Return _IsDelete
        End Get
        Set(ByVal value As String)
            _IsDelete = value
        End Set
    End Property

    Private _IsSecure As String = String.Empty
    <CsvColumn(FieldIndex:=19, CanBeNull:=True)> Public Property IsSecure() As String
        Get
            Return _IsSecure
        End Get
        Set(ByVal value As String)
            _IsSecure = value
        End Set
    End Property

    Private _AutoClose As String = String.Empty
    <CsvColumn(FieldIndex:=20, CanBeNull:=True)> Public Property AutoClose() As String
        Get
            Return _AutoClose
        End Get
        Set(ByVal value As String)
            _AutoClose = value
        End Set
    End Property

    Private _IsApiNotify As String = String.Empty
    <CsvColumn(FieldIndex:=21, CanBeNull:=True)> Public Property IsApiNotify() As String
        Get
            Return _IsApiNotify
        End Get
        Set(ByVal value As String)
            _IsApiNotify = value
        End Set
    End Property

    Private _ApiColor As String = String.Empty
    <CsvColumn(FieldIndex:=22, CanBeNull:=True)> Public Property ApiColor() As String
        Get
            Return _ApiColor
        End Get
        Set(ByVal value As String)
            _ApiColor = value
        End Set
    End Property

    Private _IsApiAlert As String = String.Empty
    <CsvColumn(FieldIndex:=23, CanBeNull:=True)> Public Property IsApiAlert() As String
        Get
            Return _IsApiAlert
        End Get
        Set(ByVal value As String)
            _IsApiAlert = value
        End Set
    End Property

    Private _IsDelivered As String = String.Empty
    <CsvColumn(FieldIndex:=24, CanBeNull:=True)> Public Property IsDelivered() As String
        Get
            Return _IsDelivered
        End Get
        Set(ByVal value As String)
            _IsDelivered = value
        End Set
    End Property

    Private _IsGroupChatSubject As String = String.Empty
    <CsvColumn(FieldIndex:=25, CanBeNull:=True)> Public Property IsGroupChatSubject() As String
        Get
            Return _IsGroupChatSubject
        End Get
        Set(ByVal value As String)
            _IsGroupChatSubject = value
        End Set
    End Property

    Private _MailToUsers As String = String.Empty
    <CsvColumn(FieldIndex:=26, CanBeNull:=True)> Public Property MailToUsers() As String
        Get
            Return _MailToUsers
        End Get
        Set(ByVal value As String)
            _MailToUsers = value
        End Set
    End Property

    Private _MailCCUsers As String = String.Empty
    <CsvColumn(FieldIndex:=27, CanBeNull:=True)> Public Property MailCCUsers() As String
        Get
            Return _MailCCUsers
        End Get
        Set(ByVal value As String)
            _MailCCUsers = value
        End Set
    End Property

    ''' <summary>
    ''' Columns 28 to 42 are public fields, and each starts as String.Empty like the property
    ''' backing fields.
    ''' </summary>
    <CsvColumn(FieldIndex:=28, CanBeNull:=True)> Public IsRightsideNotify As String = String.Empty
    <CsvColumn(FieldIndex:=29, CanBeNull:=True)> Public IsVoiceCall As String = String.Empty
    <CsvColumn(FieldIndex:=30, CanBeNull:=True)> Public IsPluginFile As String = String.Empty
    <CsvColumn(FieldIndex:=31, CanBeNull:=True)> Public ReplyMessageID As String = String.Empty
    <CsvColumn(FieldIndex:=32, CanBeNull:=True)> Public IsAcknowledgementMessage As String = String.Empty
    <CsvColumn(FieldIndex:=33, CanBeNull:=True)> Public ApiTitle As String = String.Empty
    <CsvColumn(FieldIndex:=34, CanBeNull:=True)> Public AtNotificationUser As String = String.Empty
    <CsvColumn(FieldIndex:=35, CanBeNull:=True)> Public IsAtNotification As String = String.Empty
    <CsvColumn(FieldIndex:=36, CanBeNull:=True)> Public FileDescription As String = String.Empty
    <CsvColumn(FieldIndex:=37, CanBeNull:=True)> Public IsHTML As String = String.Empty
    <CsvColumn(FieldIndex:=38, CanBeNull:=True)> Public IsPeer As String = String.Empty
    <CsvColumn(FieldIndex:=39, CanBeNull:=True)> Public MailToNames As String = String.Empty
    <CsvColumn(FieldIndex:=40, CanBeNull:=True)> Public MailCCNames As String = String.Empty
    <CsvColumn(FieldIndex:=41, CanBeNull:=True)> Public RemoteServerID As String = String.Empty
    <CsvColumn(FieldIndex:=42, CanBeNull:=True)> Public IsReactedMessage As String = String.Empty

    Private _TableName As String = String.Empty
    ''' <summary>
    ''' TableName is declared between the field-based columns 42 and 44, and takes index 43, so file
    ''' order still runs 42, 43, 44 regardless of where members are declared.
    ''' </summary>
    <CsvColumn(FieldIndex:=43, CanBeNull:=True)> Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property
    ''' <summary>
    ''' Column 44 is the highest index, so a row written by this class has 44 cells.
    ''' </summary>
    <CsvColumn(FieldIndex:=44, CanBeNull:=True)> Public IsVotedMessage As String = String.Empty



End Class

''' <summary>
''' Starred-message row with 11 columns. It carries two times as text, CreatedTime at 5 and
''' MessageCreatedTime at 6, and an IsChatRoom flag at 10 that the main log row does not have.
''' </summary>
Public Class CsvStarLogDetails
    Private _MessageID As String = String.Empty
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)> Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property

    Private _UserID As String = String.Empty
    <CsvColumn(FieldIndex:=2, CanBeNull:=True)> Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property

    Private _GroupChatKey As String = String.Empty
    <CsvColumn(FieldIndex:=3, CanBeNull:=True)> Public Property GroupChatKey() As String
        Get
            Return _GroupChatKey
        End Get
        Set(ByVal value As String)
            _GroupChatKey = value
        End Set
    End Property

    Private _Type As String = String.Empty
    <CsvColumn(FieldIndex:=4, CanBeNull:=True)> Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property

    Private _CreatedTime As String = String.Empty
    <CsvColumn(FieldIndex:=5, CanBeNull:=True)> Public Property CreatedTime() As String
        Get
            Return _CreatedTime
        End Get
        Set(ByVal value As String)
            _CreatedTime = value
        End Set
    End Property

    Private _MessageCreatedTime As String = String.Empty
    <CsvColumn(FieldIndex:=6, CanBeNull:=True)> Public Property MessageCreatedTime() As String
        Get
            Return _MessageCreatedTime
        End Get
        Set(ByVal value As String)
            _MessageCreatedTime = value
        End Set
    End Property

    Private _DisplayName As String = String.Empty
    <CsvColumn(FieldIndex:=7, CanBeNull:=True)> Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    Private _Message As String = String.Empty
    <CsvColumn(FieldIndex:=8, CanBeNull:=True)> Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Private _IsGroupChat As String = String.Empty
    <CsvColumn(FieldIndex:=9, CanBeNull:=True)> Public Property IsGroupChat() As String
        Get
            Return _IsGroupChat
        End Get
        Set(ByVal value As String)
            _IsGroupChat = value
        End Set
    End Property

    Private _IsChatRoom As String = String.Empty
    <CsvColumn(FieldIndex:=10, CanBeNull:=True)> Public Property IsChatRoom() As String
        Get
            Return _IsChatRoom
        End Get
        Set(ByVal value As String)
            _IsChatRoom = value
        End Set
    End Property

    Private _IsFile As String = String.Empty
    <CsvColumn(FieldIndex:=11, CanBeNull:=True)> Public Property IsFile() As String
        Get
            Return _IsFile
        End Get
        Set(ByVal value As String)
            _IsFile = value
        End Set
    End Property
End Class

''' <summary>
''' Codes that tell kinds of log entry apart. Most are one or two letters, while StarredMessage is a
''' whole word distinct from Star's "SR". Because these are Const values, they are compiled into
''' each calling assembly, so changing one needs the callers rebuilt to take effect.
''' </summary>
Public Class CsvLogMessageType
    'SendMessage
    Public Const Send As String = "S"
    Public Const Receive As String = "R"
    Public Const Offline As String = "O"
    Public Const Acknowledgement As String = "A"
    Public Const GroupChatAcknowledgement As String = "GA"
    Public Const StarredMessage As String = "StarredMessages"
    Public Const Star As String = "SR"
    Public Const ActivityLog As String = "X"
    Public Const UpdatePlugin As String = "UP"
    Public Const UpdateClient As String = "UC"
    Public Const MailRead As String = "MR"
    Public Const GroupChatRemoveUser As String = "GR"
    ''' <summary>
    ''' Reacted "RE" and Receive "R" differ by one letter, so any matching on these codes must
    ''' compare whole strings, not prefixes.
    ''' </summary>
    Public Const Reacted As String = "RE"
End Class
