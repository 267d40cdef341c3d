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
        ''' <summary>Its list form (Plugin.List), or the plug-in's own screen where 020 names no list (Leave).</summary>
        Public ListForm As Form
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
    ''' <summary>The server's answer to the plug-in request (cmd 87): the plug-ins granted to the user.</summary>
    Private _grants As Xml.Linq.XElement
    Private ReadOnly _grantsDone As New ManualResetEvent(False)
    ''' <summary>The server's sign-in details (Login_Process in 024, "^"-separated): the user's and the company's settings.</summary>
    Private _signInDetails As String() = {}
    Private _calendarMonthView As Boolean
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
                ' Where 020 names no list form, the tab shows the plug-in's own screen (Leave: LeaveManagement, which the
                ' calendar also shows in a panel).
                Dim screen = If(listField Is Nothing, asm.GetTypes().FirstOrDefault(Function(x) GetType(Plugin.frmBorder).IsAssignableFrom(x) AndAlso x.IsPublic), Nothing)
                AddPlugin(New LoadedPlugin With {
                    .Names = {If(moduleField, asmField).Name, asmField.Name}.Select(AddressOf PluginNameOf).Distinct().ToArray(),
                    .Module = CType(Activator.CreateInstance(moduleType), Plugin.IModule), .Assembly = asm,
                    .ListClassName = If(listField Is Nothing, screen?.FullName, CStr(listField.GetValue(Nothing))),
                    .DetailClassName = If(detailField Is Nothing, Nothing, CStr(detailField.GetValue(Nothing)))})
            Catch ex As Exception
                Plugin.DebugLog.Write("Loading " & file, ex)
            End Try
        Next
    End Sub

    Public Sub AddPlugin(p As LoadedPlugin)
        Dim appData = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Constants.PRODUCT_FOLDER_NAME)
        IO.Directory.CreateDirectory(IO.Path.Combine(appData, "Temp"))
        Dim args = PluginArgs(p)
        p.Module.Init(Me, p.Module.GetType().FullName, args(0), args(1))
        p.Module.Init(appData, IO.Path.Combine(appData, "om.db"), IO.Path.Combine(appData, "omlog.db"), IO.Path.Combine(appData, "emoji"),
                      True, True, IO.Path.Combine(appData, "Temp"), True)
        Plugins.Add(p)
    End Sub

    ''' <summary>What a module reads from Init's and Enabled's arg1 and arg2, kept in My.Settings: for the Desk its ticket
    ''' server and its options string (DeskModule.AssignValues); the others read none.</summary>
    Private Shared Function PluginArgs(p As LoadedPlugin) As String()
        If p.Names.Contains(Plugin.PluginNames.OUTPUT_DESK) Then Return {My.Settings.DeskServer, My.Settings.DeskOptions}
        Return {"", ""}
    End Function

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
        ' An empty or invalid port (0) is refused at once, as an empty server is: a connection to it would wait for its timeout.
        If port < 1 OrElse port > 65535 Then Return ConnectionState.ConnectionFailed.ToString()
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
        RequestGrants()
        _grantsDone.WaitOne(TimeSpan.FromSeconds(15))
        For Each p In Plugins.Where(Function(x) Not IsGranted(x)).ToList()
            p.Module.Close()
            Plugins.Remove(p)
        Next
        For Each p In Plugins
            Dim args = PluginArgs(p)
            p.Module.Enabled(AppDataPath, args(0), args(1))
            p.Module.SignIn()
        Next
        UserServices.RaiseEvent_OnSignIn()
        Return Nothing
    End Function

    ''' <summary>Asks the server for the plug-ins granted to the user: a request (mt 5) that the server's contact role answers
    ''' with SendPluginDetails (cmd 87).</summary>
    Private Sub RequestGrants()
        _grants = Nothing
        _grantsDone.Reset()
        Dim m As New protocol.client.Message With {.Type = protocol.client.MessageType.data, .From = CurrentUser.JKey}
        m.SetAttribute("mt", 5)
        m.SetAttribute("cmd", 87)
        SendElement(m)
    End Sub

    ''' <summary>
    ''' A plug-in the server serves (PluginNames' OUTPUT_ names, whose server plug-ins are titled "Output ...") runs only
    ''' when the server's answer names it; the others always, as does every plug-in when the answer lists none.
    ''' </summary>
    Public Function IsGranted(p As LoadedPlugin) As Boolean
        If _grants Is Nothing Then Return True
        Dim served = ConstantsOf(GetType(Plugin.PluginNames)).Where(Function(f) f.Name.StartsWith("OUTPUT_")).Select(Function(f) CStr(f.GetValue(Nothing)))
        Dim granted = _grants.Descendants("Name").Select(Function(n) PluginNameOf(n.Value.Trim().ToUpper().Replace(" ", "_")))
        Return Not p.Names.Intersect(served).Any() OrElse p.Names.Intersect(granted).Any()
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
        ' 018 File gets the connection (its relay is the server's stream host) and the folders the plug-ins get (the temp
        ' one takes received files while 029's local storage is off), and Temp\File for its own scratch (emptied at each
        ' sign-in; an encrypted file comes there and is decrypted into the other); this client runs no file listener of
        ' its own. The server is the current one (see IsLatestServer).
        Dim appData = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Constants.PRODUCT_FOLDER_NAME)
        Dim fileSettings As New BELREDOR.File.Settings(Client, Nothing, 0, appData, IO.Path.Combine(appData, "om.db"), IO.Path.Combine(appData, "omlog.db"),
                                                       IO.Path.Combine(appData, "Temp", "File"), New Version(2, 0, 70), IO.Path.Combine(appData, "Temp"))
        ' 018's switches: files for a signed-out user kept on the server, the chat log (kept), and from the sign-in details
        ' 029's log and file storage in local (the 12th field from the end) and do not auto download files (the 8th).
        Dim fileSwitches As New BELREDOR.File.Settings(IsSaveFileOnServer(), True, DetailSet(-12), DetailSet(-8))
        ' The roster request that follows OnLogin carries the latter (nofiledownload).
        Client.IsDonotFileAutoDownload = DetailSet(-8)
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
                _signInDetails = d
                CurrentUser = New UserInfo With {.Name = Client.Username, .Key = Client.Username, .DisplayName = Client.Username}
                If d.Length > 4 Then
                    CurrentUser.UserId = CLng(Val(d(1)))
                    CurrentUser.Name = d(4)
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

    ''' <summary>What is handed to the window thread, run there in the order it came (Mono's BeginInvoke does not keep it).</summary>
    Private ReadOnly _uiCalls As New Concurrent.ConcurrentQueue(Of Action)

    Private Sub OnUiThread(a As Action, Optional wait As Boolean = False)
        If MainForm Is Nothing OrElse Not MainForm.IsHandleCreated Then
            a()
            Return
        End If
        _uiCalls.Enqueue(a)
        If wait Then
            MainForm.Invoke(New Action(AddressOf RunUiCalls))
        Else
            MainForm.BeginInvoke(New Action(AddressOf RunUiCalls))
        End If
    End Sub

    Private Sub RunUiCalls()
        Dim a As Action = Nothing
        While _uiCalls.TryDequeue(a)
            a()
        End While
    End Sub

    ''' <summary>Hands an element received after sign-in to each plug-in's module; with wait, before it returns.</summary>
    Public Sub HandToPlugins(e As Element, Optional wait As Boolean = False)
        OnUiThread(Sub()
                       For Each p In Plugins
                           Try
                               p.Module.OnReceived(e)
                           Catch ex As Exception
                               Plugin.DebugLog.Write(p.Name, ex)
                           End Try
                       Next
                   End Sub, wait)
    End Sub

    ''' <summary>Messages and IQs (but the roster and file offers) go to the plug-ins; taken before 017 handles them, so the
    ''' reply that completes the sign-in is not among them.</summary>
    Private Sub Client_StreamElement(sender As Object, e As Node) Handles Client.StreamElement
        If Not _signedIn Then Return
        Dim msg = TryCast(e, protocol.client.Message)
        If msg IsNot Nothing AndAlso msg.GetAttribute("cmd") = "87" Then
            ' The granted plug-ins (SendPluginDetails): a PluginList as XML, none when the client is already in step.
            _grants = If(String.IsNullOrEmpty(msg.Body), Nothing, Xml.Linq.XElement.Parse(msg.Body))
            _grantsDone.Set()
            Return
        ElseIf msg IsNot Nothing AndAlso msg.GetAttribute("cmd") = "46" AndAlso msg.Body IsNot Nothing AndAlso Not msg.HasAttribute("rsid") Then
            ' The roster's statuses (RosterUsers): "jid^show^message^photo|" for each user who is not offline. (One marked rsid
            ' is a partner server's, sent to the user's session there: its ids are that server's.)
            For Each entry In msg.Body.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim f = entry.Split("^"c)
                SetStatus(New Jid(f(0)).User, StatusOf(f(1)))
            Next
            RaiseEvent UsersChanged()
        ElseIf msg IsNot Nothing AndAlso msg.GetAttribute("cmd") = CInt(ValvaTec.Commands.CAD.RequestChatRoom).ToString() AndAlso Not msg.HasAttribute("rsid") Then
            ' The rooms (SendChatroomRequest) follow the user list and the lines the server kept for this user: the lines
            ' that came before are shown now under their senders' names, the kept ones (with the session's sid) first.
            OnUiThread(Sub()
                           Dim early = _beforeRooms
                           _beforeRooms = Nothing
                           early?.OrderBy(Function(x) Not x.HasAttribute("sid")).ToList().ForEach(AddressOf ShowReceived)
                       End Sub)
        ElseIf msg IsNot Nothing AndAlso msg.GetAttribute("cmd") = "254" AndAlso Not msg.HasAttribute("rsid") Then
            ' (One marked rsid is a partner server's change notice: it does not change this server's list.)
            OnChangeNotice(msg.GetAttribute("process"), msg.GetAttribute("key"), If(msg.Body, ""))
        ElseIf msg IsNot Nothing AndAlso msg.GetAttribute("cmd") = CInt(ValvaTec.Commands.CAD.ClientSettings).ToString() AndAlso msg.Body IsNot Nothing Then
            ' The company's client settings asked again (ClientSettingsActions): the first 11 of them, which stand from field 14 of the sign-in details.
            Dim f = msg.Body.Split("^"c)
            Array.Copy(f, 0, _signInDetails, 14, Math.Min(f.Length, _signInDetails.Length - 14))
        End If
        Dim iq = TryCast(e, protocol.client.IQ)
        If TypeOf e Is protocol.client.Message OrElse (iq IsNot Nothing AndAlso Not TypeOf iq.Query Is protocol.iq.Roster AndAlso Not IsFileOffer(iq)) Then HandToPlugins(CType(e, Element))
    End Sub

    ''' <summary>A file offer (SI) gets 018's receiving transfer; the transfer hands a plug-in's download on to the plug-ins
    ''' once it is kept by its hash. A user's offer that 018 does not take at once (not silent, not kept for this user
    ''' by the server, or kept while 029's do not auto download is on) is shown to the user, who takes it (018's
    ''' Acceptfile) or declines it (CancelReceivingFile).</summary>
    Private Sub Client_OnIq(sender As Object, iq As protocol.client.IQ) Handles Client.OnIq
        If Not _signedIn OrElse Not IsFileOffer(iq) Then Return
        Dim ft As New BELREDOR.File.FileTransfer()
        ' A plug-in's download is handed on before 018 accepts it (Init): the plug-in takes it before a short file has ended.
        ft.Init(iq, Nothing, Sub(offer) HandToPlugins(offer, True), Nothing, Nothing, Nothing, Nothing)
        If ft.SilentMode OrElse ft.OfflineFile AndAlso Not BELREDOR.File.ModCommon.IS_DONOT_FILE_AUTO_DOWNLOAD Then Return
        Dim from = If(GetUser(CLng(Val(iq.From.User)))?.DisplayName, iq.From.User)
        OnUiThread(Sub()
                       If MessageBox.Show(MainForm, String.Format("{0} sends you {1} ({2}).", from, ft.MinFileName, ft.GetFileSize()), "File",
                                          MessageBoxButtons.OKCancel) = DialogResult.OK Then ft.Acceptfile() Else ft.CancelReceivingFile()
                   End Sub)
    End Sub

    Private Shared Function IsFileOffer(iq As protocol.client.IQ) As Boolean
        Return iq.Type = protocol.client.IqType.set AndAlso iq.SelectSingleElement(GetType(protocol.advanced.SI)) IsNot Nothing
    End Function

    ''' <summary>The user directory: each roster item is a user keyed by its JID's user part (the user id or key).</summary>
    Private Sub Client_OnRoster(sender As Object, iq As protocol.client.IQ) Handles Client.OnRoster
        Dim roster = TryCast(iq.Query, protocol.iq.Roster)
        ' A roster marked rsid is a partner server's (the user's session there): its users reach this user as plug-in users.
        If roster Is Nothing OrElse iq.HasAttribute("rsid") Then Return
        For Each item In roster.GetRoster()
            ' A removal is not applied: the server sends one at each sign-in to the signed-in users outside the
            ' signing-in user's favourites, while this list holds the whole company (usersasfile).
            If item.Subscription <> protocol.iq.SubscriptionType.remove Then PutUser(item.Jid, item.Name, item.GetGroups().FirstOrDefault())
        Next
        RaiseEvent UsersChanged()
    End Sub

    ''' <summary>Adds the user of the address (its user part is the user id or key) to the list, or replaces him there.</summary>
    Private Sub PutUser(address As Jid, name As String, group As String)
        Dim key = address.User
        Dim id As Long
        Long.TryParse(key, id)
        ' The server writes a user who has no key of its own yet as "3@ ": that user is on this user's server.
        Dim jid = If(String.IsNullOrWhiteSpace(address.Server), New Jid(key, CurrentUser.JKey.Server, Nothing), address.BareJid)
        Dim status = If(_statuses.ContainsKey(key), _statuses(key), UserStatus.Offline)
        SyncLock _users
            _users.RemoveAll(Function(u) u.Key = key)
            _users.Add(New UserInfo With {.Key = key, .JKey = jid, .UserId = id, .Id = id, .Name = name,
                       .DisplayName = name, .Groupname = group, .UserStatus = status, .Status = StatusText(status)})
        End SyncLock
    End Sub

    ''' <summary>The server's change notice (cmd 254, 024's APICSRouter) by its process: a user added or changed (UPDATEUSER
    ''' "name^key^group^photo^pwflag^title") or removed (DELETEUSER, his key), a room changed (CHATROOMUPDATE, users: those
    ''' taken out of it) or removed (CHATROOMDELETE), the company's client settings (CLIENTSETTINGS: asked again), a group
    ''' or the whole client (UPDATEGROUP, UPDATECLIENT: the user list asked again).</summary>
    Private Sub OnChangeNotice(process As String, key As String, users As String)
        Select Case process
            Case "UPDATEUSER"
                Dim d = key.Split("^"c)
                If New Jid(d(1)).User <> CurrentUser.Key Then PutUser(New Jid(d(1)), d(0), d(2))
            Case "DELETEUSER"
                SyncLock _users
                    _users.RemoveAll(Function(u) u.Key = New Jid(key).User)
                End SyncLock
            Case "CHATROOMUPDATE", "CHATROOMDELETE"
                If process = "CHATROOMDELETE" OrElse users.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Any(Function(k) New Jid(k).User = CurrentUser.Key) Then OnUiThread(Sub() FindGroupChat(key)?.Close())
            Case "CLIENTSETTINGS"
                Dim m As New protocol.client.Message With {.Type = protocol.client.MessageType.data, .From = CurrentUser.JKey}
                m.SetAttribute("mt", CInt(ValvaTec.Commands.CTF.OtherProcess))
                m.SetAttribute("cmd", CInt(ValvaTec.Commands.CAD.ClientSettings))
                SendElement(m)
            Case "UPDATEGROUP", "UPDATECLIENT"
                Client.RequestRoster(Client.IsUsersAsFile)
        End Select
        RaiseEvent UsersChanged()
    End Sub

    ''' <summary>A user's presence (sent by the server at the user's sign-in, status change and sign-out) sets the user's status.</summary>
    Private Sub Client_OnPresence(sender As Object, pres As protocol.client.Presence) Handles Client.OnPresence
        If pres.From Is Nothing Then Return
        SetStatus(pres.From.User, If(pres.Type = protocol.client.PresenceType.unavailable, UserStatus.Offline, StatusOf(pres.Show.ToString())))
        RaiseEvent UsersChanged()
    End Sub

    ''' <summary>A show name (or the server's "F" for offline) as the user status: online unless it says otherwise.</summary>
    Private Shared Function StatusOf(show As String) As UserStatus
        Select Case show
            Case "F", "offline" : Return UserStatus.Offline
            Case "dnd" : Return UserStatus.Busy
            Case "away", "xa" : Return UserStatus.SteppedOut
            Case "chat" : Return UserStatus.Chat
            Case Else : Return UserStatus.Online
        End Select
    End Function

    ''' <summary>Each user's last status by key: the statuses may come before the roster's users.</summary>
    Private ReadOnly _statuses As New Concurrent.ConcurrentDictionary(Of String, UserStatus)

    Private Sub SetStatus(key As String, status As UserStatus)
        _statuses(key) = status
        Dim u = GetUserList().FirstOrDefault(Function(x) x.Key = key)
        If u Is Nothing Then Return
        u.UserStatus = status
        u.Status = StatusText(status)
        UserServices.RaiseEvent_OnStatusChange(u)
    End Sub

    ''' <summary>A status as the plug-ins read UserInfo.Status (their status images): "F" offline, "" online, "mobile", else its name.</summary>
    Private Shared Function StatusText(status As UserStatus) As String
        Select Case status
            Case UserStatus.Offline : Return "F"
            Case UserStatus.Online, UserStatus.Chat : Return ""
            Case UserStatus.Mobile : Return "mobile"
            Case Else : Return status.ToString()
        End Select
    End Function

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
        Return TryCast(ActiveList?.ListForm, Plugin.List)
    End Function

    ''' <summary>Creates the plug-in's list form, with this host, and has the main window show it. A list loads its rows
    ''' when it is made, and GetListForm gives the plug-ins only the list shown: one shown again after another's is made
    ''' anew, with what came while it was hidden.</summary>
    Public Sub OpenListForm(className As String) Implements Plugin.IPluginHost.OpenListForm
        Dim p = FindPlugin(className)
        If p Is Nothing OrElse p.ListClassName Is Nothing Then Return
        If p IsNot ActiveList Then p.ListForm?.Close()
        If p.ListForm Is Nothing OrElse p.ListForm.IsDisposed Then
            p.ListForm = CType(p.Assembly.CreateInstance(p.ListClassName), Form)
            Dim list = TryCast(p.ListForm, Packet.IPlugin)
            If list IsNot Nothing Then
                list.Host = Me
                list.RootPath = AppDataPath
                RaiseInitiate(p.ListForm)
            End If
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

    ''' <summary>Shows a plug-in's detail window on its own, with this host and its plug-in's list form, and keeps it by its
    ''' key until it closes.</summary>
    Public Sub ShowDetailForm(frm As Form, Optional isNew As Boolean = False, Optional isBlink As Boolean = False) Implements Plugin.IPluginHost.ShowDetailForm
        Dim d = TryCast(frm, Plugin.IPlugin)
        If d IsNot Nothing Then
            d.Host = Me
            d.RootPath = AppDataPath
            If TypeOf frm Is Plugin.Details Then CType(frm, Plugin.Details)._listForm = TryCast(Plugins.FirstOrDefault(Function(p) p.Assembly Is frm.GetType().Assembly)?.ListForm, Plugin.List)
            If d.Key IsNot Nothing Then _details(d.Key) = frm
            AddHandler frm.FormClosed, Sub()
                                           For Each k In _details.Where(Function(x) x.Value Is frm).Select(Function(x) x.Key).ToList()
                                               _details.Remove(k)
                                           Next
                                       End Sub
            RaiseInitiate(frm)
        End If
        If _calendarMonthView AndAlso Form.ActiveForm IsNot Nothing AndAlso Form.ActiveForm IsNot frm AndAlso Form.ActiveForm IsNot MainForm Then frm.Owner = Form.ActiveForm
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
    ' Detail windows stand on their own here (GetDefaultView is False), so there are no tab images to mark.
    Public Sub ChangeTabImage(key As String, img As Image) Implements Plugin.IPluginHost.ChangeTabImage
    End Sub
    ''' <summary>Activates the detail window opened after the one of key (the first after the last, or when key is none).</summary>
    Public Sub MoveToNextTab(Optional key As String = "") Implements Plugin.IPluginHost.MoveToNextTab
        Dim keys = _details.Keys.ToList()
        If keys.Count > 0 Then _details(keys((keys.IndexOf(key) + 1) Mod keys.Count)).Activate()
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
    ' The main window has no search box.
    Public Sub ShowSearchBox(key As String) Implements Plugin.IPluginHost.ShowSearchBox
    End Sub
    Public Sub HideSearchBox() Implements Plugin.IPluginHost.HideSearchBox
    End Sub
    ''' <summary>Raised when the program's settings (PluginNames.SETTINGS) or the plug-in information (INFORMATION) are to be shown.</summary>
    Public Event ScreenShown(name As String)
    Public Sub ShowSettings() Implements Plugin.IPluginHost.ShowSettings
        RaiseEvent ScreenShown(Plugin.PluginNames.SETTINGS)
    End Sub
    Public Sub ShowPluginInformation() Implements Plugin.IPluginHost.ShowPluginInformation
        RaiseEvent ScreenShown(Plugin.PluginNames.INFORMATION)
    End Sub
    ''' <summary>The plug-ins of this client and what the server's answer, asked again (its plug-ins may have changed since the
    ''' sign-in), says of each (URL, more details), for the information screen.</summary>
    Public Function GetPluginInformation() As List(Of String)
        If _signedIn Then
            RequestGrants()
            _grantsDone.WaitOne(TimeSpan.FromSeconds(15))
        End If
        Return Plugins.Select(Function(p) String.Format("{0}: {1} {2}", p.Name, p.Assembly?.GetName().Name, p.Assembly?.GetName().Version)).
            Concat(If(_grants?.Descendants("PluginDetails"), {}).Select(Function(d) String.Format("{0} (server): {1} {2}", d.Element("Name")?.Value, d.Element("URL")?.Value, d.Element("MoreDetails")?.Value))).ToList()
    End Function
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
    ''' <summary>The wall has no client list form (PluginListClassNames names none): its web address, as the server's
    ''' answer gives it for "Output Wall", opens in the browser.</summary>
    Public Sub ChangeWallListTab() Implements Plugin.IPluginHost.ChangeWallListTab
        Dim url = _grants?.Descendants("PluginDetails").FirstOrDefault(Function(d) d.Element("Name")?.Value = "Output Wall")?.Element("URL")?.Value
        Try
            If Not String.IsNullOrEmpty(url) Then Process.Start(url)
        Catch ex As Exception
            Plugin.DebugLog.Write("ChangeWallListTab", ex)
        End Try
    End Sub
    ''' <summary>The calendar tells whether the windows it opens next belong to its month view (a window of its own):
    ''' while they do, a detail window opens over the month view (see ShowDetailForm).</summary>
    Public Sub SetCalendarMonthView(isMonthView As Boolean) Implements Plugin.IPluginHost.SetCalendarMonthView
        _calendarMonthView = isMonthView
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
    ''' <summary>The mails alerted (ShowNewMailAlert) that are not yet read: the Mail tab's count.</summary>
    Private ReadOnly _unreadMails As New HashSet(Of String)
    Public Sub ShowNewMailAlert(messageID As String) Implements Plugin.IPluginHost.ShowNewMailAlert
        _unreadMails.Add(messageID)
        ChangeUnreadMailCount()
    End Sub
    Public Sub ShowNewNotesAlert(key As String, title As String, lastModifiedBy As String) Implements Plugin.IPluginHost.ShowNewNotesAlert
        Notify(Plugin.PluginNames.NOTES, 1, True)
    End Sub
    Public Sub ShowReminderNotification(key As String, msg As String) Implements Plugin.IPluginHost.ShowReminderNotification
        Notify(Plugin.PluginNames.MEETING, 1, True)
    End Sub
    ''' <summary>The Mail tab counts the mails alerted that the mail log (018's, this month's table) still holds unread.</summary>
    Public Sub ChangeUnreadMailCount() Implements Plugin.IPluginHost.ChangeUnreadMailCount
        _unreadMails.RemoveWhere(Function(id) Not If(BELREDOR.File.DBHelper.OMLOGDB?.GetMail(BELREDOR.File.DBHelper.GetTableName(Now), id)?.IsUnread, True))
        Notify(Plugin.PluginNames.MAIL, _unreadMails.Count)
    End Sub
    ' The chat windows keep no recent-chats grid.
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
    ''' <summary>Opens the chat (a group chat's when one of that key is open, else the user's); a file path asked to
    ''' be sent is offered as a file, another text goes into the text box or out at once.</summary>
    Public Sub OpenChatForm(key As String, msg As String, send As Boolean, chatType As String, fileName As String, modifiedDate As Date) Implements Plugin.IPluginHost.OpenChatForm
        Dim frm = If(FindGroupChat(key), ChatWindow(key))
        If send AndAlso IO.File.Exists(msg) Then frm.SendFile(msg) Else If Not String.IsNullOrEmpty(msg) Then frm.SetMessage(msg, send)
        frm.SetMeActive()
    End Sub
    Public Sub OpenChatWindow(key As String) Implements Plugin.IPluginHost.OpenChatWindow
        ChatWindow(key).SetMeActive()
    End Sub
    Public Sub OpenGroupchatForm(moduleType As String, groupChatKey As String, title As String, subject As String, users As String, Optional remoteServerID As Long = 0) Implements Plugin.IPluginHost.OpenGroupchatForm
        GroupChatWindow(groupChatKey, title).SetMeActive()
        If Not String.IsNullOrEmpty(users) Then InviteToGroupChat(groupChatKey, users)
    End Sub
    Public Function GetGroupChatForm(groupChatKey As String) As Object Implements Plugin.IPluginHost.GetGroupChatForm
        Return FindGroupChat(groupChatKey)
    End Function
    Public Function IsGroupChatFormExsits(groupChatKey As String) As Boolean Implements Plugin.IPluginHost.IsGroupChatFormExsits
        Return FindGroupChat(groupChatKey) IsNot Nothing
    End Function
    Public Sub ShowChatForm(userKeys As String, msg As String) Implements Plugin.IPluginHost.ShowChatForm
        ChatWindow(userKeys).SetMessage(msg, False)
    End Sub
    ''' <summary>A new group chat of the users (keys), with the message in its text box.</summary>
    Public Sub ShowGroupChatForm(users As Object, msg As String) Implements Plugin.IPluginHost.ShowGroupChatForm
        Dim key = CurrentUser.JKey.Server & "_" & Guid.NewGuid().ToString("N")
        OpenGroupchatForm(String.Empty, key, Nothing, Nothing, String.Join(";", CType(users, IEnumerable).Cast(Of Object)()))
        FindGroupChat(key).SetMessage(msg, False)
    End Sub
    Public Sub AddUsersToGroupChat(groupChatKey As String, users As String) Implements Plugin.IPluginHost.AddUsersToGroupChat
        InviteToGroupChat(groupChatKey, users)
    End Sub
    Public Sub RemoveUserFromGroupChat(groupChatKey As String, userName As String) Implements Plugin.IPluginHost.RemoveUserFromGroupChat
        RemoveFromGroupChat(groupChatKey, userName)
    End Sub
    ''' <summary>A task's change (its Assignee, by user id, or its Status) is shown in its open room window.</summary>
    Public Sub UpdateInPluginGroupChat(groupChatKey As String, attribute As String, value As String, arg As String) Implements Plugin.IPluginHost.UpdateInPluginGroupChat
        If attribute = "Assignee" Then value = If(GetUser(CLng(Val(value)))?.DisplayName, value)
        FindGroupChat(groupChatKey)?.AddLine(attribute, value)
    End Sub
    ''' <summary>The answer to a message (an announcement) starts, in the chat with its sender, with the message it answers.</summary>
    Public Sub ShowReplyMessage(userID As Long, messageID As String, msg As String, receivedDate As Object) Implements Plugin.IPluginHost.ShowReplyMessage
        ChatWindow(CStr(userID)).SetMessage(msg & Environment.NewLine, False)
    End Sub
    Public Sub AddPluginReplaceMessage(key As String, pattern As String, callback As Plugin.PluginReplaceMessageDelegate) Implements Plugin.IPluginHost.AddPluginReplaceMessage
        _replaceMessages(key) = New KeyValuePair(Of String, Plugin.PluginReplaceMessageDelegate)(pattern, callback)
    End Sub
    ''' <summary>A plug-in's link in a message (the Desk's "OD#1234") acts: each plug-in whose pattern matches message gets the
    ''' matched text. Returns whether one did.</summary>
    Public Function RunPluginReplaceMessage(message As String) As Boolean
        Dim found = False
        For Each r In _replaceMessages.Values.ToList()
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(message, r.Key)
                r.Value.Invoke(m.Value)
                found = True
            Next
        Next
        Return found
    End Function
    Public Sub RemovePluginReplaceMessage(key As String) Implements Plugin.IPluginHost.RemovePluginReplaceMessage
        _replaceMessages.Remove(key)
    End Sub
    ''' <summary>Calls back with the user of userID as a message from that user whose Id is the approver's, from the
    ''' company's user list (every user of the company, see the roster's usersasfile).</summary>
    Public Sub RequestDeniedUser(userID As String, callback As Plugin.PluginArgDelegate, Optional approverID As String = "") Implements Plugin.IPluginHost.RequestDeniedUser
        Dim u = GetUser(CLng(Val(userID)))
        If u IsNot Nothing Then callback(New protocol.client.Message With {.Id = approverID, .From = u.JKey})
    End Sub
    Public Function GetNewRecentUserKeys() As String() Implements Plugin.IPluginHost.GetNewRecentUserKeys
        Return New String() {}
    End Function
    ''' <summary>Keeps a message composed while the server is disconnected (a mail or announcement) in the log database's
    ''' offline store, from the fields in the order the callers give them (002 SavetosendServer).</summary>
    Public Sub Saveofflinemsg(ParamArray args As Object()) Implements Plugin.IPluginHost.Saveofflinemsg
        BELREDOR.File.DBHelper.OMLOGDB.AddOfflineMsg(New OMDB.DTO.OfflineMessage With {
            .CreatedTime = CDate(args(0)), .FromID = CLng(args(1)), .UserID = CLng(args(2)), .ToName = CStr(args(3)), .FromName = CStr(args(4)),
            .MessageID = CStr(args(5)), .Message = CStr(args(6)), .Subject = CStr(args(8)), .Priority = CStr(args(9)), .IsAnnouncement = CBool(args(12)),
            .IsMail = CBool(args(13)), .FilesAttached = CStr(args(15)), .AutoClose = CStr(args(21)), .CCusers = CStr(args(23)), .Plugin = CStr(args(24)), .Serverkey = CStr(args(25))})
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
        Return My.Settings.SpellCheck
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
        ' IsManagerForAll is the 13th field from the end.
        Return DetailSet(-13)
    End Function
    ''' <summary>A user new to this computer: the program started with no data store yet (the plug-ins then ask for the notes as a file).</summary>
    Private ReadOnly _newUser As Boolean = Not IO.File.Exists(IO.Path.Combine(AppDataPath, "om.db"))
    Public Function IsAmNewUser() As Boolean Implements Plugin.IPluginHost.IsAmNewUser
        Return _newUser
    End Function
    Public Function IsCloseInactiveChat() As Boolean Implements Plugin.IPluginHost.IsCloseInactiveChat
        ' No field of the sign-in details carries it.
        Return False
    End Function
    Public Function IsCloseInactiveChatMin() As Integer Implements Plugin.IPluginHost.IsCloseInactiveChatMin
        ' No field of the sign-in details carries it.
        Return 0
    End Function
    Public Function IsConvertToNetworkPath() As Boolean Implements Plugin.IPluginHost.IsConvertToNetworkPath
        ' No field of the sign-in details carries it.
        Return False
    End Function
    Public Function IsCreateGroupchatEnabled() As Boolean Implements Plugin.IPluginHost.IsCreateGroupchatEnabled
        ' CreateGroupchat is the 4th field from the end.
        Return DetailSet(-4)
    End Function
    Public Function IsDisallowPaste() As Boolean Implements Plugin.IPluginHost.IsDisallowPaste
        Return DetailSet(33)
    End Function
    Public Function IsDisplayMobileStatusOnline() As Boolean Implements Plugin.IPluginHost.IsDisplayMobileStatusOnline, IUserHost.IsMobileStatusOnline
        Return DetailSet(22)
    End Function
    Public Function IsFileBlock() As Boolean Implements Plugin.IPluginHost.IsFileBlock
        ' The user's BlockFile.
        Return DetailSet(13)
    End Function
    Public Function IsHideCalendarMonthViewDisplay() As Boolean Implements Plugin.IPluginHost.IsHideCalendarMonthViewDisplay
        ' No field of the sign-in details carries it.
        Return False
    End Function
    Public Function IsMailEnabled() As Boolean Implements Plugin.IPluginHost.IsMailEnabled
        ' No field of the sign-in details carries it.
        Return True
    End Function
    Public Function IsMaxUsers() As Boolean Implements Plugin.IPluginHost.IsMaxUsers
        ' No field of the sign-in details carries it.
        Return False
    End Function
    Public Function IsOboEnabled() As Boolean Implements Plugin.IPluginHost.IsOboEnabled
        ' No field of the sign-in details carries it.
        Return False
    End Function
    Public Function IsRightSidePluginEnabled() As Boolean Implements Plugin.IPluginHost.IsRightSidePluginEnabled
        ' No field of the sign-in details carries it.
        Return False
    End Function
    Public Function IsSaveFileOnServer() As Boolean Implements Plugin.IPluginHost.IsSaveFileOnServer
        ' The company's IsSaveFile (its files kept on the server).
        Return DetailSet(27)
    End Function
    Public Function IsTaskEnabled() As Boolean Implements Plugin.IPluginHost.IsTaskEnabled
        ' No field of the sign-in details carries it.
        Return True
    End Function
    Public Function IsWorkflowEnabled() As Boolean Implements Plugin.IPluginHost.IsWorkflowEnabled
        ' EnableWorkflow is the 2nd field from the end.
        Return DetailSet(-2)
    End Function
    Public Function ShowDepartments() As Boolean Implements Plugin.IPluginHost.ShowDepartments
        ' No field of the sign-in details carries it.
        Return False
    End Function
    ''' <summary>Whether field i of the sign-in details (counted from the end where i is negative) is set ("1").</summary>
    Private Function DetailSet(i As Integer) As Boolean
        If i < 0 Then i += _signInDetails.Length
        Return i >= 0 AndAlso i < _signInDetails.Length AndAlso _signInDetails(i) = "1"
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
        If CurrentUser IsNot Nothing AndAlso String.Equals(CurrentUser.Name, usern, StringComparison.OrdinalIgnoreCase) Then Return CurrentUser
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
    ''' <summary>0 before sign-in (the task plug-in's timer asks early).</summary>
    Public Function UserID() As Long Implements IUserHost.UserID
        Return If(CurrentUser?.UserId, 0)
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
