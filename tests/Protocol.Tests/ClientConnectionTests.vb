Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.Client
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>017's XMPPClient against a socket on 127.0.0.1 where the test plays the server.</summary>
Public Class ClientConnectionTests
    Private _net As NetworkStream
    Private ReadOnly _received As New BlockingCollection(Of Node)

    Private Function NextNode() As Node
        Dim n As Node = Nothing
        Assert.True(_received.TryTake(n, 10000), "the client sent nothing")
        Return n
    End Function

    Private Sub Send(xml As String)
        Dim b As Byte() = Encoding.UTF8.GetBytes(xml)
        _net.Write(b, 0, b.Length)
    End Sub

    Private Sub SendHeader(features As protocol.stream.Features)
        Send(New Stream With {.From = New Jid("srv"), .Id = "s1", .Features = features}.ToString())
    End Sub

    Private Sub Answer(request As IQ, payload As String)
        Send(String.Format("<iq type=""result"" id=""{0}"">{1}</iq>", request.Id, payload))
    End Sub

    <Fact>
    Public Sub SignsInWithTheSaslMechanismItSendsAndReceivesAMessage()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim client As New XMPPClient With {.ServerIPs = "127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port, .Username = "ann", .Password = "pw"}
        Dim loggedIn As New ManualResetEventSlim()
        Dim message As protocol.client.Message = Nothing
        Dim gotMessage As New ManualResetEventSlim()
        AddHandler client.OnLogin, Sub(s) loggedIn.Set()
        AddHandler client.OnMessage, Sub(s, m)
                                         message = m
                                         gotMessage.Set()
                                     End Sub
        Try
            client.Connect()
            Using tcp As TcpClient = listener.AcceptTcpClient()
                _net = tcp.GetStream()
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
                                             Catch ex As IO.IOException
                                             End Try
                                         End Sub) With {.IsBackground = True}
                reader.Start()

                Assert.IsType(Of BaseStream)(NextNode())
                Dim saslFeatures As New protocol.stream.Features With {.Mechanisms = New protocol.stream.Mechanisms()}
                saslFeatures.Mechanisms.AddChild(New protocol.stream.Mechanism(protocol.stream.MechanismType.CUSTOM_AUTH))
                SendHeader(saslFeatures)

                Dim auth = Assert.IsType(Of protocol.stream.Auth)(NextNode())
                Assert.Equal(protocol.stream.MechanismType.CUSTOM_AUTH, auth.MechanismType)
                Assert.Equal(ControlChars.NullChar & "ann" & ControlChars.NullChar & "pw", auth.TextBase64)
                Send("<success xmlns=""urn:ietf:params:xml:ns:xmpp-sasl""/>")

                ' After success the client opens a new stream and binds its resource.
                Assert.IsType(Of BaseStream)(NextNode())
                SendHeader(New protocol.stream.Features With {.SupportsBind = True})
                Dim bind = Assert.IsType(Of IQ)(NextNode())
                Assert.Equal("om", Assert.IsType(Of protocol.iq.Bind)(bind.Query).Resource)
                Answer(bind, "<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""><jid>ann@srv/om</jid></bind>")
                Dim session = Assert.IsType(Of IQ)(NextNode())
                Assert.IsType(Of protocol.iq.Session)(session.Query)
                Answer(session, "")
                Dim disco = Assert.IsType(Of IQ)(NextNode())
                Answer(disco, "<query xmlns=""http://jabber.org/protocol/disco#items""/>")
                Assert.True(loggedIn.Wait(10000), "no login")
                Assert.True(client.Authenticated)
                Assert.True(client.Binded)

                Send("<message from=""bob@srv/om"" to=""ann@srv/om"" type=""chat"" id=""m7""><body>hello ann</body></message>")
                Assert.True(gotMessage.Wait(10000), "no message")
                Assert.Equal("hello ann", message.Body)
                Assert.Equal("bob@srv", message.From.Bare)
                Assert.Equal(MessageType.chat, message.Type)
            End Using
        Finally
            client.CloseConnection()
            listener.Stop()
        End Try
    End Sub
End Class
