Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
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

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _received As New BlockingCollection(Of Node)
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New RecordingModule
    Private _tcp As TcpClient
    Private _net As NetworkStream
    Private _signIn As Task(Of String)

    Public Sub New()
        _listener.Start()
        _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Task"}, .Module = _module})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Client.CloseConnection()
        _tcp?.Close()
        _listener.Stop()
    End Sub

    Private Function NextNode() As Node
        Dim n As Node = Nothing
        Assert.True(_received.TryTake(n, 10000), "the client sent nothing")
        Return n
    End Function

    Private Sub Send(xml As String)
        Dim b As Byte() = Encoding.UTF8.GetBytes(xml)
        _net.Write(b, 0, b.Length)
    End Sub

    Private Sub SendHeader(features As String)
        Assert.IsType(Of BaseStream)(NextNode())
        Send("<stream:stream xmlns=""jabber:client"" xmlns:stream=""http://etherx.jabber.org/streams"" from=""srv"" id=""s1"">" &
             "<stream:features>" & features & "</stream:features>")
    End Sub

    Private Sub Answer(payload As String)
        Send(String.Format("<iq type=""result"" id=""{0}"">{1}</iq>", Assert.IsType(Of IQ)(NextNode()).Id, payload))
    End Sub

    ''' <summary>Starts the host's sign-in and accepts its connection; returns once the client's stream header is read.</summary>
    Private Sub StartSignIn(password As String)
        Dim port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        _signIn = Threading.Tasks.Task.Run(Function() _host.SignIn("127.0.0.1", port, "ann", password))
        _tcp = _listener.AcceptTcpClient()
        _net = _tcp.GetStream()
        Dim parser As New PacketStream()
        AddHandler parser.OnStreamStart, Sub(s, e) _received.Add(e)
        AddHandler parser.OnStreamElement, Sub(s, e) _received.Add(e)
        Dim reader As New Thread(Sub()
                                     Dim buf(1023) As Byte
                                     Try
                                         Dim n As Integer = _net.Read(buf, 0, buf.Length)
                                         While n > 0
                                             parser.Push(buf, 0, n)
                                             n = _net.Read(buf, 0, buf.Length)
                                         End While
                                     Catch ex As Exception
                                     End Try
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        SendHeader("<mechanisms xmlns=""urn:ietf:params:xml:ns:xmpp-sasl""><mechanism>CUSTOM-AUTH</mechanism></mechanisms>")
        Assert.IsType(Of protocol.stream.Auth)(NextNode())
    End Sub

    Private Function SignInResult() As String
        Assert.True(_signIn.Wait(20000), "sign-in did not end")
        Return _signIn.Result
    End Function

    <Fact>
    Public Sub SignsInThenKeepsTheRosterAndHandsReceivedMessagesToThePlugins()
        StartSignIn("pw")
        Send("<success xmlns=""urn:ietf:params:xml:ns:xmpp-sasl"" Detail=""1^7^ann^0^Ann Smith""/>")
        SendHeader("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""/>")
        Answer("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""><jid>7@srv/om</jid></bind>")
        Answer("")
        Answer("<query xmlns=""http://jabber.org/protocol/disco#items""/>")
        Assert.Null(SignInResult())
        Assert.True(_module.SignedIn)
        Assert.Same(_host, _module.Host)
        Assert.Equal(7L, BELREDOR.User.UserServices.GetCurrentUserID())
        Assert.Equal("Ann Smith", BELREDOR.User.UserServices.GetCurrentUserDisplayName())

        ' The roster the client asks for after sign-in fills the user directory.
        Answer("<query xmlns=""jabber:iq:roster""><item jid=""9@om"" name=""Bob"" subscription=""both""><group>Sales</group></item></query>")
        Dim waited = SpinWait.SpinUntil(Function() _host.GetUserList().Count = 1, 10000)
        Assert.True(waited, "no users")
        Assert.Equal("Bob", BELREDOR.User.UserServices.GetUser(9).DisplayName)
        Assert.Equal(1, BELREDOR.User.UserServices.GetGroup("Sales").UsersCount)

        Send("<message from=""9@srv/om"" to=""7@srv/om"" type=""chat"" id=""m1""><body>hello</body></message>")
        Dim got As Element = Nothing
        Assert.True(_module.Received.TryTake(got, 10000), "the module got nothing")
        Assert.Equal("hello", Assert.IsType(Of Message)(got).Body)

        ' What a plug-in sends goes out through the connection.
        _host.SendMessage(New Message(New Jid("9@srv"), MessageType.chat, "hi bob"))
        Dim sent As Node
        Do
            sent = NextNode()
        Loop Until TypeOf sent Is Message
        Assert.Equal("hi bob", CType(sent, Message).Body)
    End Sub

    <Fact>
    Public Sub AWrongPasswordEndsTheSignInWithTheServersFailure()
        StartSignIn("wrong")
        Send("<failure xmlns=""urn:ietf:params:xml:ns:xmpp-sasl""><not-authorized/></failure>")
        Assert.Equal("not_authorized", SignInResult())
        Assert.False(_module.SignedIn)
    End Sub

    <Fact>
    Public Sub AnUnreachableServerEndsTheSignInWithTheSocketError()
        Dim port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        _listener.Stop()
        Assert.Equal("ConnectionFailed ConnectionRefused", _host.SignIn("127.0.0.1", port, "ann", "pw"))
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
