' Collects forty-one settings as raw strings. They come either from the parameters of an installer
' run or from a saved state dictionary. The InstallContext constructor reads every setting by key.
' It then parses the installer's own file name so that "server=" and "windows_startup=" values
' embedded there override the matching parameters. The dictionary constructor restores only the
' keys it finds and leaves the rest as Nothing. Both constructors share the key text in the nested
' Keys class, and ContainsValue reports whether any restorable setting ended up with text.
Imports System.Collections.Generic
Imports System.Configuration.Install
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' No property is converted or checked here. Every setting stays the text it arrived as, including
''' those named as intervals, modes or colours.
''' </summary>
Public Class CustomParameters
    ''' <summary>
    ''' Each property is Nothing when its key was absent from the source the object was built from.
    ''' An empty string is treated the same as Nothing by ContainsValue.
    ''' </summary>
    Public Property LinkServer As String
    Public Property ProfilePicture As String
    Public Property FavoritesTab As String
    Public Property RecentTab As String
    Public Property WindowView As String
    Public Property ChatView As String
    Public Property StatusNotification As String
    Public Property OfflineUsersGroup As String
    Public Property SignOutAll As String
    Public Property MinimizeIdle As String
    Public Property HistoryDefault As String
    Public Property NewChatPopup As String
    Public Property NewMessagePopup As String
    Public Property IncludeOfflineUsersGroup As String
    Public Property RDColor As String
    Public Property RDInterval As String
    Public Property RDShareCursor As String
    Public Property RDAllowControl As String
    Public Property SoundLogin As String
    Public Property SoundLogout As String
    Public Property SoundMessage As String
    Public Property SoundRing As String
    Public Property SoundBuzz As String
    Public Property ShowToolbar As String
    Public Property ShowUserPopupMessage As String
    Public Property ConfirmExit As String
    Public Property WindowsStartup As String
    Public Property SpellChecker As String
    Public Property SingleClickChat As String
    Public Property ShowIdle As String
    Public Property IdleInterval As String
    Public Property AutoCopyText As String
    Public Property ConvertNetworkPath As String
    Public Property LeaveGroupChat As String
    Public Property AutoSwitchNewTab As String
    Public Property DuplexMode As String
    Public Property EchoCancellation As String
    Public Property DefaultLanguage As String
    Public Property DarkMode As String
    Public Property KeepSignedIn As String
    ''' <summary>
    ''' Set only by the InstallContext constructor. The dictionary constructor does not restore it,
    ''' and ContainsValue never looks at it.
    ''' </summary>
    Public Property InstallerPath As String

    ''' <summary>
    ''' Key strings shared by both constructors, so a parameter name and a saved-state entry use the
    ''' same text. InstallContext.Parameters is a StringDictionary, which matches keys
    ''' case-insensitively; how the saved-state lookup matches keys depends on the dictionary passed
    ''' in.
    ''' </summary>
    Public Class Keys
        Public Const INSTALLER_PATH As String = "InstallerPath"
        ''' <summary>
        ''' The server setting uses the key "SERVER", not a name built from the property, in both
        ''' the installer parameters and the saved state.
        ''' </summary>
        Public Const LINK_SERVER As String = "SERVER"
        Public Const PROFILE_PICTURE As String = "PROFILE_PICTURE"
        Public Const FAVORITES_TAB As String = "FAVORITES_TAB"
        Public Const RECENT_TAB As String = "RECENT_TAB"
        Public Const WINDOW_VIEW As String = "WINDOW_VIEW"
        Public Const CHAT_VIEW As String = "CHAT_VIEW"
        Public Const STATUS_NOTIFICATION As String = "STATUS_NOTIFICATION"
        Public Const OFFLINE_USERS_GROUP As String = "OFFLINE_USERS_GROUP"
        Public Const SIGN_OUT_ALL As String = "SIGN_OUT_ALL"
        Public Const MINIMIZE_IDLE As String = "MINIMIZE_IDLE"
        Public Const HISTORY_DEFAULT As String = "HISTORY_DEFAULT"
        Public Const NEW_CHAT_POPUP As String = "NEW_CHAT_POPUP"
        Public Const NEW_MESSAGE_POPUP As String = "NEW_MESSAGE_POPUP"
        Public Const INCLUDE_OFFLINE_USERS_GROUP As String = "INCLUDE_OFFLINE_USERS_GROUP"
        Public Const RD_COLOR As String = "RD_COLOR"
        Public Const RD_INTERVAL As String = "RD_INTERVAL"
        Public Const RD_SHARE_CURSOR As String = "RD_SHARE_CURSOR"
        Public Const RD_ALLOW_CONTROL As String = "RD_ALLOW_CONTROL"
        Public Const SOUND_LOGIN As String = "SOUND_LOGIN"
        Public Const SOUND_LOGOUT As String = "SOUND_LOGOUT"
        Public Const SOUND_MESSAGE As String = "SOUND_MESSAGE"
        Public Const SOUND_RING As String = "SOUND_RING"
        Public Const SOUND_BUZZ As String = "SOUND_BUZZ"
        Public Const SHOW_TOOLBAR As String = "SHOW_TOOLBAR"
        Public Const SHOW_USER_POPUP_MESSAGE As String = "SHOW_USER_POPUP_MESSAGE"
        Public Const CONFIRM_EXIT As String = "CONFIRM_EXIT"
        Public Const WINDOWS_STARTUP As String = "WINDOWS_STARTUP"
        Public Const SPELL_CHECKER As String = "SPELL_CHECKER"
        Public Const SINGLE_CLICK_CHAT As String = "SINGLE_CLICK_CHAT"
        Public Const SHOW_IDLE As String = "SHOW_IDLE"
        Public Const IDLE_INTERVAL As String = "IDLE_INTERVAL"
        Public Const AUTO_COPY_TEXT As String = "AUTO_COPY_TEXT"
        Public Const CONVERT_NETWORK_PATH As String = "CONVERT_NETWORK_PATH"
        Public Const LEAVE_GROUPCHAT As String = "LEAVE_GROUPCHAT"
        Public Const AUTO_SWITCH_NEW_TAB As String = "AUTO_SWITCH_NEW_TAB"
        Public Const DUPLEX_MODE As String = "DUPLEX_MODE"
        Public Const ECHO_CANCELLATION As String = "ECHO_CANCELLATION"
        Public Const DEFAULT_LANGUAGE As String = "DEFAULT_LANGUAGE"
        Public Const DARK_MODE As String = "DARK_MODE"

        Public Const KEEP_SIGNED_IN As String = "KEEP_SIGNED_IN"
    End Class

    ''' <summary>
    ''' Precondition: the InstallerPath parameter must be present, because its file name is searched
    ''' with IndexOf straight away.
    ''' </summary>
    Public Sub New(installContext As InstallContext)
        InstallerPath = installContext.Parameters(Keys.INSTALLER_PATH)
        Dim fileName = Path.GetFileName(InstallerPath)
        ' This IndexOf is case-sensitive, unlike the regex used later. A name containing "SERVER="
        ' therefore takes the Else branch, but AssignFileNameArguments still picks the value up
        ' afterwards.
        If fileName.IndexOf("server=") > -1 Then
            LinkServer = fileName.Substring(fileName.IndexOf("server="))
        Else
            ' StringDictionary returns Nothing for an absent key, so a missing parameter leaves
            ' LinkServer Nothing rather than raising.
            LinkServer = installContext.Parameters(Keys.LINK_SERVER)
        End If
        ' Each remaining setting is copied verbatim by its key, with no defaulting, so absent keys
        ' stay Nothing.
        ProfilePicture = installContext.Parameters(Keys.PROFILE_PICTURE)
        FavoritesTab = installContext.Parameters(Keys.FAVORITES_TAB)
        RecentTab = installContext.Parameters(Keys.RECENT_TAB)
        WindowView = installContext.Parameters(Keys.WINDOW_VIEW)
        StatusNotification = installContext.Parameters(Keys.STATUS_NOTIFICATION)
        OfflineUsersGroup = installContext.Parameters(Keys.OFFLINE_USERS_GROUP)
        SignOutAll = installContext.Parameters(Keys.SIGN_OUT_ALL)
        MinimizeIdle = installContext.Parameters(Keys.MINIMIZE_IDLE)
        HistoryDefault = installContext.Parameters(Keys.HISTORY_DEFAULT)
        NewChatPopup = installContext.Parameters(Keys.NEW_CHAT_POPUP)
        NewMessagePopup = installContext.Parameters(Keys.NEW_MESSAGE_POPUP)
        RDColor = installContext.Parameters(Keys.RD_COLOR)
        RDInterval = installContext.Parameters(Keys.RD_INTERVAL)
        RDShareCursor = installContext.Parameters(Keys.RD_SHARE_CURSOR)
        RDAllowControl = installContext.Parameters(Keys.RD_ALLOW_CONTROL)
        SoundLogin = installContext.Parameters(Keys.SOUND_LOGIN)
        SoundLogout = installContext.Parameters(Keys.SOUND_LOGOUT)
        SoundMessage = installContext.Parameters(Keys.SOUND_MESSAGE)
        SoundRing = installContext.Parameters(Keys.SOUND_RING)
        SoundBuzz = installContext.Parameters(Keys.SOUND_BUZZ)
        ShowToolbar = installContext.Parameters(Keys.SHOW_TOOLBAR)
        ShowUserPopupMessage = installContext.Parameters(Keys.SHOW_USER_POPUP_MESSAGE)
        ConfirmExit = installContext.Parameters(Keys.CONFIRM_EXIT)
        WindowsStartup = installContext.Parameters(Keys.WINDOWS_STARTUP)
        SpellChecker = installContext.Parameters(Keys.SPELL_CHECKER)
        SingleClickChat = installContext.Parameters(Keys.SINGLE_CLICK_CHAT)
        ShowIdle = installContext.Parameters(Keys.SHOW_IDLE)
        IdleInterval = installContext.Parameters(Keys.IDLE_INTERVAL)
        AutoCopyText = installContext.Parameters(Keys.AUTO_COPY_TEXT)
        ConvertNetworkPath = installContext.Parameters(Keys.CONVERT_NETWORK_PATH)
        LeaveGroupChat = installContext.Parameters(Keys.LEAVE_GROUPCHAT)
        DuplexMode = installContext.Parameters(Keys.DUPLEX_MODE)
        EchoCancellation = installContext.Parameters(Keys.ECHO_CANCELLATION)
        ChatView = installContext.Parameters(Keys.CHAT_VIEW)
        IncludeOfflineUsersGroup = installContext.Parameters(Keys.INCLUDE_OFFLINE_USERS_GROUP)
        AutoSwitchNewTab = installContext.Parameters(Keys.AUTO_SWITCH_NEW_TAB)
        DefaultLanguage = installContext.Parameters(Keys.DEFAULT_LANGUAGE)
        DarkMode = installContext.Parameters(Keys.DARK_MODE)

        KeepSignedIn = installContext.Parameters(Keys.KEEP_SIGNED_IN)

        ' Must run after all the parameter reads. It overwrites LinkServer and WindowsStartup, so
        ' values embedded in the installer's file name win over the same settings passed as
        ' parameters. Calling it earlier would let the parameters replace them.
        AssignFileNameArguments()

    End Sub


    ''' <summary>
    ''' Rebuilds the settings from a state dictionary. Each key is read only when present, so
    ''' missing entries leave the property Nothing instead of raising. Entries must hold strings or
    ''' Nothing, since DirectCast to String raises InvalidCastException for any other type.
    ''' InstallerPath is not restored, and no file-name parsing happens on this path.
    ''' </summary>
    Public Sub New(savedState As IDictionary)
        If savedState.Contains(Keys.LINK_SERVER) Then LinkServer = DirectCast(savedState(Keys.LINK_SERVER), String)
        If savedState.Contains(Keys.PROFILE_PICTURE) Then ProfilePicture = DirectCast(savedState(Keys.PROFILE_PICTURE), String)
        If savedState.Contains(Keys.FAVORITES_TAB) Then FavoritesTab = DirectCast(savedState(Keys.FAVORITES_TAB), String)
        If savedState.Contains(Keys.RECENT_TAB) Then RecentTab = DirectCast(savedState(Keys.RECENT_TAB), String)
        If savedState.Contains(Keys.WINDOW_VIEW) Then WindowView = DirectCast(savedState(Keys.WINDOW_VIEW), String)
        If savedState.Contains(Keys.STATUS_NOTIFICATION) Then StatusNotification = DirectCast(savedState(Keys.STATUS_NOTIFICATION), String)
        If savedState.Contains(Keys.OFFLINE_USERS_GROUP) Then OfflineUsersGroup = DirectCast(savedState(Keys.OFFLINE_USERS_GROUP), String)
        If savedState.Contains(Keys.SIGN_OUT_ALL) Then SignOutAll = DirectCast(savedState(Keys.SIGN_OUT_ALL), String)
        If savedState.Contains(Keys.MINIMIZE_IDLE) Then MinimizeIdle = DirectCast(savedState(Keys.MINIMIZE_IDLE), String)
        If savedState.Contains(Keys.HISTORY_DEFAULT) Then HistoryDefault = DirectCast(savedState(Keys.HISTORY_DEFAULT), String)
        If savedState.Contains(Keys.NEW_CHAT_POPUP) Then NewChatPopup = DirectCast(savedState(Keys.NEW_CHAT_POPUP), String)
        If savedState.Contains(Keys.NEW_MESSAGE_POPUP) Then NewMessagePopup = DirectCast(savedState(Keys.NEW_MESSAGE_POPUP), String)
        If savedState.Contains(Keys.RD_COLOR) Then RDColor = DirectCast(savedState(Keys.RD_COLOR), String)
        If savedState.Contains(Keys.RD_INTERVAL) Then RDInterval = DirectCast(savedState(Keys.RD_INTERVAL), String)
        If savedState.Contains(Keys.RD_SHARE_CURSOR) Then RDShareCursor = DirectCast(savedState(Keys.RD_SHARE_CURSOR), String)
        If savedState.Contains(Keys.RD_ALLOW_CONTROL) Then RDAllowControl = DirectCast(savedState(Keys.RD_ALLOW_CONTROL), String)
        If savedState.Contains(Keys.SOUND_LOGIN) Then SoundLogin = DirectCast(savedState(Keys.SOUND_LOGIN), String)
        If savedState.Contains(Keys.SOUND_LOGOUT) Then SoundLogout = DirectCast(savedState(Keys.SOUND_LOGOUT), String)
        If savedState.Contains(Keys.SOUND_MESSAGE) Then SoundMessage = DirectCast(savedState(Keys.SOUND_MESSAGE), String)
        If savedState.Contains(Keys.SOUND_RING) Then SoundRing = DirectCast(savedState(Keys.SOUND_RING), String)
        If savedState.Contains(Keys.SOUND_BUZZ) Then SoundBuzz = DirectCast(savedState(Keys.SOUND_BUZZ), String)
        If savedState.Contains(Keys.SHOW_TOOLBAR) Then ShowToolbar = DirectCast(savedState(Keys.SHOW_TOOLBAR), String)
        If savedState.Contains(Keys.SHOW_USER_POPUP_MESSAGE) Then ShowUserPopupMessage = DirectCast(savedState(Keys.SHOW_USER_POPUP_MESSAGE), String)
        If savedState.Contains(Keys.CONFIRM_EXIT) Then ConfirmExit = DirectCast(savedState(Keys.CONFIRM_EXIT), String)
        If savedState.Contains(Keys.WINDOWS_STARTUP) Then WindowsStartup = DirectCast(savedState(Keys.WINDOWS_STARTUP), String)
        If savedState.Contains(Keys.SPELL_CHECKER) Then SpellChecker = DirectCast(savedState(Keys.SPELL_CHECKER), String)
        If savedState.Contains(Keys.SINGLE_CLICK_CHAT) Then SingleClickChat = DirectCast(savedState(Keys.SINGLE_CLICK_CHAT), String)
        If savedState.Contains(Keys.SHOW_IDLE) Then ShowIdle = DirectCast(savedState(Keys.SHOW_IDLE), String)
        If savedState.Contains(Keys.IDLE_INTERVAL) Then IdleInterval = DirectCast(savedState(Keys.IDLE_INTERVAL), String)
        If savedState.Contains(Keys.AUTO_COPY_TEXT) Then AutoCopyText = DirectCast(savedState(Keys.AUTO_COPY_TEXT), String)
        If savedState.Contains(Keys.CONVERT_NETWORK_PATH) Then ConvertNetworkPath = DirectCast(savedState(Keys.CONVERT_NETWORK_PATH), String)
        If savedState.Contains(Keys.LEAVE_GROUPCHAT) Then LeaveGroupChat = DirectCast(savedState(Keys.LEAVE_GROUPCHAT), String)
        If savedState.Contains(Keys.DUPLEX_MODE) Then DuplexMode = DirectCast(savedState(Keys.DUPLEX_MODE), String)
        If savedState.Contains(Keys.ECHO_CANCELLATION) Then EchoCancellation = DirectCast(savedState(Keys.ECHO_CANCELLATION), String)
        If savedState.Contains(Keys.CHAT_VIEW) Then ChatView = DirectCast(savedState(Keys.CHAT_VIEW), String)
        If savedState.Contains(Keys.INCLUDE_OFFLINE_USERS_GROUP) Then IncludeOfflineUsersGroup = DirectCast(savedState(Keys.INCLUDE_OFFLINE_USERS_GROUP), String)
        If savedState.Contains(Keys.AUTO_SWITCH_NEW_TAB) Then AutoSwitchNewTab = DirectCast(savedState(Keys.AUTO_SWITCH_NEW_TAB), String)
        If savedState.Contains(Keys.DEFAULT_LANGUAGE) Then DefaultLanguage = DirectCast(savedState(Keys.DEFAULT_LANGUAGE), String)
        If savedState.Contains(Keys.DARK_MODE) Then DarkMode = DirectCast(savedState(Keys.DARK_MODE), String)

        If savedState.Contains(Keys.KEEP_SIGNED_IN) Then KeepSignedIn = DirectCast(savedState(Keys.KEEP_SIGNED_IN), String)

    End Sub
    ''' <summary>
    ''' True when at least one of the forty properties other than InstallerPath holds a non-empty
    ''' string. The AndAlso chain is true only if all thirty-nine settings it names are empty.
    ''' Negating it and OR-ing in the KeepSignedIn test adds the fortieth. Whitespace counts as a
    ''' value, because IsNullOrEmpty is used rather than IsNullOrWhiteSpace. For example, an object
    ''' where only KeepSignedIn is "1" returns True, while one built from an empty dictionary
    ''' returns False.
    ''' </summary>
    Public Function ContainsValue() As Boolean
        Return Not (String.IsNullOrEmpty(LinkServer) AndAlso
        String.IsNullOrEmpty(ProfilePicture) AndAlso
        String.IsNullOrEmpty(FavoritesTab) AndAlso
        String.IsNullOrEmpty(RecentTab) AndAlso
        String.IsNullOrEmpty(WindowView) AndAlso
        String.IsNullOrEmpty(StatusNotification) AndAlso
        String.IsNullOrEmpty(OfflineUsersGroup) AndAlso
        String.IsNullOrEmpty(SignOutAll) AndAlso
        String.IsNullOrEmpty(MinimizeIdle) AndAlso
        String.IsNullOrEmpty(HistoryDefault) AndAlso
        String.IsNullOrEmpty(NewChatPopup) AndAlso
        String.IsNullOrEmpty(NewMessagePopup) AndAlso
        String.IsNullOrEmpty(RDColor) AndAlso
        String.IsNullOrEmpty(RDInterval) AndAlso
        String.IsNullOrEmpty(RDShareCursor) AndAlso
        String.IsNullOrEmpty(RDAllowControl) AndAlso
        String.IsNullOrEmpty(SoundLogin) AndAlso
        String.IsNullOrEmpty(SoundLogout) AndAlso
        String.IsNullOrEmpty(SoundMessage) AndAlso
        String.IsNullOrEmpty(SoundRing) AndAlso
        String.IsNullOrEmpty(SoundBuzz) AndAlso
        String.IsNullOrEmpty(ShowToolbar) AndAlso
        String.IsNullOrEmpty(ShowUserPopupMessage) AndAlso
        String.IsNullOrEmpty(ConfirmExit) AndAlso
        String.IsNullOrEmpty(WindowsStartup) AndAlso
        String.IsNullOrEmpty(SpellChecker) AndAlso
        String.IsNullOrEmpty(SingleClickChat) AndAlso
        String.IsNullOrEmpty(ShowIdle) AndAlso
        String.IsNullOrEmpty(IdleInterval) AndAlso
        String.IsNullOrEmpty(AutoCopyText) AndAlso
        String.IsNullOrEmpty(ConvertNetworkPath) AndAlso
        String.IsNullOrEmpty(LeaveGroupChat) AndAlso
        String.IsNullOrEmpty(DuplexMode) AndAlso
        String.IsNullOrEmpty(EchoCancellation) AndAlso
        String.IsNullOrEmpty(ChatView) AndAlso
        String.IsNullOrEmpty(IncludeOfflineUsersGroup) AndAlso
        String.IsNullOrEmpty(AutoSwitchNewTab) AndAlso
        String.IsNullOrEmpty(DefaultLanguage) AndAlso
        String.IsNullOrEmpty(DarkMode)) OrElse Not String.IsNullOrEmpty(KeepSignedIn)
    End Function

    ''' <summary>
    ''' Pulls "server=" and "windows_startup=" values out of the installer's file name and overrides
    ''' LinkServer and WindowsStartup with them. It relies on InstallerPath having been set first by
    ''' the constructor.
    ''' </summary>
    Private Sub AssignFileNameArguments()
        ' Keys match case-insensitively and may be followed by spaces. Each value runs up to the
        ' next whitespace, so settings in the name must be separated by spaces. For example, in
        ' "Setup server=a_windows_startup=1" the server value becomes "a_windows_startup=1" and no
        ' windows_startup match occurs.
        Dim regex As Regex = New Regex("server=\s*(?<server>[^\s]*)\s*|windows_startup=\s*(?<windows_startup>[^\s]*)\s*", RegexOptions.IgnoreCase)
        Dim matches As MatchCollection = regex.Matches(Path.GetFileNameWithoutExtension(InstallerPath))
        ' Each match fills only one of the two named groups. The group of the other alternative
        ' has an empty Value, which the IsNullOrEmpty checks skip. When a key appears more than
        ' once, the last non-empty value wins.
        For Each m As Match In matches
            If Not String.IsNullOrEmpty(m.Groups("server").Value) Then LinkServer = m.Groups("server").Value
            ' A match with no value, such as "windows_startup=" at the very end of the name,
            ' leaves the value read from the parameters in place.
            If Not String.IsNullOrEmpty(m.Groups("windows_startup").Value) Then WindowsStartup = m.Groups("windows_startup").Value
        Next
    End Sub
End Class
