Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' User A sends a file to user B with 018's FileTransfer on both sides (each in its own AppDomain),
''' through the real LAN peer server (009) started as a program: it relays the offer and answers, and
''' its SOCKS5 proxy joins the two file connections. Its second argument has it offer the proxy at
''' 127.0.0.1, so no byte goes to a LAN address.
''' </summary>
Public Class PeerServerTransferTests
    Implements IDisposable

    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "peerfiles-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _server As Process
    Private ReadOnly _domains As New List(Of AppDomain)

    Public Sub New()
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELREDOR.PeerServer.exe")
        _server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" 127.0.0.1", exe, _dir)) With {.UseShellExecute = False})
        For i = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", 15222)
                    Exit For
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _domains.ForEach(Sub(d) AppDomain.Unload(d))
        _server.Kill()
        _server.WaitForExit()
        IO.Directory.Delete(_dir, True)
    End Sub

    Private Function SignIn(jid As String, name As String) As Peer
        Dim setup = AppDomain.CurrentDomain.SetupInformation
        setup.ApplicationBase = IO.Path.GetDirectoryName(GetType(Peer).Assembly.Location)
        setup.ConfigurationFile = GetType(Peer).Assembly.Location & ".config"
        Dim d = AppDomain.CreateDomain(name, Nothing, setup)
        _domains.Add(d)
        Dim p = CType(d.CreateInstanceAndUnwrap(GetType(Peer).Assembly.FullName, GetType(Peer).FullName), Peer)
        Dim folder = IO.Path.Combine(_dir, name)
        IO.Directory.CreateDirectory(folder)
        Assert.True(p.SignInToPeerServer(jid, name, folder), name & " did not sign in")
        Assert.Equal("127.0.0.1:15223", p.StreamHost())
        Return p
    End Function

    <Fact>
    Public Sub AFileReachesBThroughThePeerServerProxy()
        Dim a = SignIn("201@peer/om", "Ann")
        Dim b = SignIn("202@peer/om", "Bob")
        Dim data(20000) As Byte
        Call New Random(9).NextBytes(data)
        Dim source = IO.Path.Combine(_dir, "report.bin")
        IO.File.WriteAllBytes(source, data)

        a.SendFile("202@peer/om", source)
        Assert.True(b.WaitOffer(), "B got no offer")
        b.Accept()
        Assert.True(b.WaitCompleted(), "B did not finish")
        Assert.True(a.WaitCompleted(), "A did not finish")
        Assert.EndsWith("|False|False|False", a.Outcome())
        Dim outcome = b.Outcome().Split("|"c)
        Assert.Equal({"False", "False", "False"}, outcome.Skip(1))
        Assert.Equal(data, IO.File.ReadAllBytes(outcome(0)))
        Assert.Contains("progress 100", b.Events())
        Assert.Contains("status Sending...", a.Events())
    End Sub

    <Fact>
    Public Sub BDeclinesAnOfferAndTheSenderStops()
        Dim a = SignIn("211@peer/om", "Ann")
        Dim b = SignIn("212@peer/om", "Bob")
        Dim source = IO.Path.Combine(_dir, "notes.txt")
        IO.File.WriteAllText(source, "not wanted")

        a.SendFile("212@peer/om", source)
        Assert.True(b.WaitOffer(), "B got no offer")
        b.Decline()
        Assert.True(b.WaitCompleted(), "B's transfer did not close")
        Assert.EndsWith("|False|True|False", b.Outcome())
        Assert.True(a.WaitCompleted(), "A's transfer did not close")
        Assert.EndsWith("|False|True|False", a.Outcome())
    End Sub
End Class
