Imports System.Collections.Concurrent
Imports BELREDOR.Client
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports Message = BELREDOR.Packet.protocol.client.Message
Imports Xunit

''' <summary>The server program's jobs beyond a plain chat: presence and offline messages (its own server, as ServerRunTests).</summary>
Public Class ServerJobsTests
    Implements IClassFixture(Of ServerProcess), IClassFixture(Of DirectoryProcess)

    Private ReadOnly _users As ServerRunTests
    Private ReadOnly _server As ServerProcess

    Public Sub New(server As ServerProcess, directory As DirectoryProcess)
        _server = server
        _users = New ServerRunTests(server)
    End Sub

    ''' <summary>Each test has its own company (the directory's users join the first): the server lets a company without a
    ''' key sign in 3 users at once (DirectorySignInTests checks the refusal of a fourth).</summary>
    Private Function SignIn(name As String, company As String) As XMPPClient
        Return ServerRunTests.SignIn(_users.CompanyUser(name, company), name & "-pw")
    End Function

    <Fact>
    Public Sub ASignedInUserSeesTheOthersPresence()
        Dim presences As New BlockingCollection(Of Presence)
        ' Two directory users, each signing in for the first time.
        Dim ann = ServerRunTests.SignIn("ann", "ann-secret")
        AddHandler ann.OnPresence, Sub(s, p) presences.Add(p)
        Dim ben = ServerRunTests.SignIn("ben", "ben-secret")
        Dim seen As Presence = Nothing
        Do
            Assert.True(presences.TryTake(seen, 30000), "ann saw no presence of ben")
        Loop Until seen.From IsNot Nothing AndAlso seen.From.Bare = ben.UserKey
        ben.Close()
        ann.Close()
    End Sub

    ''' <summary>
    ''' A message for a user who is not signed in, sent as the offline kind (mt = Process_OfflineMessage, From set
    ''' as the clients' command messages set it), is kept by the log role in the database and handed to that user
    ''' when it signs in: its roster request makes the contact role ask the log role for the user's offline messages.
    ''' </summary>
    <Fact>
    Public Sub AnOfflineMessageReachesItsUserAtTheNextSignIn()
        Dim lea = SignIn("lea", "Off")
        Dim maxID = _users.CompanyUserID(_users.CompanyUser("max", "Off"))
        Dim maxKey = String.Format("{0}@{1}", maxID, New Jid(lea.UserKey).Server)
        Dim m As New Message With {.Type = MessageType.data, .From = New Jid(lea.UserKey), .To = New Jid(maxKey), .Body = "while you were out"}
        m.SetAttribute("mt", CInt(BELREDOR.ValvaTec.Commands.CTF.Process_OfflineMessage))
        lea.Send(m)
        Using db As New BELREDOR.CALTANIA.Entity.ServerDbContext(BELREDOR.CALTANIA.LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
            Dim until = Date.Now.AddSeconds(30)
            While Not db.om_offline_message.Any(Function(r) r.to_id = maxID) AndAlso Date.Now < until
                Threading.Thread.Sleep(500)
            End While
        End Using
        Dim inbox As New BlockingCollection(Of Message)
        Dim max = ServerRunTests.SignIn("max", "max-pw", inbox)
        Dim got As Message = Nothing
        Do
            Assert.True(inbox.TryTake(got, 30000), "max received no offline message")
        Loop Until got.Body = "while you were out"
        Assert.Equal(lea.UserKey, got.From.Bare)
        max.Close()
        lea.Close()
    End Sub
End Class
