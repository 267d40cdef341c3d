Imports System.Collections.Concurrent
Imports System.Threading
Imports BELREDOR.Host
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>A plug-in module that records what the host gives it.</summary>
Public Class RecordingModule
    Implements Plugin.IModule
    Public ReadOnly Received As New BlockingCollection(Of Element)
    Public Host As Plugin.IPluginHost
    Public SignedIn As Boolean

    Public Sub Init(pluginHost As Plugin.IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements Plugin.IModule.Init
        Host = pluginHost
    End Sub
    Public Sub Init(appDataPath As String, omDBPath As String, omLogDBPath As String, emojipath As String, savechatlog As Boolean, savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean) Implements Plugin.IModule.Init
    End Sub
    Public Sub SignIn() Implements Plugin.IModule.SignIn
        SignedIn = True
    End Sub
    Public Sub OnReceived(e As Element) Implements Plugin.IModule.OnReceived
        Received.Add(e)
    End Sub
    Public Sub Close() Implements Plugin.IModule.Close
    End Sub
    Public Sub SignOff() Implements Plugin.IModule.SignOff
    End Sub
    Public Sub Disconnect() Implements Plugin.IModule.Disconnect
    End Sub
    Public Sub Enabled(appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements Plugin.IModule.Enabled
    End Sub
    Public Sub Disabled() Implements Plugin.IModule.Disabled
    End Sub
    Public Sub DelayExecute() Implements Plugin.IModule.DelayExecute
    End Sub
    Public Sub MoreDelayExecute() Implements Plugin.IModule.MoreDelayExecute
    End Sub
    Public Sub LongDelayExecute() Implements Plugin.IModule.LongDelayExecute
    End Sub
    Public Function GetTabInfo(key As String, Optional includeUsers As Boolean = False) As Plugin.PluginTabInfo Implements Plugin.IModule.GetTabInfo
        Return Nothing
    End Function
    Public Function GetNotificationCount(key As String, arg As String, ByRef css As String) As Object Implements Plugin.IModule.GetNotificationCount
        Return Nothing
    End Function
    Public Function GetOtherInfo() As Plugin.PluginOtherInfo Implements Plugin.IModule.GetOtherInfo
        Return Nothing
    End Function
End Class

''' <summary>The client host against a socket on 127.0.0.1 where the test plays the server.</summary>
Public Class HostTests
    Implements IDisposable

    Private ReadOnly _server As New PlayedServer
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New RecordingModule

    Public Sub New()
        _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Task"}, .Module = _module})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Client.CloseConnection()
        _server.Dispose()
    End Sub

    Private Function SignInResult(signIn As Threading.Tasks.Task(Of String)) As String
        Assert.True(signIn.Wait(20000), "sign-in did not end")
        Return signIn.Result
    End Function

    <Fact>
    Public Sub SignsInThenKeepsTheRosterAndHandsReceivedMessagesToThePlugins()
        _server.SignIn(_host)
        Assert.True(_module.SignedIn)
        Assert.Same(_host, _module.Host)
        Assert.Equal(7L, BELREDOR.User.UserServices.GetCurrentUserID())
        Assert.Equal("Ann Smith", BELREDOR.User.UserServices.GetCurrentUserDisplayName())

        ' The roster the client asks for after sign-in fills the user directory.
        _server.Answer("<query xmlns=""jabber:iq:roster""><item jid=""9@om"" name=""Bob"" subscription=""both""><group>Sales</group></item></query>")
        Dim waited = SpinWait.SpinUntil(Function() _host.GetUserList().Count = 1, 10000)
        Assert.True(waited, "no users")
        Assert.Equal("Bob", BELREDOR.User.UserServices.GetUser(9).DisplayName)
        Assert.Equal(1, BELREDOR.User.UserServices.GetGroup("Sales").UsersCount)
        ' A plug-in asking for a user it lacks (the leave approvers) is called back with that user, for the approver it names.
        Dim found As Message = Nothing
        _host.RequestDeniedUser("9", Sub(m) found = m, "5")
        Assert.Equal("5", found.Id)
        Assert.Equal("9@om", found.From.Bare)

        _server.Send("<message from=""9@srv/om"" to=""7@srv/om"" type=""chat"" id=""m1""><body>hello</body></message>")
        Dim got As Element = Nothing
        Assert.True(_module.Received.TryTake(got, 10000), "the module got nothing")
        Assert.Equal("hello", Assert.IsType(Of Message)(got).Body)

        ' What a plug-in sends goes out through the connection.
        _host.SendMessage(New Message(New Jid("9@srv"), MessageType.chat, "hi bob"))
        Dim sent As Node
        Do
            sent = _server.NextNode()
        Loop Until TypeOf sent Is Message
        Assert.Equal("hi bob", CType(sent, Message).Body)
    End Sub

    ''' <summary>A partner server's change notice (cmd 254 marked rsid: it reached the user's session there) leaves the list
    ''' as it is; this server's own one changes it.</summary>
    <Fact>
    Public Sub APartnerServersChangeNoticeLeavesTheUserListAsItIs()
        _server.SignIn(_host)
        _server.Answer("<query xmlns=""jabber:iq:roster""><item jid=""9@om"" name=""Eva Evans"" subscription=""both""><group>Finance</group></item></query>")
        Assert.True(SpinWait.SpinUntil(Function() _host.GetUserList().Count = 1, 10000), "no users")
        _server.Send("<message type=""headline"" cmd=""254"" process=""UPDATEUSER"" rsid=""1"" cid=""1"" key=""Ben Baker^9@ ^Sales^^0^""/>")
        _server.Send("<message type=""headline"" cmd=""254"" process=""UPDATEUSER"" cid=""1"" key=""Ann Archer^6@ ^Sales^^0^""/>")
        Assert.True(SpinWait.SpinUntil(Function() _host.GetUserList().Count = 2, 10000), "this server's notice")
        Assert.Equal("Eva Evans", _host.GetUser(9).DisplayName)
    End Sub

    <Fact>
    Public Sub AWrongPasswordEndsTheSignInWithTheServersFailureAndARetrySignsIn()
        Dim signIn = _server.StartSignIn(_host, "wrong")
        _server.Send("<failure xmlns=""urn:ietf:params:xml:ns:xmpp-sasl""><not-authorized/></failure>")
        Assert.Equal("not_authorized", SignInResult(signIn))
        Assert.False(_module.SignedIn)
        ' The refused attempt's connection ends with the retry: its Disconnected is not the retry's status.
        _server.SignIn(_host)
        Assert.True(_module.SignedIn)
    End Sub

    <Fact>
    Public Sub AnUnreachableServerEndsTheSignInWithTheSocketError()
        Dim port = _server.Port
        _server.Listener.Stop()
        Assert.Equal("ConnectionFailed ConnectionRefused", _host.SignIn("127.0.0.1", port, "ann", "pw"))
        ' An empty port (0) is refused at once.
        Assert.Equal("ConnectionFailed", _host.SignIn("127.0.0.1", 0, "ann", "pw"))
    End Sub

    ''' <summary>The company's settings come from the sign-in details (Login_Process's fields), and again from the server's
    ''' answer when its change notice (cmd 254) says CLIENTSETTINGS.</summary>
    <Fact>
    Public Sub CompanySettingsComeFromTheSignInDetailsAndAgainOnCLIENTSETTINGS()
        Dim d = Enumerable.Repeat("0", 59).ToArray()
        d(1) = "7" : d(4) = "Ann Smith" : d(13) = "1" : d(33) = "1"
        _server.Accept(_server.StartSignIn(_host, "pw"), String.Join("^", d))
        Assert.True(_host.IsFileBlock())
        Assert.True(_host.IsDisallowPaste())
        Assert.False(_host.IsDisplayMobileStatusOnline())
        _server.Send("<message type=""headline"" cmd=""254"" process=""CLIENTSETTINGS"" cid=""1"" key=""""/>")
        _server.NextMessage("1039")
        _server.Send("<message type=""custom"" cmd=""1039""><body>^^1^1^1^1^1^1^1^1^0</body></message>")
        Assert.True(SpinWait.SpinUntil(Function() _host.IsDisplayMobileStatusOnline(), 10000))
    End Sub

    ''' <summary>A new mail raises the Mail tab's alert and its new-mail alert: the tab counts the mail once.</summary>
    <Fact>
    Public Sub TheMailTabCountsUnreadMailsNotAlerts()
        Dim mail As New PluginHost.LoadedPlugin With {.Names = {"Mail"}, .Module = New RecordingModule}
        _host.AddPlugin(mail)
        For Each id In {"m1", "m2"}
            _host.SetAlertIcon("Mail", True, False, False, False)
            _host.ShowNewMailAlert(id)
        Next
        Assert.Equal(2, mail.Notifications)
    End Sub

    <Fact>
    Public Sub BeforeSignInTheHostAnswersThePluginsAndOpensItsScreensAndThePluginsLinks()
        Assert.Equal(0L, _host.UserID())
        Assert.True(_host.GetSpellCheck())
        Dim shown As New List(Of String)
        AddHandler _host.ScreenShown, Sub(name) shown.Add(name)
        _host.ShowSettings()
        _host.ShowPluginInformation()
        Assert.Equal({"Settings", "Information"}, shown)
        ' The Desk's ticket link (DeskModule.Enabled) acts on a message's text.
        Dim opened As String = Nothing
        _host.AddPluginReplaceMessage("TicketOpen", "OD\#(?<TCode>\d*)", Sub(m) opened = m)
        Assert.True(_host.RunPluginReplaceMessage("see OD#1234 please"))
        Assert.Equal("OD#1234", opened)
    End Sub

    <Fact>
    Public Sub SendMessageToMyPluginReachesTheModuleByItsPluginName()
        Dim e As New Message With {.Body = "sync"}
        _host.SendMessageToMyPlugin("Task", e)
        Dim got As Element = Nothing
        Assert.True(_module.Received.TryTake(got, 0))
        Assert.Same(e, got)
    End Sub
End Class
