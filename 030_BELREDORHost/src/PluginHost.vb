Imports System.Reflection
Imports System.Threading
Imports BELREDOR.Client
Imports BELREDOR.User

''' <summary>
''' The client program as its plug-ins and 010's UserServices see it: it owns 017's connection, loads the client
''' plug-ins named by 020's constants, hands them what the server sends, and keeps the user directory from the roster.
''' </summary>
Public Class PluginHost
    Implements Packet.IPluginHost, IUserHost

    ''' <summary>A plug-in found by 020's constants: its module and the classes of its windows.</summary>
    Public Class LoadedPlugin
        ''' <summary>The PluginNames values the plug-in calls itself by (SendMessageToMyPlugin, SetAlertIcon).</summary>
        Public Names As String()
        Public [Module] As Plugin.IModule
        Public [Assembly] As Assembly
        Public ListClassName As String
        Public DetailClassName As String
        Public ListForm As Plugin.List
        Public Notifications As Integer
        Public ReadOnly Property Name As String
            Get
                Return Names(0)
            End Get
        End Property
    End Class

    Public WithEvents Client As New XMPPClient
    Public ReadOnly Plugins As New List(Of LoadedPlugin)
    Public MainForm As Form
    Public CurrentUser As UserInfo
    ''' <summary>Raised when a plug-in's list form is to be shown in the main window.</summary>
    Public Event ListFormShown(p As LoadedPlugin)
    Public Event NotificationChanged(p As LoadedPlugin)
    Public Event UsersChanged()

    Private ReadOnly _users As New List(Of UserInfo)
    Private ReadOnly _signInDone As New ManualResetEvent(False)
    Private _signInError As String
    Private _signedIn As Boolean
    Private _secondsSignedIn As Integer
    Private ReadOnly _details As New Dictionary(Of String, Form)
    Private _activeKey As String
    Private _taskStatuses As Plugin.TaskStatusInfo()
    Private ReadOnly _replaceMessages As New Dictionary(Of String, KeyValuePair(Of String, Plugin.PluginReplaceMessageDelegate))
    Private ReadOnly _notes As New Hashtable, _mails As New Hashtable, _announcements As New Hashtable, _reminders As New Hashtable
    Private ReadOnly _meetings As New Hashtable, _desks As New Hashtable, _tasks As New Hashtable

    Public Sub New()
        UserServices.Init(Me)
    End Sub

#Region "Loading"
    Private Shared Function ConstantsOf(t As Type) As IEnumerable(Of FieldInfo)
        Return t.GetFields(BindingFlags.Public Or BindingFlags.Static).Where(Function(f) f.IsLiteral)
    End Function

    ''' <summary>The constant of t naming a class directly in the assembly's namespace.</summary>
    Private Shared Function ClassOf(t As Type, asmName As String) As FieldInfo
        Return ConstantsOf(t).FirstOrDefault(Function(f) CStr(f.GetValue(Nothing)).StartsWith(asmName & ".") AndAlso
                                               CStr(f.GetValue(Nothing)).IndexOf("."c, asmName.Length + 1) < 0)
    End Function

    ''' <summary>PluginNames by field name; its values drop the OUTPUT_ some field names carry.</summary>
    Private Shared Function PluginNameOf(field As String) As String
        Dim f = If(GetType(Plugin.PluginNames).GetField(field), GetType(Plugin.PluginNames).GetField("OUTPUT_" & field))
        Return If(f Is Nothing, field, CStr(f.GetValue(Nothing)))
    End Function

    ''' <summary>
    ''' Loads each &lt;PluginAssemblyName&gt;.dll found in folder. Its module is the PluginModuleClassNames class in
    ''' the assembly's namespace, else the assembly's IModule class (Notes and Leave have no constant); each is
    ''' created and Init with this host and the user's folders.
    ''' </summary>
    Public Sub LoadPlugins(folder As String)
        For Each asmField In ConstantsOf(GetType(Plugin.PluginAssemblyName))
            Dim asmName = CStr(asmField.GetValue(Nothing))
            Dim file = IO.Path.Combine(folder, asmName & ".dll")
            If Not IO.File.Exists(file) Then Continue For
            Try
                Dim asm = Assembly.LoadFrom(file)
                Dim moduleField = ClassOf(GetType(Plugin.PluginModuleClassNames), asmName)
                Dim moduleType = If(moduleField IsNot Nothing, asm.GetType(CStr(moduleField.GetValue(Nothing))),
                                    asm.GetTypes().FirstOrDefault(Function(x) GetType(Plugin.IModule).IsAssignableFrom(x) AndAlso Not x.IsAbstract))
                If moduleType Is Nothing Then Continue For
                Dim listField = ClassOf(GetType(Plugin.PluginListClassNames), asmName)
                Dim detailField = ClassOf(GetType(Plugin.PluginDetailClassNames), asmName)
                AddPlugin(New LoadedPlugin With {
                    .Names = {If(moduleField, asmField).Name, asmField.Name}.Select(AddressOf PluginNameOf).Distinct().ToArray(),
                    .Module = CType(Activator.CreateInstance(moduleType), Plugin.IModule), .Assembly = asm,
                    .ListClassName = If(listField Is Nothing, Nothing, CStr(listField.GetValue(Nothing))),
                    .DetailClassName = If(detailField Is Nothing, Nothing, CStr(detailField.GetValue(Nothing)))})
            Catch ex As Exception
                Plugin.DebugLog.Write("Loading " & file, ex)
            End Try
        Next
    End Sub

    Public Sub AddPlugin(p As LoadedPlugin)
        Dim appData = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Constants.PRODUCT_FOLDER_NAME)
        IO.Directory.CreateDirectory(IO.Path.Combine(appData, "Temp"))
        p.Module.Init(Me, p.Module.GetType().FullName)
        p.Module.Init(appData, IO.Path.Combine(appData, "om.db"), IO.Path.Combine(appData, "omlog.db"), IO.Path.Combine(appData, "emoji"),
                      True, True, IO.Path.Combine(appData, "Temp"), True)
        Plugins.Add(p)
    End Sub

    Private Function FindPlugin(name As String) As LoadedPlugin
        Return Plugins.FirstOrDefault(Function(p) p.Names.Contains(name) OrElse p.ListClassName = name)
    End Function
#End Region

#Region "Sign-in and what the server sends"
    ''' <summary>
    ''' Connects through 017 and signs in. Returns Nothing once signed in (the plug-ins then SignIn), else 017's
    ''' report: the failed connection's socket error or the server's SASL failure.
    ''' </summary>
    Public Function SignIn(server As String, port As Integer, userName As String, password As String) As String
        ' A refused attempt's connection is still open: it ends first, so its late Disconnected is not this attempt's status.
        If Client.XmppConnectionState <> ConnectionState.Disconnected AndAlso Client.XmppConnectionState <> ConnectionState.ConnectionFailed Then
            _signInDone.Reset()
            Client.CloseConnection()
            _signInDone.WaitOne(TimeSpan.FromSeconds(5))
        End If
        _signInError = Nothing
        _signInDone.Reset()
        Client.ServerIPs = server & ":" & port
        Client.Username = userName
        Client.Password = password
        Client.Connect()
        If Not _signInDone.WaitOne(TimeSpan.FromSeconds(90)) Then _signInError = ConnectionState.ConnectionFailed.ToString()
        If _signInError IsNot Nothing Then Return _signInError
        For Each p In Plugins
            ' The plug-ins the client loads are the ones it runs: each is enabled (its server settings as their defaults), then signed in.
            p.Module.Enabled(AppDataPath)
            p.Module.SignIn()
        Next
        UserServices.RaiseEvent_OnSignIn()
        Return Nothing
    End Function

    ''' <summary>At sign-out or exit: the plug-ins sign off (if signed in) and close, then the connection ends.</summary>
    Public Sub SignOff()
        For Each p In Plugins
            If _signedIn Then p.Module.SignOff()
            p.Module.Close()
        Next
        _signedIn = False
        Client.Close()
        Client.CloseConnection()
    End Sub

    Private Sub Client_OnLogin(sender As Object) Handles Client.OnLogin
        _secondsSignedIn = 0
        ' 018 File gets the connection (its relay is the server's stream host) and the folders the plug-ins get;
        ' this client runs no file listener of its own. The server is the current one (see IsLatestServer).
        Dim appData = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Constants.PRODUCT_FOLDER_NAME)
        Dim fileSettings As New BELREDOR.File.Settings(Client, Nothing, 0, appData, IO.Path.Combine(appData, "om.db"), IO.Path.Combine(appData, "omlog.db"),
                                                       IO.Path.Combine(appData, "Temp"), New Version(2, 0, 70), appData)
        ' 006 (calls and remote desktop) gets this host, the OM database and the temp folder.
        RD.RemoteDesktopSettings.Init(Me, IO.Path.Combine(appData, "om.db"), IO.Path.Combine(appData, "Temp"))
        _signedIn = True
        _signInDone.Set()
    End Sub

    Private Sub Client_OnAuthError(sender As Object, e As Element) Handles Client.OnAuthError
        Dim sf = TryCast(e, protocol.stream.SASLFailure)
        If _signInError Is Nothing Then _signInError = If(sf Is Nothing, e.ToString(), (sf.Condition.ToString() & " " & sf.Value).Trim())
        _signInDone.Set()
    End Sub

    Private Sub Client_ServerStatusChange(sender As Object, s As ConnectionState, details As String) Handles Client.ServerStatusChange
        Select Case s
            Case ConnectionState.Authenticated
                ' The server's sign-in details: "^"-separated, field 1 the user id, 4 the display name.
                Dim d = details.Split("^"c)
                CurrentUser = New UserInfo With {.Name = Client.Username, .Key = Client.Username, .DisplayName = Client.Username}
                If d.Length > 4 Then
                    CurrentUser.UserId = CLng(Val(d(1)))
                    CurrentUser.DisplayName = d(4)
                End If
            Case ConnectionState.Binded
                CurrentUser.JKey = New Jid(details)
                CurrentUser.Key = CurrentUser.JKey.User
            Case ConnectionState.ConnectionFailed, ConnectionState.Disconnected
                If Not _signedIn Then
                    If _signInError Is Nothing Then _signInError = (s.ToString() & " " & details).Trim()
                    _signInDone.Set()
                Else
                    _signedIn = False
                    OnUiThread(Sub() Plugins.ForEach(Sub(p) p.Module.Disconnect()))
                End If
        End Select
    End Sub

    ''' <summary>Each second: the plug-ins' shared timer, and their delayed work 5 s, 30 s and 2 min after sign-in.</summary>
    Public Sub OnSecond()
        Plugin.PluginServices.RaiseEvent_OnToDoTimer()
        If Not _signedIn Then Return
        _secondsSignedIn += 1
        For Each p In Plugins
            Select Case _secondsSignedIn
                Case 5 : p.Module.DelayExecute()
                Case 30 : p.Module.MoreDelayExecute()
                Case 120 : p.Module.LongDelayExecute()
            End Select
        Next
    End Sub

    Private Sub OnUiThread(a As Action)
        If MainForm IsNot Nothing AndAlso MainForm.IsHandleCreated Then MainForm.BeginInvoke(a) Else a()
    End Sub

    ''' <summary>Hands an element received after sign-in to each plug-in's module.</summary>
    Public Sub HandToPlugins(e As Element)
        OnUiThread(Sub()
                       For Each p In Plugins
                           Try
                               p.Module.OnReceived(e)
                           Catch ex As Exception
                               Plugin.DebugLog.Write(p.Name, ex)
                           End Try
                       Next
                   End Sub)
    End Sub

    ''' <summary>Messages and IQs (but the roster and file offers) go to the plug-ins; taken before 017 handles them, so the
    ''' reply that completes the sign-in is not among them.</summary>
    Private Sub Client_StreamElement(sender As Object, e As Node) Handles Client.StreamElement
        If Not _signedIn Then Return
        Dim iq = TryCast(e, protocol.client.IQ)
        If TypeOf e Is protocol.client.Message OrElse (iq IsNot Nothing AndAlso Not TypeOf iq.Query Is protocol.iq.Roster AndAlso Not IsFileOffer(iq)) Then HandToPlugins(CType(e, Element))
    End Sub

    ''' <summary>A file offer (SI) gets 018's receiving transfer; the transfer hands a plug-in's download on to the plug-ins
    ''' once it is kept by its hash.</summary>
    Private Sub Client_OnIq(sender As Object, iq As protocol.client.IQ) Handles Client.OnIq
        If _signedIn AndAlso IsFileOffer(iq) Then Call New BELREDOR.File.FileTransfer().Init(iq, Nothing, AddressOf HandToPlugins, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Shared Function IsFileOffer(iq As protocol.client.IQ) As Boolean
        Return iq.Type = protocol.client.IqType.set AndAlso iq.SelectSingleElement(GetType(protocol.advanced.SI)) IsNot Nothing
    End Function

    ''' <summary>The user directory: each roster item is a user keyed by its JID's user part (the user id or key).</summary>
    Private Sub Client_OnRoster(sender As Object, iq As protocol.client.IQ) Handles Client.OnRoster
        Dim roster = TryCast(iq.Query, protocol.iq.Roster)
        If roster Is Nothing Then Return
        SyncLock _users
            For Each item In roster.GetRoster()
                Dim key = item.Jid.User
                _users.RemoveAll(Function(u) u.Key = key)
                Dim id As Long
                Long.TryParse(key, id)
                _users.Add(New UserInfo With {.Key = key, .JKey = item.Jid, .UserId = id, .Id = id, .Name = item.Name,
                           .DisplayName = item.Name, .Groupname = item.GetGroups().FirstOrDefault(), .UserStatus = UserStatus.Offline})
            Next
        End SyncLock
        RaiseEvent UsersChanged()
    End Sub

    Private Sub SendElement(e As Element)
        Client.Send(e)
    End Sub
#End Region

#Region "Windows"
    Public Sub ActivateMain() Implements Plugin.IPluginHost.ActivateMain
        MainForm?.Activate()
    End Sub
    Public Function GetMainForm() As Form Implements Plugin.IPluginHost.GetMainForm
        Return MainForm
    End Function
    Public Sub ShowMainForm(show As Boolean) Implements Plugin.IPluginHost.ShowMainForm
        MainForm.Visible = show
    End Sub
    Public Function GetMainWindowLocation() As Point Implements Plugin.IPluginHost.GetMainWindowLocation
        Return MainForm.Location
    End Function
    Public Function GetMainWindowSize() As Size Implements Plugin.IPluginHost.GetMainWindowSize
        Return MainForm.Size
    End Function
    Public Function GetMainWindowWidth() As Integer Implements Plugin.IPluginHost.GetMainWindowWidth
        Return MainForm.Width
    End Function

    ''' <summary>The client's data folder: the plug-ins' databases, files and temporary files live under it.</summary>
    Public Shared ReadOnly AppDataPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Constants.PRODUCT_FOLDER_NAME)

    ''' <summary>The list form of the plug-in shown last.</summary>
    Public Property ActiveList As LoadedPlugin
    Public Function GetListForm() As Plugin.List Implements Plugin.IPluginHost.GetListForm
        Return ActiveList?.ListForm
    End Function

    ''' <summary>Creates the plug-in's list form once, with this host, and has the main window show it.</summary>
    Public Sub OpenListForm(className As String) Implements Plugin.IPluginHost.OpenListForm
        Dim p = FindPlugin(className)
        If p Is Nothing OrElse p.ListClassName Is Nothing Then Return
        If p.ListForm Is Nothing OrElse p.ListForm.IsDisposed Then
            p.ListForm = CType(p.Assembly.CreateInstance(p.ListClassName), Plugin.List)
            CType(p.ListForm, Packet.IPlugin).Host = Me
            CType(p.ListForm, Packet.IPlugin).RootPath = AppDataPath
            RaiseInitiate(p.ListForm)
        End If
        ActiveList = p
        RaiseEvent ListFormShown(p)
    End Sub

    ''' <summary>List and Details raise Initiate (the form's start once its host is set) through RaiseEvent_Initiate.</summary>
    Private Shared Sub RaiseInitiate(frm As Object)
        Try
            frm.RaiseEvent_Initiate()
        Catch ex As MissingMemberException
        End Try
    End Sub

    ''' <summary>Shows a plug-in's detail window on its own, with this host, and keeps it by its key.</summary>
    Public Sub ShowDetailForm(frm As Form, Optional isNew As Boolean = False, Optional isBlink As Boolean = False) Implements Plugin.IPluginHost.ShowDetailForm
        Dim d = TryCast(frm, Plugin.IPlugin)
        If d IsNot Nothing Then
            d.Host = Me
            d.RootPath = AppDataPath
            If d.Key IsNot Nothing Then _details(d.Key) = frm
            RaiseInitiate(frm)
        End If
        frm.Show()
        frm.Activate()
    End Sub
    Public Sub EditDetailScreen(oldKey As String, frm As Form) Implements Plugin.IPluginHost.EditDetailScreen
        _details.Remove(oldKey)
        Dim d = TryCast(frm, Plugin.IPlugin)
        If d IsNot Nothing AndAlso d.Key IsNot Nothing Then _details(d.Key) = frm
    End Sub
    Public Sub SetDetailActiveWindow(key As String) Implements Plugin.IPluginHost.SetDetailActiveWindow
        If _details.ContainsKey(key) Then _details(key).Activate()
    End Sub
    Public Function GetActiveWindowKey() As String Implements Plugin.IPluginHost.GetActiveWindowKey
        Dim d = TryCast(Form.ActiveForm, Plugin.IPlugin)
        Return If(d IsNot Nothing, d.Key, _activeKey)
    End Function
    Public Sub SetActiveWindowKey(key As String) Implements Plugin.IPluginHost.SetActiveWindowKey
        _activeKey = key
    End Sub
    Public Sub CloseTab(key As String, Optional closeMeOnly As Boolean = False) Implements Plugin.IPluginHost.CloseTab
        DirectCloseTab(key)
    End Sub
    Public Sub DirectCloseTab(key As String) Implements Plugin.IPluginHost.DirectCloseTab
        Dim frm As Form = Nothing
        If _details.TryGetValue(key, frm) Then
            _details.Remove(key)
            frm.Close()
        End If
    End Sub
    Public Sub ClosedMeOnly(key As String) Implements Plugin.IPluginHost.ClosedMeOnly
        DirectCloseTab(key)
    End Sub
    Public Sub ChangeTabTitle(oldKey As String, title As String, newKey As String, frm As Form) Implements Plugin.IPluginHost.ChangeTabTitle
        _details.Remove(oldKey)
        _details(newKey) = frm
        frm.Text = title
        ' A detail window stands on its own here: its title bar is its tab.
        If TypeOf frm Is Plugin.frmBorder Then CType(frm, Plugin.frmBorder).lblTitle.Text = title
    End Sub
    ' Detail windows stand on their own here (GetDefaultView is False), so there are no tabs to mark or move between.
    Public Sub ChangeTabImage(key As String, img As Image) Implements Plugin.IPluginHost.ChangeTabImage
    End Sub
    Public Sub MoveToNextTab(Optional key As String = "") Implements Plugin.IPluginHost.MoveToNextTab
    End Sub
    Public Sub ResetMoveTabNotification() Implements Plugin.IPluginHost.ResetMoveTabNotification
    End Sub
    Public Function IsActivePluginInDetail(key As String) As Boolean Implements Plugin.IPluginHost.IsActivePluginInDetail
        Return GetActiveWindowKey() = key
    End Function
    Public Function IsActivePluginWindow(handle As IntPtr) As Boolean Implements Plugin.IPluginHost.IsActivePluginWindow
        Return Form.ActiveForm IsNot Nothing AndAlso Form.ActiveForm.Handle = handle
    End Function
    Public Function IsActiveDirectPluginWindow(handle As IntPtr) As Boolean Implements Plugin.IPluginHost.IsActiveDirectPluginWindow
        Return IsActivePluginWindow(handle)
    End Function
    ' Taskbar flashing and the tray icon are Windows shell calls, which Mono lacks.
    Public Sub FlashWindow(handle As IntPtr) Implements Plugin.IPluginHost.FlashWindow
    End Sub
    Public Sub FlashWindowHandle() Implements Plugin.IPluginHost.FlashWindowHandle
    End Sub
    Public Sub StopFlashWindow(handle As IntPtr) Implements Plugin.IPluginHost.StopFlashWindow
    End Sub
    Public Sub SetSystemTrayIcon(icon As Object) Implements Plugin.IPluginHost.SetSystemTrayIcon
    End Sub
    ' The main window has no search box, settings screen or plug-in information screen.
    Public Sub ShowSearchBox(key As String) Implements Plugin.IPluginHost.ShowSearchBox
    End Sub
    Public Sub HideSearchBox() Implements Plugin.IPluginHost.HideSearchBox
    End Sub
    Public Sub ShowSettings() Implements Plugin.IPluginHost.ShowSettings
    End Sub
    Public Sub ShowPluginInformation() Implements Plugin.IPluginHost.ShowPluginInformation
    End Sub
    Public Event UserListShown()
    Public Sub ShowUserList() Implements Plugin.IPluginHost.ShowUserList
        RaiseEvent UserListShown()
    End Sub
    Public Sub ChangeDeskListTab() Implements Plugin.IPluginHost.ChangeDeskListTab
        OpenListForm(Plugin.PluginListClassNames.OUTPUT_DESK)
    End Sub
    Public Sub ChangeDriveListTab() Implements Plugin.IPluginHost.ChangeDriveListTab
        OpenListForm(Plugin.PluginListClassNames.OUTPUT_DRIVE)
    End Sub
    Public Sub ChangeMailListTab() Implements Plugin.IPluginHost.ChangeMailListTab
        OpenListForm(Plugin.PluginListClassNames.MAIL)
    End Sub
    Public Sub ChangeNotesListTab() Implements Plugin.IPluginHost.ChangeNotesListTab
        OpenListForm(Plugin.PluginListClassNames.NOTES)
    End Sub
    Public Sub ChangeReminderListTab() Implements Plugin.IPluginHost.ChangeReminderListTab
        OpenListForm(Plugin.PluginListClassNames.REMINDER)
    End Sub
    Public Sub ChangeReportListTab() Implements Plugin.IPluginHost.ChangeReportListTab
        OpenListForm(Plugin.PluginListClassNames.OUTPUT_REPORT)
    End Sub
    Public Sub ChangeTaskListTab() Implements Plugin.IPluginHost.ChangeTaskListTab
        OpenListForm(Plugin.PluginListClassNames.OUTPUT_TASK)
    End Sub
    ' The wall has no client list form (PluginListClassNames names none).
    Public Sub ChangeWallListTab() Implements Plugin.IPluginHost.ChangeWallListTab
    End Sub
    ' Which view a list shows is the list's own; the main window keeps no layout for it.
    Public Sub SetCalendarMonthView(isMonthView As Boolean) Implements Plugin.IPluginHost.SetCalendarMonthView
    End Sub
    Public Sub SetTaskBoardView(isBoardView As Boolean) Implements Plugin.IPluginHost.SetTaskBoardView
    End Sub

    Public ReadOnly Property NotesCollection As Hashtable Implements Plugin.IPluginHost.NotesCollection
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property MailCollection As Hashtable Implements Plugin.IPluginHost.MailCollection
        Get
            Return _mails
        End Get
    End Property
    Public ReadOnly Property AnnouncementCollection As Hashtable Implements Plugin.IPluginHost.AnnouncementCollection
        Get
            Return _announcements
        End Get
    End Property
    Public ReadOnly Property ReminderCollection As Hashtable Implements Plugin.IPluginHost.ReminderCollection
        Get
            Return _reminders
        End Get
    End Property
    Public ReadOnly Property MeetingCollection As Hashtable Implements Plugin.IPluginHost.MeetingCollection
        Get
            Return _meetings
        End Get
    End Property
    Public ReadOnly Property DeskCollection As Hashtable Implements Plugin.IPluginHost.DeskCollection
        Get
            Return _desks
        End Get
    End Property
    Public ReadOnly Property TaskCollection As Hashtable Implements Plugin.IPluginHost.TaskCollection
        Get
            Return _tasks
        End Get
    End Property
#End Region

#Region "Notifications"
    Private Sub Notify(pluginName As String, count As Integer, Optional add As Boolean = False)
        Dim p = FindPlugin(pluginName)
        If p Is Nothing Then Return
        p.Notifications = If(add, p.Notifications + count, count)
        OnUiThread(Sub() RaiseEvent NotificationChanged(p))
    End Sub
    Public Sub SetAlertIcon(pluginName As String, isAlert As Boolean, isSelected As Boolean, isDark As Boolean, isBlink As Boolean) Implements Plugin.IPluginHost.SetAlertIcon
        Dim p = FindPlugin(pluginName)
        If p IsNot Nothing Then Notify(pluginName, If(isAlert, Math.Max(1, p.Notifications), 0))
    End Sub
    Public Sub RemoveAlertIcon(pluginName As String, isSelected As Boolean) Implements Plugin.IPluginHost.RemoveAlertIcon
        Notify(pluginName, 0)
    End Sub
    Public Sub AlertNewPluginMessage(key As String, pluginName As String) Implements Plugin.IPluginHost.AlertNewPluginMessage
        Notify(pluginName, 1, True)
    End Sub
    Public Sub ShowNewMailAlert(messageID As String) Implements Plugin.IPluginHost.ShowNewMailAlert
        Notify(Plugin.PluginNames.MAIL, 1, True)
    End Sub
    Public Sub ShowNewNotesAlert(key As String, title As String, lastModifiedBy As String) Implements Plugin.IPluginHost.ShowNewNotesAlert
        Notify(Plugin.PluginNames.NOTES, 1, True)
    End Sub
    Public Sub ShowReminderNotification(key As String, msg As String) Implements Plugin.IPluginHost.ShowReminderNotification
        Notify(Plugin.PluginNames.MEETING, 1, True)
    End Sub
    Public Sub ChangeUnreadMailCount() Implements Plugin.IPluginHost.ChangeUnreadMailCount
        Dim p = FindPlugin(Plugin.PluginNames.MAIL)
        If p IsNot Nothing Then Notify(p.Name, p.Notifications)
    End Sub
    ' The recent-chats grid belongs to the chat window, which is not in the repo.
    Public Sub AddAnnouncementToRecentGrid(messageID As String, isRead As Boolean) Implements Plugin.IPluginHost.AddAnnouncementToRecentGrid
    End Sub
#End Region

#Region "Chats and messages"
    ''' <summary>Sends each element of messages (one element or a collection of them) through the connection.</summary>
    Public Sub SendMessage(messages As Object) Implements Plugin.IPluginHost.SendMessage
        If TypeOf messages Is Element Then
            SendElement(messages)
        Else
            For Each e As Element In CType(messages, IEnumerable)
                SendElement(e)
            Next
        End If
    End Sub
    Public Sub SendMessage(e As Element) Implements IUserHost.SendMessage
        SendElement(e)
    End Sub
    ''' <summary>Hands msg to the module of the plug-in named pluginName.</summary>
    Public Sub SendMessageToMyPlugin(pluginName As String, msg As Object) Implements Plugin.IPluginHost.SendMessageToMyPlugin
        Dim p = FindPlugin(pluginName)
        If p IsNot Nothing Then p.Module.OnReceived(CType(msg, Element))
    End Sub
    ''' <summary>Runs the plug-in's invoke callback later on the main window's thread.</summary>
    Public Sub PluginBeignInvoke(invokeKey As String) Implements Plugin.IPluginHost.PluginBeignInvoke
        MainForm.BeginInvoke(Sub() Plugin.PluginServices.RaiseEvent_OnPluginBeignInvokeCallBack(invokeKey))
    End Sub
    ''' <summary>The chat window is not in the repo: a message asked to be sent goes out as a chat message to the
    ''' user of that key.</summary>
    Public Sub OpenChatForm(key As String, msg As String, send As Boolean, chatType As String, fileName As String, modifiedDate As Date) Implements Plugin.IPluginHost.OpenChatForm
        If Not send OrElse String.IsNullOrEmpty(msg) Then Return
        Dim u = GetUserList().FirstOrDefault(Function(x) x.Key = key)
        SendElement(New protocol.client.Message(If(u?.JKey, New Jid(key)), protocol.client.MessageType.chat, msg))
    End Sub
    Public Sub OpenChatWindow(key As String) Implements Plugin.IPluginHost.OpenChatWindow
    End Sub
    Public Sub OpenGroupchatForm(moduleType As String, groupChatKey As String, title As String, subject As String, users As String, Optional remoteServerID As Long = 0) Implements Plugin.IPluginHost.OpenGroupchatForm
    End Sub
    Public Function GetGroupChatForm(groupChatKey As String) As Object Implements Plugin.IPluginHost.GetGroupChatForm
        Return Nothing
    End Function
    Public Function IsGroupChatFormExsits(groupChatKey As String) As Boolean Implements Plugin.IPluginHost.IsGroupChatFormExsits
        Return False
    End Function
    Public Sub ShowChatForm(userKeys As String, msg As String) Implements Plugin.IPluginHost.ShowChatForm
    End Sub
    Public Sub ShowGroupChatForm(users As Object, msg As String) Implements Plugin.IPluginHost.ShowGroupChatForm
    End Sub
    Public Sub AddUsersToGroupChat(groupChatKey As String, users As String) Implements Plugin.IPluginHost.AddUsersToGroupChat
    End Sub
    Public Sub RemoveUserFromGroupChat(groupChatKey As String, userName As String) Implements Plugin.IPluginHost.RemoveUserFromGroupChat
    End Sub
    Public Sub UpdateInPluginGroupChat(groupChatKey As String, attribute As String, value As String, arg As String) Implements Plugin.IPluginHost.UpdateInPluginGroupChat
    End Sub
    Public Sub ShowReplyMessage(userID As Long, messageID As String, msg As String, receivedDate As Object) Implements Plugin.IPluginHost.ShowReplyMessage
    End Sub
    Public Sub AddPluginReplaceMessage(key As String, pattern As String, callback As Plugin.PluginReplaceMessageDelegate) Implements Plugin.IPluginHost.AddPluginReplaceMessage
        _replaceMessages(key) = New KeyValuePair(Of String, Plugin.PluginReplaceMessageDelegate)(pattern, callback)
    End Sub
    Public Sub RemovePluginReplaceMessage(key As String) Implements Plugin.IPluginHost.RemovePluginReplaceMessage
        _replaceMessages.Remove(key)
    End Sub
    Public Sub RequestDeniedUser(userID As String, callback As Plugin.PluginArgDelegate, Optional approverID As String = "") Implements Plugin.IPluginHost.RequestDeniedUser
    End Sub
    Public Function GetNewRecentUserKeys() As String() Implements Plugin.IPluginHost.GetNewRecentUserKeys
        Return New String() {}
    End Function
    ' The offline store is the chat window's.
    Public Sub Saveofflinemsg(ParamArray args As Object()) Implements Plugin.IPluginHost.Saveofflinemsg
    End Sub
    Public Sub AutoPlayAnnouncement(isAutoPlay As Boolean) Implements Plugin.IPluginHost.AutoPlayAnnouncement
        My.Settings.AutoPlayAnnouncement = isAutoPlay
    End Sub
    Public Function GetAutoPlayAnnouncement() As Boolean Implements Plugin.IPluginHost.GetAutoPlayAnnouncement
        Return My.Settings.AutoPlayAnnouncement
    End Function
    Public Sub GroupAnnouncement(isGroup As Boolean) Implements Plugin.IPluginHost.GroupAnnouncement
        My.Settings.GroupAnnouncement = isGroup
    End Sub
    Public Function GetGroupAnnouncement() As Boolean Implements Plugin.IPluginHost.GetGroupAnnouncement
        Return My.Settings.GroupAnnouncement
    End Function
    Public Sub AddTaskStatusList(statuses As Plugin.TaskStatusInfo()) Implements Plugin.IPluginHost.AddTaskStatusList
        _taskStatuses = statuses
    End Sub
    Public Function GetTaskStatusList() As Plugin.TaskStatusInfo() Implements Plugin.IPluginHost.GetTaskStatusList
        Return _taskStatuses
    End Function
#End Region

#Region "Server and connection"
    Public Function GetServerIpPort() As String Implements Plugin.IPluginHost.GetServerIpPort
        Return String.Format("http://{0}:{1}", Client.ServerIP, My.Settings.WebPort)
    End Function
    Public Function GetServerIpOnly() As String Implements Plugin.IPluginHost.GetServerIpOnly
        Return Client.ServerIP
    End Function
    Public Function GetFilePort() As Integer Implements Plugin.IPluginHost.GetFilePort
        Return CInt(Client.StreamPort)
    End Function
    Public Function GetSessionID() As String Implements Plugin.IPluginHost.GetSessionID
        Return Client.SessionID
    End Function
    Public Function IsAuthenticated() As Boolean Implements Plugin.IPluginHost.IsAuthenticated, IUserHost.IsServerConnected
        Return Client.Authenticated
    End Function
    Public Function IsPeerClient() As Boolean Implements Plugin.IPluginHost.IsPeerClient
        Return Client.IsPeerClient
    End Function
    Public Function GetServerDisconnect() As Boolean Implements Plugin.IPluginHost.GetServerDisconnect
        Return Not Client.Authenticated
    End Function
    ' The server built from this repo is the current one.
    Public Function IsLatestServer(major As Integer, minor As Integer, build As Integer) As Boolean Implements Plugin.IPluginHost.IsLatestServer
        Return True
    End Function
    Public Function IsAbove1_9_17Server() As Boolean Implements Plugin.IPluginHost.IsAbove1_9_17Server
        Return True
    End Function
    Public Function IsAbove1_9_33Server() As Boolean Implements Plugin.IPluginHost.IsAbove1_9_33Server
        Return True
    End Function
    ''' <summary>Restarts the plug-in's session.</summary>
    Public Sub ReConnect(pluginID As String) Implements Plugin.IPluginHost.ReConnect
        Dim p = Plugins.FirstOrDefault(Function(x) x.Module.GetType().FullName = pluginID)
        If p Is Nothing Then Return
        p.Module.Disconnect()
        p.Module.SignIn()
    End Sub
#End Region

#Region "Settings of the user and the company"
    ' Detail windows open on their own, not as tabs of the main window.
    Public Function GetDefaultView() As Boolean Implements Plugin.IPluginHost.GetDefaultView
        Return False
    End Function
    Public Function GetSingleWindowView() As Boolean Implements Plugin.IPluginHost.GetSingleWindowView
        Return False
    End Function
    Public Function GetCompactChatView() As Boolean Implements Plugin.IPluginHost.GetCompactChatView
        Return False
    End Function
    Public Function GetSpellCheck() As Boolean Implements Plugin.IPluginHost.GetSpellCheck
        Return False
    End Function
    Public Function GetSortType() As Integer Implements Plugin.IPluginHost.GetSortType
        Return 0
    End Function
    Public Function GetFilterUsersList() As String Implements Plugin.IPluginHost.GetFilterUsersList
        Return String.Empty
    End Function
    Public Function GetCurrentUserRole() As String Implements Plugin.IPluginHost.GetCurrentUserRole
        Return Client.Role
    End Function
    Public Function GetLeftPanelBgColor() As Color Implements Plugin.IPluginHost.GetLeftPanelBgColor
        Return SystemColors.Control
    End Function
    Public Function GetMobileStatusImagePlugin() As Image Implements Plugin.IPluginHost.GetMobileStatusImagePlugin, IUserHost.GetMobileStatusImageCommon
        Return New Bitmap(16, 16)
    End Function
    ''' <summary>The program has no photos: every user shows a blank picture.</summary>
    Public Function GetUsersPhoto(userKey As String, name As String) As Image Implements Plugin.IPluginHost.GetUsersPhoto
        Return New Bitmap(32, 32)
    End Function
    Public Function GetUsers() As Object Implements Plugin.IPluginHost.GetUsers
        Return GetUserList().ToArray()
    End Function

    ''' <summary>Writes the named picture (a blank placeholder: the program has no images) to the temp folder and
    ''' returns its file URI for a page to show.</summary>
    Public Function GetEmbedImageToSourcePath(imageName As String, fileName As String) As String Implements Plugin.IPluginHost.GetEmbedImageToSourcePath
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Constants.PRODUCT_FOLDER_NAME, fileName)
        If Not IO.File.Exists(path) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Using b As New Bitmap(1, 1)
                b.Save(path)
            End Using
        End If
        Return New Uri(path).AbsoluteUri
    End Function
    Public Function GetEmbedImageToSourcePath(lightImageName As String, darkImageName As String, lightFileName As String, darkFileName As String) As String Implements Plugin.IPluginHost.GetEmbedImageToSourcePath
        Return GetEmbedImageToSourcePath(lightImageName, lightFileName)
    End Function
    Public Function GetExtensionImgUrl(fileName As String) As String Implements Plugin.IPluginHost.GetExtensionImgUrl
        Dim ext = IO.Path.GetExtension(fileName).TrimStart("."c)
        Return GetEmbedImageToSourcePath(ext, "ext_" & ext & ".png")
    End Function
    Public Function GetValueFromRegistry(section As String, key As String, defaultValue As String) As String Implements Plugin.IPluginHost.GetValueFromRegistry
        Return GetSetting(Constants.PRODUCT_FOLDER_NAME, section, key, defaultValue)
    End Function
    Public Sub SetValueToRegistry(section As String, key As String, value As String) Implements Plugin.IPluginHost.SetValueToRegistry
        SaveSetting(Constants.PRODUCT_FOLDER_NAME, section, key, value)
    End Sub
    ' No language files are in the repo: texts stay English.
    Public Function ConvertTextLanguage(str As String) As String Implements Plugin.IPluginHost.ConvertTextLanguage
        Return str
    End Function
    Public Function ConvertEnglishTextLanguage(str As String) As String Implements Plugin.IPluginHost.ConvertEnglishTextLanguage
        Return str
    End Function
    Public Function LanguageCount() As Integer Implements Plugin.IPluginHost.LanguageCount
        Return 0
    End Function
    Public Function IsAmAdmin() As Boolean Implements Plugin.IPluginHost.IsAmAdmin, IUserHost.IsAmAdmin
        Return Client.IsAdmin
    End Function
    Public Function IsAmManager() As Boolean Implements Plugin.IPluginHost.IsAmManager, IUserHost.IsAmManager
        Return Client.IsManager
    End Function
    Public Function IsAmManagerForAll() As Boolean Implements Plugin.IPluginHost.IsAmManagerForAll, IUserHost.IsAmManagerForAll
        Return False
    End Function
    Public Function IsAmNewUser() As Boolean Implements Plugin.IPluginHost.IsAmNewUser
        Return False
    End Function
    Public Function IsCloseInactiveChat() As Boolean Implements Plugin.IPluginHost.IsCloseInactiveChat
        Return False
    End Function
    Public Function IsCloseInactiveChatMin() As Integer Implements Plugin.IPluginHost.IsCloseInactiveChatMin
        Return 0
    End Function
    Public Function IsConvertToNetworkPath() As Boolean Implements Plugin.IPluginHost.IsConvertToNetworkPath
        Return False
    End Function
    Public Function IsCreateGroupchatEnabled() As Boolean Implements Plugin.IPluginHost.IsCreateGroupchatEnabled
        Return True
    End Function
    Public Function IsDisallowPaste() As Boolean Implements Plugin.IPluginHost.IsDisallowPaste
        Return False
    End Function
    Public Function IsDisplayMobileStatusOnline() As Boolean Implements Plugin.IPluginHost.IsDisplayMobileStatusOnline, IUserHost.IsMobileStatusOnline
        Return False
    End Function
    Public Function IsFileBlock() As Boolean Implements Plugin.IPluginHost.IsFileBlock
        Return False
    End Function
    Public Function IsHideCalendarMonthViewDisplay() As Boolean Implements Plugin.IPluginHost.IsHideCalendarMonthViewDisplay
        Return False
    End Function
    Public Function IsMailEnabled() As Boolean Implements Plugin.IPluginHost.IsMailEnabled
        Return True
    End Function
    Public Function IsMaxUsers() As Boolean Implements Plugin.IPluginHost.IsMaxUsers
        Return False
    End Function
    Public Function IsOboEnabled() As Boolean Implements Plugin.IPluginHost.IsOboEnabled
        Return False
    End Function
    Public Function IsRightSidePluginEnabled() As Boolean Implements Plugin.IPluginHost.IsRightSidePluginEnabled
        Return False
    End Function
    Public Function IsSaveFileOnServer() As Boolean Implements Plugin.IPluginHost.IsSaveFileOnServer
        Return True
    End Function
    Public Function IsTaskEnabled() As Boolean Implements Plugin.IPluginHost.IsTaskEnabled
        Return True
    End Function
    Public Function IsWorkflowEnabled() As Boolean Implements Plugin.IPluginHost.IsWorkflowEnabled
        Return False
    End Function
    Public Function ShowDepartments() As Boolean Implements Plugin.IPluginHost.ShowDepartments
        Return False
    End Function
#End Region

#Region "User directory (IUserHost)"
    Public Function GetLanguageList() As Hashtable Implements IUserHost.GetLanguageList
        Return New Hashtable
    End Function
    Public Function GetUserList() As List(Of UserInfo) Implements IUserHost.GetUserList
        SyncLock _users
            Return _users.ToList()
        End SyncLock
    End Function
    Public Function GetAllUsers() As List(Of UserInfo) Implements IUserHost.GetAllUsers
        Return GetUserList()
    End Function
    Public Function GetUser(userID As Long) As UserInfo Implements IUserHost.GetUser
        If CurrentUser IsNot Nothing AndAlso CurrentUser.UserId = userID Then Return CurrentUser
        Return GetUserList().FirstOrDefault(Function(u) u.UserId = userID)
    End Function
    Public Function GetUserByName(usern As String) As UserInfo Implements IUserHost.GetUserByName
        Return GetUserList().FirstOrDefault(Function(u) String.Equals(u.Name, usern, StringComparison.OrdinalIgnoreCase) OrElse u.Key = usern)
    End Function
    Public Function GetCurrentUser() As UserInfo Implements IUserHost.GetCurrentUser
        Return CurrentUser
    End Function
    Public Function GetCurrentUserFullDetails() As UserFullInfo Implements IUserHost.GetCurrentUserFullDetails
        Return New UserFullInfo With {.Name = CurrentUser?.DisplayName}
    End Function
    ''' <summary>The groups of the roster, with their user counts.</summary>
    Public Function GetGroupList() As List(Of GroupInfo) Implements IUserHost.GetGroupList
        Return GetUserList().Where(Function(u) u.Groupname IsNot Nothing).GroupBy(Function(u) u.Groupname).
            Select(Function(g) New GroupInfo With {.Groupname = g.Key, .UsersCount = g.Count()}).ToList()
    End Function
    Public Function GetUserGroupsOnly() As List(Of GroupInfo) Implements IUserHost.GetUserGroupsOnly
        Dim mine = GetUserList().FirstOrDefault(Function(u) u.UserId = CurrentUser.UserId)?.Groupname
        Return GetGroupList().Where(Function(g) g.Groupname = mine).ToList()
    End Function
    Public Function GetManagerUserGroupsOnly() As List(Of GroupInfo) Implements IUserHost.GetManagerUserGroupsOnly
        Return If(IsAmManager(), GetUserGroupsOnly(), New List(Of GroupInfo))
    End Function
    Public Function GetGroup(gname As String) As GroupInfo Implements IUserHost.GetGroup
        Return GetGroupList().FirstOrDefault(Function(g) g.Groupname = gname)
    End Function
    Public Function GetUserBigPhoto(userID As Integer, stat As UserStatus, Optional loadPhoto As Boolean = True, Optional isBigPhoto As Boolean = False, Optional displayName As String = "") As Image Implements IUserHost.GetUserBigPhoto
        Return GetUsersPhoto(CStr(userID), displayName)
    End Function
    Public Function GetUserPhoto(user As UserInfo, Optional displayName As String = "") As Image Implements IUserHost.GetUserPhoto
        Return GetUsersPhoto(user?.Key, displayName)
    End Function
    Public Function GetUserPhotoPath(user As UserInfo, Optional displayName As String = "") As String Implements IUserHost.GetUserPhotoPath
        Return GetEmbedImageToSourcePath("photo", "photo.png")
    End Function
    Public Function UserID() As Long Implements IUserHost.UserID
        Return CurrentUser.UserId
    End Function
    Public Function UserServer() As String Implements IUserHost.UserServer
        Return Client.ServerIP
    End Function
    Public Function UserDisplayName() As String Implements IUserHost.UserDisplayName
        Return CurrentUser.DisplayName
    End Function
    Public Function IsEnabledIPRange() As Boolean Implements IUserHost.IsEnabledIPRange
        Return False
    End Function
    ' The server sends no chat rooms in the roster; rooms are the chat window's.
    Public Function GetChatRoomList() As List(Of ChatRoomInfo) Implements IUserHost.GetChatRoomList
        Return New List(Of ChatRoomInfo)
    End Function
    Public Function GetAdminChatRoomKeys(keys As String()) As String() Implements IUserHost.GetAdminChatRoomKeys
        Return New String() {}
    End Function
    Public Function GetChatRoomName(key As String) As String Implements IUserHost.GetChatRoomName
        Return String.Empty
    End Function
    Public Function IsCurrentUserChatroomAdmin(key As String) As Boolean Implements IUserHost.IsCurrentUserChatroomAdmin
        Return False
    End Function
    Public Function GetChatRoomUserList(roomIDs As Long()) As List(Of Long) Implements IUserHost.GetChatRoomUserList
        Return New List(Of Long)
    End Function
    Public Function GetChatRoomFullUserList(roomIDs As Long()) As List(Of ChatRoomUserInfo) Implements IUserHost.GetChatRoomFullUserList
        Return New List(Of ChatRoomUserInfo)
    End Function
    Public Function GetChatRoomFullUserList(roomKey As String) As List(Of ChatRoomUserInfo) Implements IUserHost.GetChatRoomFullUserList
        Return New List(Of ChatRoomUserInfo)
    End Function
    Public Function GetDepartmentImagePath() As String Implements IUserHost.GetDepartmentImagePath
        Return GetEmbedImageToSourcePath("department", "department.png")
    End Function
    Public Function GetCustomGroups() As List(Of GroupInfo) Implements IUserHost.GetCustomGroups
        Return New List(Of GroupInfo)
    End Function
#End Region
End Class
