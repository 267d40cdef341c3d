Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports Xunit

''' <summary>
''' User A sends a file to user B with 018's FileTransfer on both sides, each in its own AppDomain. The
''' test plays the server on 127.0.0.1: it passes the stanzas between the two and relays the bytes as
''' a SOCKS5 stream host, pairing the receiver's connection ("hash||...") with the sender's ("hash").
''' </summary>
Public Class TransferTests
    Implements IDisposable

    Private ReadOnly _xmpp As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _relay As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _users As New ConcurrentDictionary(Of String, NetworkStream)
    Private ReadOnly _receivers As New ConcurrentDictionary(Of String, NetworkStream)
    Private ReadOnly _senders As New ConcurrentDictionary(Of String, TcpClient)
    Private ReadOnly _stanzas As New BlockingCollection(Of Element)
    Private ReadOnly _domains As New List(Of AppDomain)
    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "filetests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        _xmpp.Start()
        _relay.Start()
        Dim t As New Thread(AddressOf RelayLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _domains.ForEach(Sub(d) AppDomain.Unload(d))
        _xmpp.Stop()
        _relay.Stop()
        IO.Directory.Delete(_dir, True)
    End Sub

    Private Function SignIn(jid As String) As Peer
        Dim setup = AppDomain.CurrentDomain.SetupInformation
        setup.ApplicationBase = IO.Path.GetDirectoryName(GetType(Peer).Assembly.Location)
        setup.ConfigurationFile = GetType(Peer).Assembly.Location & ".config"
        Dim d = AppDomain.CreateDomain(jid, Nothing, setup)
        _domains.Add(d)
        Dim p = CType(d.CreateInstanceAndUnwrap(GetType(Peer).Assembly.FullName, GetType(Peer).FullName), Peer)
        Dim folder = IO.Path.Combine(_dir, New Jid(jid).User)
        IO.Directory.CreateDirectory(folder)
        p.SignIn(CType(_xmpp.LocalEndpoint, IPEndPoint).Port, CType(_relay.LocalEndpoint, IPEndPoint).Port, jid, folder)
        Dim ns = _xmpp.AcceptTcpClient().GetStream()
        _users(New Jid(jid).Bare) = ns
        Dim parser As New PacketStream()
        AddHandler parser.OnStreamStart, Sub(s, e) Write(ns, Header())
        AddHandler parser.OnStreamElement, Sub(s, e) Route(CType(e, Element), jid)
        Dim reader As New Thread(Sub() Pump(ns, parser)) With {.IsBackground = True}
        reader.Start()
        Return p
    End Function

    Private Shared Function Header() As String
        Dim st As New protocol.client.Stream With {.From = New Jid("srv"), .Id = "s1"}
        Return st.ToString()
    End Function

    Private Shared Sub Pump(ns As NetworkStream, parser As PacketStream)
        Dim buf(4095) As Byte
        Try
            Dim n = ns.Read(buf, 0, buf.Length)
            While n > 0
                parser.Push(buf, 0, n)
                n = ns.Read(buf, 0, buf.Length)
            End While
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Write(ns As NetworkStream, xml As String)
        Dim b = Encoding.UTF8.GetBytes(xml)
        SyncLock ns
            ns.Write(b, 0, b.Length)
        End SyncLock
    End Sub

    ''' <summary>A stanza goes to the user its "to" names, from the user who sent it.</summary>
    Private Sub Route(e As Element, fromJid As String)
        e.SetAttribute("from", fromJid)
        _stanzas.Add(e)
        Dim ns As NetworkStream = Nothing
        If _users.TryGetValue(New Jid(e.GetAttribute("to")).Bare, ns) Then Write(ns, e.ToString())
    End Sub

    Private Sub RelayLoop()
        Try
            While True
                Dim c = _relay.AcceptTcpClient()
                Dim t As New Thread(Sub() Relay(c)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As SocketException
        End Try
    End Sub

    Private Shared Function ReadAll(ns As NetworkStream, count As Integer) As Byte()
        Dim b(count - 1) As Byte, got As Integer
        While got < count
            Dim n = ns.Read(b, got, count - got)
            If n = 0 Then Throw New IO.EndOfStreamException()
            got += n
        End While
        Return b
    End Function

    ''' <summary>SOCKS5 without authentication; the CONNECT request names the transfer as a domain.</summary>
    Private Sub Relay(c As TcpClient)
        Try
            Dim ns = c.GetStream()
            Dim greeting = ReadAll(ns, 2)
            ReadAll(ns, greeting(1))
            ns.Write(New Byte() {5, 0}, 0, 2)
            Dim head = ReadAll(ns, 5)
            Dim rest = ReadAll(ns, head(4) + 2)
            Dim domain = Encoding.UTF8.GetString(rest, 0, head(4))
            ns.Write(New Byte() {5, 0, 0, 3, head(4)}, 0, 5)
            ns.Write(rest, 0, rest.Length)
            Dim hash = domain.Split({"||"}, StringSplitOptions.None)(0)
            If domain.Contains("||") Then
                _receivers(hash) = ns
                ' The receiver closes once it has the whole file; the sender's connection then ends.
                While ns.Read(New Byte(0) {}, 0, 1) > 0
                End While
                Dim sender As TcpClient = Nothing
                If _senders.TryGetValue(hash, sender) Then sender.Close()
            Else
                _senders(hash) = c
                Try
                    ns.CopyTo(_receivers(hash))
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    <Fact>
    Public Sub AFileReachesBThroughTheRelayWithProgress()
        Dim a = SignIn("1@srv/om")
        Dim b = SignIn("2@srv/om")
        Dim data(20000) As Byte
        Call New Random(7).NextBytes(data)
        Dim source = IO.Path.Combine(_dir, "report.bin")
        IO.File.WriteAllBytes(source, data)

        a.SendFile("2@srv/om", source)
        Assert.True(b.WaitOffer(), "B got no offer")
        b.Accept()
        Assert.True(b.WaitCompleted(), "B did not finish")
        Assert.True(a.WaitCompleted(), "A did not finish")
        Assert.EndsWith("|False|False|False", a.Outcome())
        Dim outcome = b.Outcome().Split("|"c)
        Assert.Equal({"False", "False", "False"}, outcome.Skip(1))
        Assert.Equal(data, IO.File.ReadAllBytes(outcome(0)))
        Assert.Contains("status Receiving...", b.Events())
        Assert.Contains("progress 100", b.Events())
        Assert.Contains("status Sending...", a.Events())
        Assert.Contains("status Waiting", a.Events())
    End Sub

    <Fact>
    Public Sub BDeclinesAnOffer()
        Dim a = SignIn("1@srv/om")
        Dim b = SignIn("2@srv/om")
        Dim source = IO.Path.Combine(_dir, "notes.txt")
        IO.File.WriteAllText(source, "not wanted")

        a.SendFile("2@srv/om", source)
        Assert.True(b.WaitOffer(), "B got no offer")
        Dim offer = _stanzas.First(Function(s) s.GetAttribute("to") = "2@srv/om")
        b.Decline()
        Assert.True(b.WaitCompleted(), "B's transfer did not close")
        Assert.EndsWith("|False|True|False", b.Outcome())
        Dim err As Element = Nothing
        For i = 1 To 50
            err = _stanzas.FirstOrDefault(Function(s) s.GetAttribute("type") = "error")
            If err IsNot Nothing Then Exit For
            Thread.Sleep(100)
        Next
        Assert.NotNull(err)
        Assert.Equal("1@srv/om", New Jid(err.GetAttribute("to")).ToString())
        Assert.Equal(offer.GetAttribute("hash"), err.GetAttribute("filekey"))
        Assert.Contains("not-acceptable", err.ToString())
    End Sub

    ''' <summary>
    ''' The server sends B a file B did not ask for in this session: a profile picture (silent) or a
    ''' file kept for B while offline. B takes it unasked and hands it to the download delegate.
    ''' </summary>
    <Theory>
    <InlineData("silent=""true"" downloadprofile=""1""", "profile")>
    <InlineData("offline=""true"" downloadofflinefile=""1""", "offline file")>
    Public Sub BTakesAFileTheServerSends(attributes As String, kind As String)
        Dim b = SignIn("2@srv/om")
        Dim data As Byte() = Encoding.ASCII.GetBytes(New String("p"c, 9000))
        Dim hash = Guid.NewGuid().ToString("N")
        Dim relayPort = CType(_relay.LocalEndpoint, IPEndPoint).Port
        Write(_users("2@srv"), String.Format("<iq type=""set"" id=""f1"" to=""2@srv/om"" from=""srv"" hash=""{0}"" {1}><si xmlns=""http://jabber.org/protocol/si"" id=""s1"" profile=""http://jabber.org/protocol/si/profile/file-transfer""><file xmlns=""http://jabber.org/protocol/si/profile/file-transfer"" name=""me.png"" size=""{2}""/><feature xmlns=""http://jabber.org/protocol/feature-neg""><x xmlns=""jabber:x:data"" type=""form""><field type=""list-single"" var=""stream-method""><option><value>http://jabber.org/protocol/bytestreams</value></option></field></x></feature></si></iq>", hash, attributes, data.Length))
        WaitAnswer("f1")
        Write(_users("2@srv"), String.Format("<iq type=""set"" id=""f2"" to=""2@srv/om"" from=""srv""><query xmlns=""http://jabber.org/protocol/bytestreams"" sid=""s1""><streamhost jid=""proxy.srv"" host=""127.0.0.1"" port=""{0}""/></query></iq>", relayPort))
        WaitAnswer("f2")
        Using tcp As New TcpClient("127.0.0.1", relayPort)
            Dim ns = tcp.GetStream()
            Dim h = Encoding.UTF8.GetBytes(hash)
            ns.Write(New Byte() {5, 1, 0}, 0, 3)
            ReadAll(ns, 2)
            ns.Write(New Byte() {5, 1, 0, 3, CByte(h.Length)}.Concat(h).Concat(New Byte() {0, 0}).ToArray(), 0, h.Length + 7)
            ReadAll(ns, h.Length + 7)
            ns.Write(data, 0, data.Length)
            Assert.True(b.WaitDelivered(), "B handed on nothing")
        End Using
        Dim delivered = b.Events().Single(Function(e) e.StartsWith(kind & " "))
        Assert.Equal(data, IO.File.ReadAllBytes(delivered.Substring(kind.Length + 1)))
    End Sub

    Private Sub WaitAnswer(id As String)
        For i = 1 To 100
            If _stanzas.Any(Function(s) s.GetAttribute("id") = id AndAlso s.GetAttribute("type") = "result") Then Return
            Thread.Sleep(100)
        Next
        Assert.Fail("no answer to " & id)
    End Sub
End Class
