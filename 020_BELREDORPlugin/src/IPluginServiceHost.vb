' Contract that a host exposes to plugins for sending packets, messages and files, running group
' chats, and looking up server users, paths and settings. Most messaging and chat calls take a
' pluginID string first. Group-chat calls share a groupChatKey string, and the three
' CreateGroupChatKey overloads return a String key of that kind. Users are addressed by a Long ID,
' a username, a display name or a Jid, and the GetUser lookups convert between these forms. Jid,
' Element and client.Message come from the imported OM.Packet namespaces.
Imports System.Drawing
Imports System.IO
Imports OM.Packet
Imports OM.Packet.protocol

Namespace BELREDOR.Plugin
Public Interface IPluginServiceHost
    ''' <summary>
    ''' Addresses the recipient by Jid and sends a bare Element, whereas the next two calls take a
    ''' Long user ID.
    ''' </summary>
    Sub SendElementToUser(ByVal pluginID As String, ByVal toJid As Jid, ByVal ele As Element)
    Sub SendMessageToUser(ByVal pluginID As String, ByVal userID As Long, ByVal message As client.Message)
    Sub SendCustomMessage(ByVal pluginID As String, ByVal userID As Long, ByVal ele As Element)
    ''' <summary>
    ''' Needs both the chat key and the server and server-user IDs of the sending side.
    ''' </summary>
    Sub SendGroupChatMessage(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal message As client.Message)
    ''' <summary>
    ''' The text is a plain String rather than a client.Message, and the sender name is passed
    ''' separately.
    ''' </summary>
    Sub SendAnnouncement(ByVal pluginID As String, ByVal fromname As String, ByVal serverUserID As Long, ByVal message As String)
    ''' <summary>
    ''' Here the target is a Jid string and companyID is a String, although GetCompanyID returns a
    ''' Long, so callers convert it.
    ''' </summary>
    Sub SendFile(ByVal userJid As String, ByVal path As String, ByVal fname As String, ByVal flength As Long, ByVal companyID As String)
    ''' <summary>
    ''' Every optional parameter defaults to an empty string, False or 0, so callers usually pass
    ''' named arguments for only the flags they need. VB compiles optional defaults into each call
    ''' site, so changing a default here does not affect callers that are already compiled.
    ''' </summary>
    Sub SendFile(ByVal companyID As String, ByVal serverID As Long, ByVal fromJid As Jid, ByVal toJid As Jid, ByVal path As String, ByVal fname As String, ByVal flength As Long, ByVal sessionID As String, Optional ByVal orgHash As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal chatroomKey As String = "", Optional ByVal deleteFileAfterSent As Boolean = False, Optional ByVal isSilent As Boolean = False, Optional pluginID As String = "", Optional mail As String = "", Optional ByVal messageID As String = "", Optional customFolder As String = "", Optional ByVal isDownloadFile As Boolean = False, Optional ByVal isRetryFile As Boolean = False, Optional ByVal isRSSingleChat As Boolean = False, Optional isOfflineFile As Boolean = False, Optional remoteServerID As Long = 0, Optional fileDescription As String = "", Optional isDownloadRoomProfile As Boolean = False, Optional ByVal isDownloadCalendarFile As Boolean = False, Optional ByVal isDriveFile As Boolean = False, Optional ByVal driveVersionKey As String = "", Optional ByVal driveFromKey As String = "", Optional ByVal driveCreatedBy As Long = 0, Optional ByVal driveCreatedByName As String = "", Optional ByVal driveCreatedByUserName As String = "", Optional ByVal isDriveTrashFile As Boolean = False, Optional ByVal isDriveVersionFile As Boolean = False, Optional createdTime As String = "")
    ' Chat Functions
    Function CreateGroupChatKey(ByVal pluginID As String) As String
    ''' <summary>
    ''' The overloads add displayName and then chatSessionID. Here chatSessionID comes before
    ''' displayName, and both are Strings, so positional calls must keep that order.
    ''' </summary>
    Function CreateGroupChatKey(ByVal pluginID As String, ByVal displayName As String) As String
    Function CreateGroupChatKey(ByVal pluginID As String, ByVal chatSessionID As String, ByVal displayName As String) As String
    ''' <summary>
    ''' Returns the new user's Jid. RemovePluginUser takes the same pluginID and key pair.
    ''' </summary>
    Function CreateAndAddPluginUser(ByVal pluginID As String, ByVal key As String, ByVal serverID As Long, ByVal serverUserID As Long, Optional displayName As String = "", Optional userName As String = "") As Jid
    Sub RemovePluginUser(ByVal pluginID As String, ByVal key As String)
    ''' <summary>
    ''' Takes only a remote server ID and no pluginID.
    ''' </summary>
    Sub RemoveAllPluginUsers(ByVal remoteServerID As Long)
    Sub CreateGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal title As String, ByVal subject As String, ByVal icon As Image, Optional ByVal isRSSingleChat As Boolean = False, Optional ByVal serverIP As String = "", Optional ByVal userName As String = "")
    ''' <summary>
    ''' Differs from the previous overload only by the message String after icon, so passing a
    ''' String in the eighth position selects this overload.
    ''' </summary>
    Sub CreateGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal title As String, ByVal subject As String, ByVal icon As Image, ByVal message As String, Optional ByVal isRSSingleChat As Boolean = False, Optional ByVal serverIP As String = "", Optional ByVal userName As String = "")
    ''' <summary>
    ''' rsDest is optional here, but GetGroupChatRootUsers requires it.
    ''' </summary>
    Sub CloseGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, Optional ByVal rsDest As String = "")
    ''' <summary>
    ''' The user passed as serverUserJid is the one left in the chat.
    ''' </summary>
    Sub RemoveGroupChatUsersExceptMe(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverUserJid As Jid)
    Sub SetSubject(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverUserID As Long, ByVal subject As String)
    Function CheckGroupChatExists(ByVal pluginID As String, ByVal groupChatKey As String) As Boolean
    ''' <summary>
    ''' Matches by displayName, with userName as an optional second criterion.
    ''' </summary>
    Function CheckUserExistsInGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal displayName As String, Optional ByVal userName As String = "") As Boolean
    ''' <summary>
    ''' newUserServerUserID defaults to 0 when omitted.
    ''' </summary>
    Sub AddUserInGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, Optional ByVal newUserServerUserID As Long = 0, Optional ByVal rsDest As String = "", Optional ByVal userName As String = "")
    Sub InviteServerUserInGroupChat(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal serverUserID As Long, ByVal inviteeServerUserID As Long)
    ''' <summary>
    ''' Returns the users as a single String, not as a UserInfo array.
    ''' </summary>
    Function GetGroupChatRootUsers(ByVal pluginID As String, ByVal groupChatKey As String, ByVal serverID As Long, ByVal rsDest As String) As String
    Sub ExitInAllGroupChats(ByVal pluginID As String, ByVal serverID As Long, ByVal displayName As String)
    ''' <summary>
    ''' Needs only the key, with no pluginID or server ID.
    ''' </summary>
    Function IsRSSingleChatByGroupChatKey(ByVal groupChatKey As String) As Boolean
    ''' <summary>
    ''' Takes a user Jid and a group Jid instead of IDs and returns nothing.
    ''' </summary>
    Sub RequestGroupChatUsers(ByVal uJid As Jid, ByVal gJId As Jid)
    ' Server User Functions
    Function IsUserOnline(ByVal serverUserID As Long) As Boolean
    ''' <summary>
    ''' The ID is returned as a Long, but both SendFile overloads expect companyID as a String.
    ''' </summary>
    Function GetCompanyID() As Long
    Function GetUserStatus(ByVal serverUserID As Long) As ServerUserStatusType
    Function GetUser(ByVal username As String) As UserInfo
	''' <summary>
	''' The lookups below convert between a username, a Long ID, a Jid and a display name.
	''' </summary>
	Function GetUserByID(ByVal userID As Long) As UserInfo
	Function GetUserID(ByVal username As String) As Long
    Function GetUserJID(ByVal userID As Long) As Jid
    Function GetUserJIDByDisplayName(ByVal name As String) As Jid
	Function GetUserName(ByVal userID As Long) As String
    Function GetUserDisplayname(ByVal serverUserID As Long) As String
    Sub ScreenshotFromClient(ByVal pluginID As String, ByVal users As Long())
    Function GetServerIP() As String
    Function GetApachePort() As Integer
    Sub SaveOfflineFileInfo(ByVal companyID As Long, ByVal toKey As String, oFileInfo As OfflineFileInfo)
    ''' <summary>
    ''' Here userID is a String, unlike the Long IDs used elsewhere.
    ''' </summary>
    Function GetOnlinePath(ByVal companyID As Long, ByVal userID As String) As String
    Function GetOfflinePath() As String
    Function GetTempPath() As String
    ''' <summary>
    ''' With no As clause the result is typed Object, so callers convert it.
    ''' </summary>
    Function IsSaveFile(ByVal companyID As Long)
    Sub DeleteFileInfo(ByVal fullPath As String)
    ''' <summary>
    ''' Takes IDs as Strings and returns a matching UserInfo array.
    ''' </summary>
    Function GetUsers(ByVal userIDs() As String) As UserInfo()
    Function GetUsersByRemoteServerID(ByVal remoteServerID As Long) As UserInfo()
    ''' <summary>
    ''' A partner server's shared users (by their ids there) kept as this server's accounts, with the login name and
    ''' password their sign-in from the partner gives; the partner's accounts not in the lists are dropped.
    ''' </summary>
    Sub SaveRemoteServerUsers(ByVal remoteServerID As Long, ByVal remoteUserIDs As Long(), ByVal loginNames As String(), ByVal displayNames As String(), ByVal passwords As String())
    ''' <summary>
    ''' Checks by access key rather than by remote server ID.
    ''' </summary>
    Function CheckRemoteServerExists(ByVal accessKey As String) As Boolean
    ''' <summary>
    ''' users is a single String, and with no As clause the result is typed Object.
    ''' </summary>
    Function MakeUserProfilePathForSend(ByVal users As String)
End Interface
End Namespace
