''' <summary>
''' Enumerations and one string constant shared across the assembly. Several of these enums mix
''' implicit and explicit numbering, so reordering or inserting members can change the values that
''' are stored or sent.
''' </summary>
Friend Enum SendType
    Success
    Fail
    IQ
    Roster
    Message
    Presence
    Close
    ChatRoom
End Enum

Public Enum OboCAD
    SERVER_AUTHENTICATE = 101
    CLIENT_AUTHENTICATED = 102
    USERS = 103
    CHATROOMS = 104
    EMBED = 105
    SETTINGS = 106
    ''' <summary>
    ''' These hex members equal 1, 2 and 51, which keeps them below the 101–106 range.
    ''' </summary>
    CLIENT_AUTHENTICATE = &H1
    CLIENT_AUTH_FAILED = &H2
    PING = &H33
End Enum

Friend Enum LoginUser
    CompanyID
    UserID
    UserKey
    UserName
    DisplayName
    GroupName
    Gender
    Email
    MobilePhone
    PersonalMessage
    Status
    CompanyName
    Role
    BlockFile
    RegisterKey
    ClientSettings
    ChangePassword
    ChangePhone
    RemoteDesktop
    VoiceChat
    VideoChat
    ConfidenticalMessage
    DisplayMobileStatusOnline
    ChangeProfilePicture
    DisableSignout
    ServerDate
    ServerVersion
    SaveFile
    Buzz
    PreviousGroupChatMessage
    ServerLessCommunication
    SaveLog
    AcknowledgementMessage
    CopyPasteMessage
    CreateChatRoom
    EditDeleteMessage
    IPRange
    NetworkID
    HideUserProfile
    DisplayAllUsersTab
    ChatWindowBackground
    SSLVoipServer
    AudioRecord
    DisableExit
    IsSSLWebApi
    WebApiPort
    CentralLogAllUsers
    LogAndFileStorageInLocal
    DeviceID
    AccessKey
    ''' <summary>
    ''' The implicit members above run from 0 through 49, so 50–52 and 54–57 have no names.
    ''' Inserting a member before AccessKey shifts the implicit values but not these two.
    ''' </summary>
    PersonalMessageDisable = 53
    PhotoKey = 58
End Enum

Namespace FileOps
    ''' <summary>
    ''' The values are distinct powers of two, so strategies can be combined with Or and tested with
    ''' And.
    ''' </summary>
    <Flags()> Friend Enum InsertStrategies
        UseTargetAsTempFile = 1
        UseTransposeReverse = 2
        UseTransposeForward = 4
    End Enum

End Namespace

Module OboConstants
    Public Const MSG_SEP As String = ";EOL;"
End Module
