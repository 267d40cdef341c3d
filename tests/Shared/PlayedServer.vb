Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.Host
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>The server's side of the client program's connection, played by a test on a socket on 127.0.0.1: it
''' signs the host in as ann (7) through the same steps as the server, and reads what the client sends.</summary>
Public Class PlayedServer
    Implements IDisposable

    Public ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _received As New BlockingCollection(Of Node)
    Private _tcp As TcpClient
    Private _net As NetworkStream
    ''' <summary>How NextNode waits when the plug-in needs the window's timers meanwhile; by default it just waits.</summary>
    Public Pump As Func(Of Func(Of Boolean), Boolean)

    Public Sub New()
        Listener.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _tcp?.Close()
        Listener.Stop()
    End Sub

    Public Sub Send(xml As String)
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(xml)
        _net.Write(b, 0, b.Length)
    End Sub

    Public Function NextNode() As Node
        Dim n As Node = Nothing
        If Pump Is Nothing Then
            Assert.True(_received.TryTake(n, 10000), "the client sent nothing")
        Else
            Assert.True(Pump(Function() _received.TryTake(n, 20)), "the client sent nothing")
        End If
        Return n
    End Function

    ''' <summary>Answers the next iq the client sends.</summary>
    Public Sub Answer(payload As String)
        Dim iq As IQ
        Do
            iq = TryCast(NextNode(), IQ)
        Loop While iq Is Nothing
        Send(String.Format("<iq type=""result"" id=""{0}"">{1}</iq>", iq.Id, payload))
    End Sub

    Public Sub SendHeader(features As String)
        Assert.IsType(Of BaseStream)(NextNode())
        Send("<stream:stream xmlns=""jabber:client"" xmlns:stream=""http://etherx.jabber.org/streams"" from=""srv"" id=""s1"">" &
             "<stream:features>" & features & "</stream:features>")
    End Sub

    ''' <summary>The next message the client sends with this cmd.</summary>
    Public Function NextMessage(cmd As String) As Message
        Do
            Dim m = TryCast(NextNode(), Message)
            If m IsNot Nothing AndAlso m.GetAttribute("cmd") = cmd Then Return m
        Loop
    End Function

    ''' <summary>Starts the host's sign-in and accepts its connection; returns once the client has asked to authenticate.</summary>
    Public Function StartSignIn(host As PluginHost, password As String) As Tasks.Task(Of String)
        Dim signIn = Tasks.Task.Run(Function() host.SignIn("127.0.0.1", Port, "ann", password))
        _tcp = Listener.AcceptTcpClient()
        _net = _tcp.GetStream()
        Dim parser As New PacketStream()
        AddHandler parser.OnStreamStart, Sub(s, e) _received.Add(e)
        AddHandler parser.OnStreamElement, Sub(s, e) _received.Add(e)
        Dim reader As New Thread(Sub()
                                     Dim buf(4095) As Byte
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
        Return signIn
    End Function

    ''' <summary>Accepts the password: success (with the sign-in details), bind, session and the service list, as the server answers them.</summary>
    Public Sub Accept(signIn As Tasks.Task(Of String), Optional details As String = "1^7^ann^0^Ann Smith")
        Send("<success xmlns=""urn:ietf:params:xml:ns:xmpp-sasl"" Detail=""" & details & """/>")
        SendHeader("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""/>")
        Answer("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""><jid>7@srv/om</jid></bind>")
        Answer("")
        Answer("<query xmlns=""http://jabber.org/protocol/disco#items""/>")
        ' The plug-ins granted to the user (cmd 87): the answer lists none, so the host runs all of its plug-ins. What
        ' the client sent before the request stays to be read.
        Dim before As New List(Of Node)
        Dim n = NextNode()
        While Not (TypeOf n Is Message AndAlso CType(n, Message).GetAttribute("cmd") = "87")
            before.Add(n)
            n = NextNode()
        End While
        before.ForEach(AddressOf _received.Add)
        Send("<message type=""custom"" cmd=""87""/>")
        Assert.True(signIn.Wait(20000), "sign-in did not end")
        Assert.Null(signIn.Result)
    End Sub

    Public Sub SignIn(host As PluginHost)
        Accept(StartSignIn(host, "pw"))
    End Sub
End Class
