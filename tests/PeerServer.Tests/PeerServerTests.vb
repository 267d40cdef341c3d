Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports BELREDOR.Client
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports Message = BELREDOR.Packet.protocol.client.Message
Imports Xunit

''' <summary>The peer-server program (009) started as its README says, with a fresh root folder.</summary>
Public Class PeerServerProcess
    Implements IDisposable
    Public ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "peer-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _process As Process

    Public Sub New()
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELREDOR.PeerServer.exe")
        _process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", exe, Root)) With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", 15222)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
        IO.Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>A LAN peer: 017's XMPPClient in peer mode, signed in to the peer server on 127.0.0.1.</summary>
Public Class Peer
    Implements IDisposable
    Public ReadOnly Client As XMPPClient
    Private ReadOnly _received As New BlockingCollection(Of Packet.protocol.Packet)

    Public Sub New(id As Integer, name As String)
        Client = New XMPPClient With {.ServerIPs = "127.0.0.1:15222", .IsPeerClient = True,
            .MyJid = New Jid(id & "@peer/om"), .Username = name, .Displayname = name, .Groupname = "LAN"}
        Dim signedIn As New ManualResetEventSlim()
        AddHandler Client.OnLogin, Sub(s) signedIn.Set()
        AddHandler Client.OnMessage, Sub(s, m) _received.Add(m)
        AddHandler Client.OnPresence, Sub(s, p) _received.Add(p)
        AddHandler Client.OnIq, Sub(s, iq) _received.Add(iq)
        Client.Connect()
        Assert.True(signedIn.Wait(15000), name & " did not sign in")
    End Sub

    ''' <summary>The first packet of type T with a sender that fits, waiting up to 10 s; others are passed over.</summary>
    Public Function WaitFor(Of T As Packet.protocol.Packet)(fits As Func(Of T, Boolean)) As T
        Dim p As Packet.protocol.Packet = Nothing
        Dim until As Date = Now.AddSeconds(10)
        While _received.TryTake(p, CInt(Math.Max(0, (until - Now).TotalMilliseconds)))
            If TypeOf p Is T AndAlso p.From IsNot Nothing AndAlso fits(DirectCast(p, T)) Then Return DirectCast(p, T)
        End While
        Throw New Xunit.Sdk.XunitException("nothing came for " & Client.MyJid.ToString())
    End Function

    Public Sub Say(toJid As String, text As String, Optional type As MessageType = MessageType.chat)
        Client.Send(New Message With {.To = New Jid(toJid), .Type = type, .Body = text, .Id = Guid.NewGuid().ToString("N")})
    End Sub

    ''' <summary>Enters the group chat room (MUC presence with the muc x element).</summary>
    Public Sub Enter(room As String)
        Dim p As New Presence With {.To = New Jid(room & "/" & Client.Displayname)}
        p.AddChild(New Packet.protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
        Client.Send(p)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.CloseConnection()
    End Sub
End Class

Public Class PeerServerTests
    Implements IClassFixture(Of PeerServerProcess)
    Private ReadOnly _server As PeerServerProcess

    Public Sub New(server As PeerServerProcess)
        _server = server
    End Sub

    <Fact>
    Public Sub TwoPeersSignInAndSeeEachOthersPresence()
        Using ann As New Peer(101, "Ann"), bob As New Peer(102, "Bob")
            Dim annSeen = bob.WaitFor(Of Presence)(Function(p) p.From.User = "101")
            Assert.Equal(PresenceType.available, annSeen.Type)
            Dim bobSeen = ann.WaitFor(Of Presence)(Function(p) p.From.User = "102")
            Assert.Equal(PresenceType.available, bobSeen.Type)
        End Using
    End Sub

    <Fact>
    Public Sub AChatMessageGoesFromOnePeerToTheOther()
        Using ann As New Peer(111, "Ann"), bob As New Peer(112, "Bob")
            ann.Say("112@peer", "hello bob")
            Dim m = bob.WaitFor(Of Message)(Function(x) x.Body IsNot Nothing)
            Assert.Equal("hello bob", m.Body)
            Assert.Equal("111", m.From.User)
        End Using
    End Sub

    <Fact>
    Public Sub AMessagePassedOnAsItCameIsFromThePeerWhoPassedItOn()
        Using ann As New Peer(116, "Ann"), bob As New Peer(117, "Bob"), cat As New Peer(118, "Cat")
            ann.Say("117@peer", "hello bob")
            Dim m = bob.WaitFor(Of Message)(Function(x) x.Body IsNot Nothing)
            m.To = New Jid("118@peer")
            bob.Client.Send(m)
            Dim passed = cat.WaitFor(Of Message)(Function(x) x.Body IsNot Nothing)
            Assert.Equal("117", passed.From.User)
        End Using
    End Sub

    <Fact>
    Public Sub TheChatIsWrittenToTheCsvLogOfBothPeers()
        Using ann As New Peer(121, "Ann"), bob As New Peer(122, "Bob")
            ann.Say("122@peer", "logged line")
            bob.WaitFor(Of Message)(Function(x) x.Body IsNot Nothing)
        End Using
        Dim month As String = Date.UtcNow.ToString("yyyyMM") & ".csv"
        For Each userId As String In {"121", "122"}
            Dim csv As String = IO.Path.Combine(_server.Root, "PeerServer", "ClientLogs", userId, month)
            WaitForFile(csv)
            Assert.Contains("logged line", IO.File.ReadAllText(csv))
        Next
    End Sub

    <Fact>
    Public Sub AMessageToAnOfflinePeerIsDeliveredWhenItSignsIn()
        Using ann As New Peer(131, "Ann")
            ann.Say("132@peer", "while you were away")
            WaitForFile(IO.Path.Combine(_server.Root, "PeerServer", "OfflineMessages", "132", Date.UtcNow.ToString("yyyyMM") & ".csv"))
            Using bob As New Peer(132, "Bob")
                Dim m = bob.WaitFor(Of Message)(Function(x) x.Body IsNot Nothing)
                Assert.Equal("while you were away", m.Body)
                Assert.Equal("131", m.From.User)
            End Using
        End Using
    End Sub

    Private Shared Sub WaitForFile(path As String)
        Dim until As Date = Now.AddSeconds(10)
        While Not IO.File.Exists(path) AndAlso Now < until
            Thread.Sleep(100)
        End While
    End Sub

    <Fact>
    Public Sub AGroupChatReachesTheOtherTwoOfThreePeers()
        Const room As String = "team@conference.peer"
        Using ann As New Peer(141, "Ann"), bob As New Peer(142, "Bob"), carl As New Peer(143, "Carl")
            For Each p In {ann, bob, carl}
                p.Enter(room)
                p.WaitFor(Of Presence)(Function(x) x.From.Bare = room AndAlso x.From.Resource = p.Client.Displayname)
            Next
            ann.Say(room, "hello team", MessageType.groupchat)
            For Each p In {bob, carl}
                Dim m = p.WaitFor(Of Message)(Function(x) x.Body IsNot Nothing)
                Assert.Equal("hello team", m.Body)
                Assert.Equal(MessageType.groupchat, m.Type)
                Assert.Equal(room & "/Ann", m.From.ToString())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AFileOfferedByOnePeerIsReceivedByTheOtherThroughTheProxy()
        Using ann As New Peer(151, "Ann"), bob As New Peer(152, "Bob")
            Dim offer As New Packet.protocol.advanced.SIIq(IqType.set) With {.To = New Jid("152@peer/om"), .Id = "f1"}
            offer.SI.Id = "s1"
            offer.SI.File = New Packet.protocol.advanced.File("notes.txt", 5)
            ann.Client.Send(offer)
            Dim got = bob.WaitFor(Of IQ)(Function(x) x.Id = "f1")
            Assert.Equal("notes.txt", got.SelectSingleElement(Of Packet.protocol.advanced.SI)().File.Name)
            Assert.Equal("151@peer/om", got.From.ToString())

            ' The receiver joins the proxy first (with 018's receiver string), then the sender with the bare hash. The proxy
            ' listens on every address of this machine; the test reaches it on the loopback address at the port it offers.
            Assert.False(String.IsNullOrEmpty(bob.Client.StreamHost))
            Dim host As String = "127.0.0.1", port As Integer = CInt(bob.Client.StreamPort)
            Using receiver = Socks5(host, port, "h1||152@peer||Bob||151@peer/om||151@peer||notes.txt||||0||||m1"),
                  sender = Socks5(host, port, "h1")
                sender.GetStream().Write(Encoding.UTF8.GetBytes("hello"), 0, 5)
                Dim buf(4) As Byte, n As Integer
                receiver.ReceiveTimeout = 10000
                While n < 5
                    n += receiver.GetStream().Read(buf, n, 5 - n)
                End While
                Assert.Equal("hello", Encoding.UTF8.GetString(buf))
            End Using
        End Using
    End Sub

    ''' <summary>A SOCKS5 CONNECT with the destination given as a domain name, as the file clients send.</summary>
    Private Shared Function Socks5(host As String, port As Integer, destination As String) As TcpClient
        Dim tcp As New TcpClient(host, port)
        Dim s = tcp.GetStream()
        s.Write({5, 1, 0}, 0, 3)
        Dim reply(1) As Byte
        s.Read(reply, 0, 2)
        Assert.Equal(CByte(0), reply(1))
        Dim d As Byte() = Encoding.UTF8.GetBytes(destination)
        Dim request As Byte() = New Byte() {5, 1, 0, 3, CByte(d.Length)}.Concat(d).Concat(New Byte() {0, 0}).ToArray()
        s.Write(request, 0, request.Length)
        Dim answer(request.Length - 1) As Byte, n As Integer
        While n < answer.Length
            n += s.Read(answer, n, answer.Length - n)
        End While
        Assert.Equal(CByte(0), answer(1))
        Return tcp
    End Function

    <Fact>
    Public Sub TheProxyClosesAGreetingWithoutItsNoAuthMethod()
        Using tcp As New TcpClient("127.0.0.1", 15223)
            tcp.ReceiveTimeout = 10000
            Dim s = tcp.GetStream()
            s.Write({5, 1, 2}, 0, 3)
            Dim reply(1) As Byte
            s.Read(reply, 0, 2)
            Assert.Equal(CByte(&HFF), reply(1))
            ' No method fits, so the proxy ends the connection instead of waiting for a request.
            Assert.Equal(0, s.Read(reply, 0, 2))
        End Using
    End Sub

    <Fact>
    Public Sub ASignInWithAnotherSaslMechanismOrWithoutItsFieldsIsRefused()
        ' Another mechanism; then the peer's own one with its address alone, without name and group.
        For Each auth In {"mechanism=""ANONYMOUS"">AA==", "mechanism=""CUSTOM-AUTH"">" & Convert.ToBase64String(Encoding.UTF8.GetBytes(vbNullChar & "7@peer/om"))}
            Using tcp As New TcpClient("127.0.0.1", 15222)
                tcp.ReceiveTimeout = 10000
                Dim s = tcp.GetStream()
                Dim received As New StringBuilder()
                Dim sendAndRead = Function(xml As String, expected As String) As String
                                      Dim b As Byte() = Encoding.UTF8.GetBytes(xml)
                                      s.Write(b, 0, b.Length)
                                      Dim buf(1023) As Byte
                                      Dim n As Integer = -1
                                      While n <> 0 AndAlso Not received.ToString().Contains(expected)
                                          n = s.Read(buf, 0, buf.Length)
                                          received.Append(Encoding.UTF8.GetString(buf, 0, n))
                                      End While
                                      Return received.ToString()
                                  End Function
                Assert.Contains("<mechanism>CUSTOM-AUTH</mechanism>", sendAndRead("<stream:stream xmlns:stream=""http://etherx.jabber.org/streams"" xmlns=""jabber:client"" to=""peer"" version=""1.0"">", "</stream:features>"))
                ' The server closes the connection (a read past ReceiveTimeout throws); it never answers with success.
                Assert.DoesNotContain("<success", sendAndRead("<auth xmlns=""urn:ietf:params:xml:ns:xmpp-sasl"" " & auth & "</auth>", "<success"))
            End Using
        Next
    End Sub
End Class
