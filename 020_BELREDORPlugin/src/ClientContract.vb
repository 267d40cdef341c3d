Namespace BELREDOR.Plugin
''' <summary>Client form of the module contract: the client program loads one per plug-in and calls these.</summary>
Public Interface IModule
    Sub Init(pluginHost As IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "")
    Sub Init(appDataPath As String, omDBPath As String, omLogDBPath As String, emojipath As String, savechatlog As Boolean, savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean)
    Sub Close()
    Sub SignIn()
    Sub SignOff()
    Sub Disconnect()
    Sub Enabled(appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "")
    Sub Disabled()
    Sub DelayExecute()
    Sub MoreDelayExecute()
    Sub LongDelayExecute()
    Sub OnReceived(e As Packet.protocol.Element)
    Function GetTabInfo(key As String, Optional includeUsers As Boolean = False) As PluginTabInfo
    Function GetNotificationCount(key As String, arg As String, ByRef css As String) As Object
    Function GetOtherInfo() As PluginOtherInfo
End Interface

''' <summary>Implemented by the details windows (Details); read by the client program.</summary>
Public Interface IPlugin
    Property Key As String
    Property ImageKey As String
    Property SelectedUserKey As String
    Property TaskbarNotification As Boolean
    Property TabImage As Image
    Property TabImageName As String
    Property PluginName As String
    Property BodyHeight As Integer
    Property CloseMeOnly As Boolean
    Property CreatedDate As Date
    Property IsPopupView As Boolean
    Property Host As IPluginHost
    ''' <summary>The client's data folder, under which the detail form keeps its files.</summary>
    Property RootPath As String
End Interface

''' <summary>Notes sync with the server, over its HTTP API (ApiSyncServer) or over chat messages (SocketSyncServer).</summary>
Public Interface ISyncServer
    Sub ThreadSynchronizeNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional remoteServerID As Long = -1)
    Sub ThreadSynchronizeNormalNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False)
    Sub ThreadSynchronizeShareNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False, Optional remoteServerID As Long = -1)
    Function SynchronizeNotesWithServer(sArg As SyncArg) As Boolean
    Function SynchronizeSharedNotesWithServer(sArg As SyncArg) As SharedNotesResultArg
    Function GetNotesHistory(pluginHost As IPluginHost, pluginID As String, dbPath As String, messageID As String) As NotesHistoryResponse
End Interface

Public Interface IDetailCommon
    Sub SetBGColor()
End Interface

Public Delegate Sub PluginArgDelegate(m As Packet.protocol.client.Message)
Public Delegate Sub PluginReplaceMessageDelegate(matchedMessage As String)

''' <summary>What the client program offers its plug-ins.</summary>
Public Interface IPluginHost
    ' Windows and tabs
    Sub ActivateMain()
    Function GetMainForm() As Form
    Sub ShowMainForm(show As Boolean)
    Function GetMainWindowLocation() As Point
    Function GetMainWindowSize() As Size
    Function GetMainWindowWidth() As Integer
    Function GetListForm() As List
    Sub OpenListForm(className As String)
    Sub ShowDetailForm(frm As Form, Optional isNew As Boolean = False, Optional isBlink As Boolean = False)
    Sub EditDetailScreen(oldKey As String, frm As Form)
    Sub SetDetailActiveWindow(key As String)
    Function GetActiveWindowKey() As String
    Sub SetActiveWindowKey(key As String)
    Sub CloseTab(key As String, Optional closeMeOnly As Boolean = False)
    Sub DirectCloseTab(key As String)
    Sub ClosedMeOnly(key As String)
    Sub ChangeTabTitle(oldKey As String, title As String, newKey As String, frm As Form)
    Sub ChangeTabImage(key As String, img As Image)
    Sub MoveToNextTab(Optional key As String = "")
    Sub ResetMoveTabNotification()
    Function IsActivePluginInDetail(key As String) As Boolean
    Function IsActivePluginWindow(handle As IntPtr) As Boolean
    Function IsActiveDirectPluginWindow(handle As IntPtr) As Boolean
    Sub FlashWindow(handle As IntPtr)
    Sub FlashWindowHandle()
    Sub StopFlashWindow(handle As IntPtr)
    Sub SetSystemTrayIcon(icon As Object)
    Sub SetAlertIcon(pluginName As String, isAlert As Boolean, isSelected As Boolean, isDark As Boolean, isBlink As Boolean)
    Sub RemoveAlertIcon(pluginName As String, isSelected As Boolean)
    Sub AlertNewPluginMessage(key As String, pluginName As String)
    Sub ShowSearchBox(key As String)
    Sub HideSearchBox()
    Sub ShowSettings()
    Sub ShowUserList()
    Sub ShowPluginInformation()
    Sub ChangeDeskListTab()
    Sub ChangeDriveListTab()
    Sub ChangeMailListTab()
    Sub ChangeNotesListTab()
    Sub ChangeReminderListTab()
    Sub ChangeReportListTab()
    Sub ChangeTaskListTab()
    Sub ChangeWallListTab()
    Sub SetCalendarMonthView(isMonthView As Boolean)
    Sub SetTaskBoardView(isBoardView As Boolean)
    ' Open windows of each plug-in, by key
    ReadOnly Property NotesCollection As Hashtable
    ReadOnly Property MailCollection As Hashtable
    ReadOnly Property AnnouncementCollection As Hashtable
    ReadOnly Property ReminderCollection As Hashtable
    ReadOnly Property MeetingCollection As Hashtable
    ReadOnly Property DeskCollection As Hashtable
    ReadOnly Property TaskCollection As Hashtable
    ' Chats
    Sub OpenChatForm(key As String, msg As String, send As Boolean, chatType As String, fileName As String, modifiedDate As Date)
    Sub OpenChatWindow(key As String)
    Sub OpenGroupchatForm(moduleType As String, groupChatKey As String, title As String, subject As String, users As String, Optional remoteServerID As Long = 0)
    Function GetGroupChatForm(groupChatKey As String) As Object
    Function IsGroupChatFormExsits(groupChatKey As String) As Boolean
    Sub ShowChatForm(userKeys As String, msg As String)
    Sub ShowGroupChatForm(users As Object, msg As String)
    Sub AddUsersToGroupChat(groupChatKey As String, users As String)
    Sub RemoveUserFromGroupChat(groupChatKey As String, userName As String)
    Sub UpdateInPluginGroupChat(groupChatKey As String, attribute As String, value As String, arg As String)
    Sub ShowReplyMessage(userID As Long, messageID As String, msg As String, receivedDate As Object)
    Sub SendMessageToMyPlugin(pluginName As String, msg As Object)
    Sub SendMessage(messages As Object)
    Sub PluginBeignInvoke(invokeKey As String)
    Sub AddPluginReplaceMessage(key As String, pattern As String, callback As PluginReplaceMessageDelegate)
    Sub RemovePluginReplaceMessage(key As String)
    Sub RequestDeniedUser(userID As String, callback As PluginArgDelegate, Optional approverID As String = "")
    Function GetNewRecentUserKeys() As String()
    ' Mail, announcements, notes, reminders
    Sub Saveofflinemsg(ParamArray args As Object())
    Sub AddAnnouncementToRecentGrid(messageID As String, isRead As Boolean)
    Sub ChangeUnreadMailCount()
    Sub ShowNewMailAlert(messageID As String)
    Sub ShowNewNotesAlert(key As String, title As String, lastModifiedBy As String)
    Sub ShowReminderNotification(key As String, msg As String)
    Sub AutoPlayAnnouncement(isAutoPlay As Boolean)
    Function GetAutoPlayAnnouncement() As Boolean
    Sub GroupAnnouncement(isGroup As Boolean)
    Function GetGroupAnnouncement() As Boolean
    Sub AddTaskStatusList(statuses As TaskStatusInfo())
    Function GetTaskStatusList() As TaskStatusInfo()
    ' Server and connection
    Function GetServerIpPort() As String
    Function GetServerIpOnly() As String
    Function GetFilePort() As Integer
    Function GetSessionID() As String
    Function IsAuthenticated() As Boolean
    Function IsPeerClient() As Boolean
    Function GetServerDisconnect() As Boolean
    Function IsLatestServer(major As Integer, minor As Integer, build As Integer) As Boolean
    Function IsAbove1_9_17Server() As Boolean
    Function IsAbove1_9_33Server() As Boolean
    Sub ReConnect(pluginID As String)
    ' Settings of the signed-in user and the company
    Function GetDefaultView() As Boolean
    Function GetSingleWindowView() As Boolean
    Function GetCompactChatView() As Boolean
    Function GetSpellCheck() As Boolean
    Function GetSortType() As Integer
    Function GetFilterUsersList() As String
    Function GetCurrentUserRole() As String
    Function GetLeftPanelBgColor() As Color
    Function GetMobileStatusImagePlugin() As Image
    Function GetUsersPhoto(userKey As String, name As String) As Image
    Function GetUsers() As Object
    Function GetEmbedImageToSourcePath(imageName As String, fileName As String) As String
    Function GetEmbedImageToSourcePath(lightImageName As String, darkImageName As String, lightFileName As String, darkFileName As String) As String
    Function GetExtensionImgUrl(fileName As String) As String
    Function GetValueFromRegistry(section As String, key As String, defaultValue As String) As String
    Sub SetValueToRegistry(section As String, key As String, value As String)
    Function ConvertTextLanguage(str As String) As String
    Function ConvertEnglishTextLanguage(str As String) As String
    Function LanguageCount() As Integer
    Function IsAmAdmin() As Boolean
    Function IsAmManager() As Boolean
    Function IsAmManagerForAll() As Boolean
    Function IsAmNewUser() As Boolean
    Function IsCloseInactiveChat() As Boolean
    Function IsCloseInactiveChatMin() As Integer
    Function IsConvertToNetworkPath() As Boolean
    Function IsCreateGroupchatEnabled() As Boolean
    Function IsDisallowPaste() As Boolean
    Function IsDisplayMobileStatusOnline() As Boolean
    Function IsFileBlock() As Boolean
    Function IsHideCalendarMonthViewDisplay() As Boolean
    Function IsMailEnabled() As Boolean
    Function IsMaxUsers() As Boolean
    Function IsOboEnabled() As Boolean
    Function IsRightSidePluginEnabled() As Boolean
    Function IsSaveFileOnServer() As Boolean
    Function IsTaskEnabled() As Boolean
    Function IsWorkflowEnabled() As Boolean
    Function ShowDepartments() As Boolean
End Interface

''' <summary>What a module tells the client program about one of its chat tabs.</summary>
Public Class PluginTabInfo
    Public Property ChatTabName As String
    Public Property ChatHeader As String
    Public Property ChatSubject As String
    Public Property CreatedBy As Long
    Public Property Assignee As Long
    Public Property AssigneeName As String
    Public Property RemoteServerID As Long
    Public Property Users As String
    Public Property TaskStatus As String
    Public Property TaskColor As String
End Class

Public Class PluginOtherInfo
    Public Property Information As Boolean
End Class

Public Class TaskStatusInfo
    Public Property TaskStatusId As Long
    Public Property TaskStatusName As String
    Public Property BgColor As String
    Public Property TextColor As String
    Public Property SystemDefined As String
End Class

Public Enum PluginConnectionState
    Connected
    Disconnected
    ConnectionFailed
    AuthenticatedFailed
    InvalidToken
    SignIn
    SignInFailed
    SignOut
End Enum
End Namespace
