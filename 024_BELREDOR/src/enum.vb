' Declares contracts and enumerations shared across the program. The interfaces cover listening,
' online-user lookup and status, tag matching, log storage, push notifications and message timing.
' None of them carries an implementation. Most enums leave their values implicit, so members are
' numbered 0, 1, 2 and so on in declaration order. Inserting or reordering a member shifts every
' later value, while appending one keeps the existing values.
Imports BELREDOR
Imports BELREDOR.Packet.protocol

''' <summary>
''' No parameters or results, so an implementer can report failure only through exceptions or its
''' own state.
''' </summary>
Public Interface IListener
    Sub Init()
    Sub StartListen()
    Sub StopListen()
End Interface

Public Interface IOnlineUser
    Function GetOnlineUserList(ByVal companyID As Long, ByVal userID As Long, onlineUserIDs() As Long) As BELREDOR.CALTANIA.DTO.User()
    Function UpdateNetworkID(ByVal userID As Long, ByVal networkID As Short) As Boolean
    ''' <summary>
    ''' The Short result is the network ID, and isTerminalClient is a second output written through
    ''' ByRef.
    ''' </summary>
    Function GetNetworkId(onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User, ByRef isTerminalClient As Boolean) As Short
    Function GetOnlineUserStatus(ByVal onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User) As String
    ''' <summary>
    ''' This overload takes a raw status string instead of the DTO user.
    ''' </summary>
    Function GetOnlineUserStatus(ByVal onlineU As MultiUser, ByVal dbStatus As String) As String
    Function GetUserShowType(ByVal onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User) As client.ShowType
    Function IsOfflineUser(ByVal onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User) As Boolean
    ReadOnly Property IsSaveToDB() As Boolean

    Sub UpdateOnline(ByVal userID As Long, ByVal userKey As String, ByVal isOnline As Boolean)

    Sub UpdateUserStatus(ByVal userID As Long, ByVal status As String)

    Function GetOnlineUserIDs() As Long()
    Function GetDesktopOnlineUserIDs() As Long()
End Interface

Public Interface ITagHelper
    Property BDate() As System.DateTime
    Property EMsg() As String
    Property AMsg() As String
    Property IsEx() As Boolean

    ''' <summary>
    ''' Returns a Boolean and can also hand back a Long through the ByRef pL.
    ''' </summary>
    Function Matched(ByVal arg1 As String, ByVal arg2 As String, ByRef pL As Long) As Boolean
End Interface

''' <summary>
''' Friend, so only code in this assembly can use it, and its members run from 0 to 12
''' (ReplyMessageID).
''' </summary>
Friend Enum FILE_DETAIL
    FromKey
    FromResource
    FromDisplayname
    SilentMode
    CustomFoler
    MessageID
    ChatRoom
    EncKey
    OrgHash
    RetryFile
    CreatedTime
    FileDescription
    ReplyMessageID
End Enum

''' <summary>
''' None is 0, the value an unassigned field of this type holds.
''' </summary>
Public Enum File_TYPE
    None
    FromUser
    ToUser
End Enum

Public Interface IStoreLog

    Function GetFileName(ByVal dt As Date, Optional ByVal type As String = "") As String
    Function GetDirName(ByVal dt As Date) As String
    Function GetFileDate(ByVal filenameWithoutExtension As String) As Date
    Function ReadLog(ByVal logPath As String, ByVal sDate As Date, ByVal eDate As Date) As List(Of CsvLogDetails)
    Sub WriteOfflineMessageIDLog(ByVal companyID As Integer, ByVal folderName As String, ByVal logD As CsvLogDetails)
    ''' <summary>
    ''' Takes two lists and returns one list of the same element type.
    ''' </summary>
    Function MergeOfflineMessages(ByVal logDetails As List(Of CsvLogDetails), ByVal offlineLogDetails As List(Of CsvLogDetails)) As List(Of CsvLogDetails)
    Function IsMatchEndDate(ByVal endDate As Date, ByVal prevDate As Date) As Boolean
    Function GetNextDate(ByVal dt As Date) As Date
End Interface

''' <summary>
''' 44 members valued 0 to 43, for example Message = 5, TableName = 42 and IsVotedMessage = 43.
''' </summary>
Friend Enum CsvLogEnum
    CreatedTime
    UserID
    Type
    DisplayName
    MessageID
    Message
    IsUnread
    GroupChatKey
    IsGroupChat
    IsFile
    IsCustomMessage
    MailType
    MailSubject
    FilesAttached
    PluginID
    FromServerKey
    IsEdit
    IsDelete
    IsSecure
    AutoClose
    IsApiNotify
    ApiColor
    IsApiAlert
    IsDelivered
    IsGroupChatSubject
    MailToUsers
    MailCCUsers
    IsRightsideNotify
    IsVoiceCall
    IsPluginFile
    ReplyMessageID
    IsAcknowledgementMessage
    ApiTitle
    AtNotificationUser
    IsAtNotification
    FileDescription
    IsHTML
    IsPeer
    MailToNames
    MailCCNames
    RemoteServerID
    IsReactedMessage
    TableName
    IsVotedMessage
End Enum

''' <summary>
''' The same names carry different values here than in CsvLogEnum, for example CreatedTime is 4 here
''' and 0 there, so the two enums cannot be used in place of each other.
''' </summary>
Friend Enum CsvActivityLogEnum
    Type
    MessageID
    UserID
    GroupChatKey
    CreatedTime
    TableName
End Enum

''' <summary>
''' CreatedTime (4) and MessageCreatedTime (5) are separate members, and IsFile is the last at 10.
''' </summary>
Friend Enum CsvStarLogEnum
    MessageID
    UserID
    GroupChatKey
    Type
    CreatedTime
    MessageCreatedTime
    DisplayName
    Message
    IsGroupChat
    IsChatRoom
    IsFile
End Enum

Friend Enum CsvReadLogEnum
    MessageID
    CreatedTime
    UserID
End Enum

''' <summary>
''' Values run from UserID = 0 to LoginName = 7.
''' </summary>
Friend Enum CsvStatusHistoryEnum
    UserID
    StatusHistoryDate
    DisplayName
    Status
    Network
    Device
    IsMobile
    LoginName
End Enum
''' <summary>
''' All is 0, so it is the default for an unset variable of this type.
''' </summary>
Friend Enum AllUserType
    All
    FavoriteUsers
    OnlineUsers
    DeniedUsers
    AdminUsers
    SelectedUsers
End Enum
Public Interface IPushNotification
    ''' <summary>
    ''' Both optional parameters may be omitted, and isVoiceMessage then defaults to False.
    ''' </summary>
    Function SendMessage(ByVal registrationID As String, ByVal fromKey As String, ByVal message As String, ByVal messageCount As Integer, Optional ByVal additionalMessage As String = "", Optional ByVal isVoiceMessage As Boolean = False) As String
End Interface

Public Interface IMessageElapsedTime
    ''' <summary>
    ''' ByRef lets an implementation write an interval back while returning validity.
    ''' </summary>
    Function ValidMessageTime(ByRef messageInterval As Short) As Boolean
End Interface

''' <summary>
''' Each value equals the number of seconds its name gives, and nothing lies between Ten and Thirty,
''' so casting 15 yields an unnamed value that [Enum].IsDefined reports as False.
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds
    One = 1
    Two = 2
    Three = 3
    Four = 4
    Five = 5
    Six = 6
    Seven = 7
    Eight = 8
    Nine = 9
    Ten = 10
    Thirty = 30
    Sixty = 60
    HundredTwenty = 120
    ThreeHundred = 300
    SixHundred = 600
End Enum

''' <summary>
''' CONNECTING is 0 and therefore the default, and SUCCESS is 5.
''' </summary>
Public Enum ConnectionStatus
    CONNECTING
    CONNECTED
    DISCONNECTED
    CONNECTION_FAILED
    AUTHENTICATION_FAILED
    SUCCESS
End Enum
