Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.Drive
Imports BELREDOR.Host
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports Xunit
Imports ServerCAD = BELREDOR.ValvaTec.Commands.CAD
Imports PMessage = BELREDOR.Packet.protocol.client.Message
Imports PIQ = BELREDOR.Packet.protocol.client.IQ

''' <summary>The drive's requests from the signed-in client program, read where the test plays the server on 127.0.0.1.</summary>
Public Class DriveCommandTests
    Implements IDisposable

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _received As New BlockingCollection(Of Node)
    Private ReadOnly _host As New PluginHost
    Private _tcp As TcpClient
    Private _net As NetworkStream

    Public Sub New()
        _listener.Start()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(GetType(DriveFilesModule).Assembly.Location, IO.Path.Combine(folder, "BELREDOR.Drive.dll"))
        _host.LoadPlugins(folder)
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
        Send(String.Format("<iq type=""result"" id=""{0}"">{1}</iq>", Assert.IsType(Of PIQ)(NextNode()).Id, payload))
    End Sub

    Private Sub SignIn()
        Dim port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim signIn = Tasks.Task.Run(Function() _host.SignIn("127.0.0.1", port, "ann", "pw"))
        _tcp = _listener.AcceptTcpClient()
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
        Send("<success xmlns=""urn:ietf:params:xml:ns:xmpp-sasl"" Detail=""1^7^ann^0^Ann Smith""/>")
        SendHeader("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""/>")
        Answer("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""><jid>7@srv/om</jid></bind>")
        Answer("")
        Answer("<query xmlns=""http://jabber.org/protocol/disco#items""/>")
        Assert.True(signIn.Wait(20000), "sign-in did not end")
        Assert.Null(signIn.Result)
    End Sub

    ''' <summary>The next drive element the client sends (other traffic, such as the roster request, is passed over).</summary>
    Private Function NextDrive(Of T As Element)() As T
        Do
            Dim n = NextNode()
            If TypeOf n Is T AndAlso (CType(n, Element).HasAttribute("cmd") OrElse CType(n, Element).SelectSingleElement("si", True) IsNot Nothing) Then Return CType(n, T)
        Loop
    End Function

    <Fact>
    Public Sub ListUploadDeleteRestoreAndVersionsGoOutWithTheServersCommandCodes()
        SignIn()
        Actions.SendDriveFileRequest(userKey:="7@srv")
        Dim list = NextDrive(Of PMessage)()
        Assert.Equal(CInt(ServerCAD.GetDriveFiles), CInt(list.GetAttribute("cmd")))
        Assert.Equal("15", list.GetAttribute("tmsg"))

        Actions.SendDeleteDriveFileRequest("fk1", userKey:="7@srv")
        Dim del = NextDrive(Of PMessage)()
        Assert.Equal(CInt(ServerCAD.DeleteDriveFile), CInt(del.GetAttribute("cmd")))
        Assert.Equal("fk1", del.Body)

        Actions.ActionExistingfile("restore", "7\fk1\a.txt", isTrash:=True, yearMonth:="202612")
        Dim restore = NextDrive(Of PMessage)()
        Assert.Equal(CInt(ServerCAD.DriveFileAction), CInt(restore.GetAttribute("cmd")))
        Assert.Equal("restore", restore.GetAttribute("dtype"))
        Assert.Equal("202612", restore.GetAttribute("yearmonth"))

        Actions.SendDriveFileVersionsRequest("fk1", userKey:="7@srv")
        Dim versions = NextDrive(Of PMessage)()
        Assert.Equal(CInt(ServerCAD.GetAllDriveFileVersions), CInt(versions.GetAttribute("cmd")))

        ' An upload from the Drive tab offers the file through 018's transfer, marked as a drive file.
        _host.ChangeDriveListTab()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".txt")
        IO.File.WriteAllText(path, "drive")
        Call New FileWorker(CType(_host.GetListForm(), DriveFilesList)).UploadAllFiles(New Jid("7@srv"), {path}, "")
        Dim offer = NextDrive(Of PIQ)()
        Assert.Equal("1", offer.GetAttribute("drivefile"))
        _host.GetListForm().Dispose()
    End Sub
End Class
