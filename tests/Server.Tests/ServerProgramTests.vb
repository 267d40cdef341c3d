Imports System.Collections.Concurrent
Imports System.Net
Imports BELREDOR.CALTANIA
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>
''' The server program (ServerProcess, the shipped ls.cfg) with 017's clients signed in: message order, the contact
''' role's commands and the chat-log REST call.
''' </summary>
Public Class ServerProgramTests
    Implements IClassFixture(Of ServerProcess), IClassFixture(Of DirectoryProcess)

    Private ReadOnly _server As ServerProcess
    Private ReadOnly _run As ServerRunTests

    Public Sub New(server As ServerProcess, directory As DirectoryProcess)
        _server = server
        _run = New ServerRunTests(server)
    End Sub

    <Fact>
    Public Sub TenQuickMessagesArriveAndAreLoggedInOrder()
        Dim inbox As New BlockingCollection(Of Message)
        ' Two directory users, each signing in for the first time.
        Dim ann = ServerRunTests.SignIn("ann", "ann-secret", inbox)
        Dim ben = ServerRunTests.SignIn("ben", "ben-secret")
        For i = 1 To 10
            ben.Send(New Message With {.Type = MessageType.chat, .To = New Jid(ann.UserKey), .Body = "n" & i})
        Next
        Dim got As New List(Of String)
        Dim m As Message = Nothing
        While got.Count < 10
            Assert.True(inbox.TryTake(m, 30000), "ann received " & String.Join(",", got))
            If m.Body IsNot Nothing AndAlso m.Body.StartsWith("n") Then got.Add(m.Body)
        End While
        Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) "n" & i), got)
        ' The log role writes them to ann's CSV chat log in the same order (OfflineMessages/<company>/<user>/yyyyMM.csv).
        Dim u = New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3"))).GetUser("ann")
        Dim folder = Path.Combine(_server.Folder, "OfflineMessages", CStr(u.CompanyID), CStr(u.UserID))
        Dim logged As String() = {}
        Dim until = Date.Now.AddSeconds(30)
        While logged.Length < 10 AndAlso Date.Now < until
            Threading.Thread.Sleep(500)
            If Directory.Exists(folder) Then logged = Directory.GetFiles(folder, "*.csv").SelectMany(Function(f) File.ReadAllLines(f)).Select(Function(l) l.Split(","c)(5)).Where(Function(b) b.StartsWith("n")).ToArray()
        End While
        Assert.Equal(got, logged)
        ben.Close()
        ann.Close()
    End Sub

    ''' <summary>A line sent to a user just after his sign-in, before his client asks for its roster (held back 3 s),
    ''' reaches him: his connection takes what is sent to him once it is bound.</summary>
    <Fact>
    Public Sub ALineSentJustAfterASignInReachesTheUserBeforeHisRosterRequest()
        Dim inbox As New BlockingCollection(Of Message)
        Dim ben = ServerRunTests.SignIn("ben", "ben-secret")
        Dim ann = ServerRunTests.SignIn("ann", "ann-secret", inbox, holdRoster:=3000)
        ben.Send(New Message With {.Type = MessageType.chat, .To = New Jid(ann.UserKey), .Body = "welcome"})
        Dim m As Message = Nothing
        Do
            Assert.True(inbox.TryTake(m, 30000), "ann received no line")
        Loop Until m.Body = "welcome"
        ben.Close()
        ann.Close()
    End Sub

    ''' <summary>The log role's error (a line to a user whose id is no number) goes to the server's log as the others do, not to a file of its own.</summary>
    <Fact>
    Public Sub AnErrorOfTheLogRoleGoesToTheServersLog()
        Dim ben = ServerRunTests.SignIn("ben", "ben-secret")
        ben.Send(New Message With {.Type = MessageType.chat, .To = New Jid("abc@" & ben.MyJid.Server), .Body = "to nobody"})
        Dim log = Path.Combine(_server.Folder, "BELREDOR.Server.log")
        Dim until = Date.Now.AddSeconds(30)
        ' The log is first written by this error where nothing was logged before it (the update server's answer is not waited for).
        While Not (File.Exists(log) AndAlso File.ReadAllText(log).Contains("*** Error in LogMessage: Conversion from string ""abc""")) AndAlso Date.Now < until
            Threading.Thread.Sleep(500)
        End While
        Assert.Contains("*** Error in LogMessage: Conversion from string ""abc""", File.ReadAllText(log))
        Assert.Empty(Directory.GetFiles(_server.Folder, "Conversion*"))
        ben.Close()
    End Sub

    ''' <summary>A data message as the client listener hands it to the contact role (mt cs); the answer, which goes to dest.</summary>
    Private Shared Function Ask(client As BELREDOR.Client.XMPPClient, inbox As BlockingCollection(Of Message), cmd As Integer, body As String) As Message
        Dim m As New Message With {.Type = MessageType.data, .Body = body}
        m.SetAttribute("mt", CInt(BELREDOR.ValvaTec.Commands.CTF.cs))
        m.SetAttribute("cmd", cmd)
        m.SetAttribute("dest", client.UserKey)
        client.Send(m)
        Dim answer As Message = Nothing
        Do
            Assert.True(inbox.TryTake(answer, 30000), "no answer to cmd " & cmd)
        Loop Until answer.Body IsNot Nothing AndAlso (answer.Body.StartsWith(ChrW(cmd)) OrElse answer.GetAttribute("cmd") = CStr(cmd))
        Return answer
    End Function

    <Fact>
    Public Sub TheContactRoleAnswersSearchProfileAndDepartmentUsers()
        Dim inbox As New BlockingCollection(Of Message)
        Dim jon = ServerRunTests.SignIn(_run.CompanyUser("jon", "Beta"), "jon-pw", inbox)
        Dim kimID = _run.CompanyUserID(_run.CompanyUser("kimberly", "Beta"))
        ' 34, search (requester^text^tag): the count and tag, then each match.
        Assert.StartsWith(ChrW(34) & "1||t1^" & kimID & "^", Ask(jon, inbox, 34, jon.UserKey & "^kimber^t1").Body)
        ' 37, a user's profile (packet id^user id).
        Dim profile = Ask(jon, inbox, 37, jon.UserKey & "^" & kimID).Body
        Assert.StartsWith(ChrW(37) & kimID & "^", profile)
        Assert.Contains("^kimberly^", profile)
        ' 119, the users of the departments named: the request comes back with the list as its body.
        Assert.Contains("||kimberly||Sales||", Ask(jon, inbox, 119, "Sales").Body)
        jon.Close()
    End Sub

    <Fact>
    Public Sub TheChatLogCallReturnsTheStoredLog()
        Dim lee = ServerRunTests.SignIn(_run.CompanyUser("lee", "Gamma"), "lee-pw")
        Dim may = ServerRunTests.SignIn(_run.CompanyUser("may", "Gamma"), "may-pw")
        may.Send(New Message With {.Type = MessageType.chat, .To = New Jid(lee.UserKey), .Body = "minutes attached"})
        Dim company = New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3"))).GetUser("lee").CompanyID
        ' The company has no log path (LP): the call reads the server's own CSV chat log.
        Dim url = $"http://127.0.0.1:14126/ntapi/chatlog?companyId={company}&userID={_run.CompanyUserID("lee")}&chatroomID=0&searchDate={Date.UtcNow:yyyy-MM-dd}"
        Dim body As String
        Dim until = Date.Now.AddSeconds(30)
        Do
            Using web As New WebClient()
                body = web.DownloadString(url)
            End Using
            If body.Contains("minutes attached") OrElse Date.Now > until Then Exit Do
            Threading.Thread.Sleep(1000)
        Loop
        Assert.Contains("minutes attached", body)
        may.Close()
        lee.Close()
    End Sub
End Class

''' <summary>A server whose ls.cfg names a certificate: its three TLS listeners take the ports ls.cfg gives them.</summary>
Public Class ServerTlsPortTests
    <Fact>
    Public Sub TheTlsListenersTakeTheirPortsFromLsCfg()
        Dim ports = {14150, 14151, 14152}
        Using server As New ServerProcess(Sub(folder)
                                              IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.pfx"), Path.Combine(folder, "server.pfx"))
                                              Dim cfg = Path.Combine(folder, "ls.cfg")
                                              IO.File.WriteAllText(cfg, IO.File.ReadAllText(cfg).Replace("</ConfigOpt>", "<ConfigValues Name=""Certificate"" Value=""server.pfx"" /></ConfigOpt>").
                                                  Replace("""14140""", """14150""").Replace("""14141""", """14151""").Replace("""14142""", """14152"""))
                                          End Sub)
            Dim until = Date.Now.AddSeconds(30)
            While Not ports.All(Function(p) ServerProcess.Listens(p)) AndAlso Date.Now < until
                Threading.Thread.Sleep(500)
            End While
            Assert.Equal({True, True, True}, ports.Select(Function(p) ServerProcess.Listens(p)))
        End Using
    End Sub
End Class

''' <summary>A server whose update server (the app setting ServerClientUpdateUri, asked once the contact role is up) takes
''' the request and does not answer: the server's start goes on, and its Web API answers while the request waits.</summary>
Public Class ServerUpdateCheckTests
    <Fact>
    Public Sub TheWebApiAnswersWhileTheUpdateServerKeepsItsAnswer()
        Dim update As New Sockets.TcpListener(IPAddress.Loopback, 0)
        update.Start()
        Try
            Using server As New ServerProcess(Sub(folder)
                                                  Dim cfg = Path.Combine(folder, "BELREDOR.Server.exe.config")
                                                  IO.File.WriteAllText(cfg, IO.File.ReadAllText(cfg).Replace("</configuration>", String.Format(
                                                      "<appSettings><add key=""ServerClientUpdateUri"" value=""http://127.0.0.1:{0}/"" /></appSettings></configuration>", CType(update.LocalEndpoint, IPEndPoint).Port)))
                                              End Sub)
                Dim until = Date.Now.AddSeconds(30)
                While Not ServerProcess.Listens(14126) AndAlso Date.Now < until
                    Threading.Thread.Sleep(500)
                End While
                Assert.True(ServerProcess.Listens(14126), "nothing listens on 127.0.0.1:14126")
            End Using
        Finally
            update.Stop()
        End Try
    End Sub
End Class
