Imports System.Collections.Concurrent
Imports BELREDOR.Packet
Imports BELREDOR.CALTANIA
Imports Xunit

''' <summary>Company users through the code's own directory sign-in (026 GetValidateUser, ValidateActiveDirectory), each
''' test on a server of its own.</summary>
Public Class DirectorySignInTests
    Implements IClassFixture(Of DirectoryProcess)

    Public Sub New(directory As DirectoryProcess)
    End Sub

    Private Shared Function Db(server As ServerProcess) As LSDb
        Return New LSDb(LSDb.SQLiteConnectionString(Path.Combine(server.Folder, "DraleZa.db3")))
    End Function

    <Fact>
    Public Sub AFirstTimeDirectoryUserSignsInAndIsMadeFromItsEntry()
        Using server As New ServerProcess()
            ' The directory refuses a wrong password and finds no unknown name: neither makes a user.
            Assert.Throws(Of Xunit.Sdk.NullException)(Sub() ServerRunTests.SignIn("eva", "wrong"))
            Assert.Throws(Of Xunit.Sdk.NullException)(Sub() ServerRunTests.SignIn("zed", "zed-secret"))
            Assert.Null(Db(server).GetUser("eva"))
            Dim client = ServerRunTests.SignIn("eva", "eva-secret")
            Dim eva = Db(server).GetUser("eva")
            Assert.Equal(eva.UserID & "@", client.UserKey.Substring(0, client.UserKey.IndexOf("@") + 1))
            Assert.Equal({"Eva Evans", "eva@belredor.test", "+1 555 0105", "Accountant", "Finance"}, {eva.DisplayName, eva.Email, eva.MobilePhone, eva.Notes, eva.GroupName})
            Assert.True(eva.IsActiveDirectoryUser)
            client.Close()
        End Using
    End Sub

    ''' <summary>
    ''' A fresh server's directory users join its first company (from its initial data), which has no licence key:
    ''' MainListener.CheckVersionLicense sets gIsExpired, so CompanyCollection.Add lets 3 of them sign in at once and
    ''' refuses a fourth, whom the directory accepted, until one signs out (the sign-out frees the slot at the contact role).
    ''' </summary>
    <Fact>
    Public Sub WithoutAKeyAFourthDirectoryUserIsRefusedUntilOneSignsOut()
        Using server As New ServerProcess()
            Dim clients = {"ann", "ben", "cat"}.Select(Function(n) ServerRunTests.SignIn(n, n & "-secret")).ToList()
            Dim refused = Assert.Throws(Of Xunit.Sdk.NullException)(Sub() ServerRunTests.SignIn("dan", "dan-secret"))
            Assert.Contains("failure", refused.Message)
            Dim companyID = Db(server).GetFirstCompanyID()
            Assert.True(companyID > 0)
            Assert.All({"ann", "ben", "cat", "dan"}, Sub(n) Assert.Equal(companyID, Db(server).GetUser(n).CompanyID.Value))
            clients(0).Close()
            Dim dan As BELREDOR.Client.XMPPClient = Nothing
            Dim until = Date.Now.AddSeconds(20)
            Do
                Threading.Thread.Sleep(500)
                Record.Exception(Sub() dan = ServerRunTests.SignIn("dan", "dan-secret"))
            Loop While dan Is Nothing AndAlso Date.Now < until
            Assert.NotNull(dan)
            dan.Close()
            clients.Skip(1).ToList().ForEach(Sub(c) c.Close())
        End Using
    End Sub

    ''' <summary>A sign-in whose connection closes before the contact role answers it (20 ms after its auth went) leaves
    ''' its seat free: the application role's notice that the connection has gone frees it as a sign-out does.</summary>
    <Fact>
    Public Sub ASignInClosedBeforeItsAnswerLeavesItsSeatFree()
        Using server As New ServerProcess()
            Dim clients = {"ann", "ben"}.Select(Function(n) ServerRunTests.SignIn(n, n & "-secret")).ToList()
            Dim dan As New BELREDOR.Client.XMPPClient With {.ServerIPs = "127.0.0.1:14120", .Username = "dan", .Password = "dan-secret"}
            AddHandler dan.OnSaslStart, Sub(s, e) Threading.Tasks.Task.Delay(20).ContinueWith(Sub(t) dan.CloseConnection())
            dan.Connect()
            ' The directory sign-in made dan: the contact role took his sign-in.
            Dim until = Date.Now.AddSeconds(20)
            While Db(server).GetUser("dan") Is Nothing AndAlso Date.Now < until
                Threading.Thread.Sleep(200)
            End While
            Dim cat As BELREDOR.Client.XMPPClient = Nothing
            ' (A close that comes after the answer is a dropped connection: its seat is freed 30 s later.)
            until = Date.Now.AddSeconds(45)
            Do
                Threading.Thread.Sleep(500)
                Record.Exception(Sub() cat = ServerRunTests.SignIn("cat", "cat-secret"))
            Loop While cat Is Nothing AndAlso Date.Now < until
            Assert.NotNull(cat)
            cat.Close()
            clients.ForEach(Sub(c) c.Close())
        End Using
    End Sub

    ''' <summary>A sign-in closed before its answer and tried again at once keeps the seat of the user, who is signed in:
    ''' the dropped attempt's notice frees no seat while he has a connection on the application role (also one let in
    ''' whose answer is on its way), so a fourth user is still refused.</summary>
    <Fact>
    Public Sub ASignInClosedBeforeItsAnswerAndTriedAgainAtOnceKeepsItsSeat()
        Using server As New ServerProcess()
            ' dan's first sign-in makes him from the directory; he signs out.
            ServerRunTests.SignIn("dan", "dan-secret").Close()
            Dim clients = {"ann", "ben"}.Select(Function(n) ServerRunTests.SignIn(n, n & "-secret")).ToList()
            ' The close at several moments: the notice reaches the contact role before, during or after the retry's sign-in.
            For Each delay In {15, 30, 45, 60}
                Dim dan = SignInClosedAndTriedAgain("dan", delay, 20)
                Assert.NotNull(dan)
                Threading.Thread.Sleep(1000)
                Dim cat As BELREDOR.Client.XMPPClient = Nothing
                Record.Exception(Sub() cat = ServerRunTests.SignIn("cat", "cat-secret"))
                Assert.True(cat Is Nothing, "a fourth user signed in after dan's sign-in closed " & delay & " ms after its auth was tried again")
                dan.Close()
                Threading.Thread.Sleep(1000)
            Next
            clients.ForEach(Sub(c) c.Close())
        End Using
    End Sub

    ''' <summary>The user's sign-in closed delay ms after its auth and tried again at once: the second sign-in, or Nothing
    ''' where none came within the seconds given.</summary>
    Private Shared Function SignInClosedAndTriedAgain(name As String, delay As Integer, seconds As Integer) As BELREDOR.Client.XMPPClient
        Dim again As BELREDOR.Client.XMPPClient = Nothing
        Dim first As New BELREDOR.Client.XMPPClient With {.ServerIPs = "127.0.0.1:14120", .Username = name, .Password = name & "-secret"}
        AddHandler first.OnSaslStart, Sub(s, e) Threading.Tasks.Task.Delay(delay).ContinueWith(
            Sub(t)
                first.CloseConnection()
                again = ServerRunTests.SignIn(name, name & "-secret")
            End Sub)
        first.Connect()
        Dim until = Date.Now.AddSeconds(seconds)
        While again Is Nothing AndAlso Date.Now < until
            Threading.Thread.Sleep(100)
        End While
        Return again
    End Function

    ''' <summary>New directory users signing in at the same moment on a fresh server all get in, each made once, with
    ''' one row for each department.</summary>
    <Fact>
    Public Sub NewDirectoryUsersSigningInAtOnceAreEachMadeOnce()
        Using server As New ServerProcess()
            Dim names = {"ann", "ben", "cat"}
            Dim clients = names.Select(Function(n) Threading.Tasks.Task.Run(Function() ServerRunTests.SignIn(n, n & "-secret"))).ToList().Select(Function(t) t.Result).ToList()
            Assert.Equal(3, Db(server).GetUserIDsByName(names).Length)
            Assert.Equal(2, Db(server).GetGroupIDs(Db(server).GetFirstCompanyID(), {"sales", "support"}).Length)
            clients.ForEach(Sub(c) c.Close())
        End Using
    End Sub

    ''' <summary>A new directory user's sign-in closed 1, 3 or 5 ms after its auth and tried again at once gets him in,
    ''' made once.</summary>
    <Fact>
    Public Sub ANewUsersSignInClosedAndTriedAgainAtOnceMakesHimOnce()
        Using server As New ServerProcess()
            For Each delay In {1, 3, 5}
                Dim n = {"ann", "ben", "cat"}(delay \ 2)
                Dim again = SignInClosedAndTriedAgain(n, delay, 70)
                Assert.NotNull(again)
                Assert.Single(Db(server).GetUserIDsByName({n}))
                again.Close()
            Next
        End Using
    End Sub

    ''' <summary>Sign-in times wait in Temp/LastLoggedIn.dat for the delayed-write timer; a restart stores them.</summary>
    <Fact>
    Public Sub AfterARestartEachUsersLastSignInIsStored()
        Using server As New ServerProcess()
            For Each name In {"ann", "ben"}
                ServerRunTests.SignIn(name, name & "-secret").Close()
            Next
            server.Dispose()
            server.Start()
            For Each name In {"ann", "ben"}
                Assert.True(Db(server).GetUser(name).LastLoggedIn > Date.Today, name & " has no last sign-in")
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TwoUsersExchangeAChatMessage()
        Using server As New ServerProcess()
            Dim inbox As New BlockingCollection(Of BELREDOR.Packet.protocol.client.Message)
            Dim ben = ServerRunTests.SignIn("ben", "ben-secret", inbox)
            Dim sender = ServerRunTests.SignIn("cat", "cat-secret")
            sender.Send(New BELREDOR.Packet.protocol.client.Message With {.Type = BELREDOR.Packet.protocol.client.MessageType.chat, .To = New Jid(ben.UserKey), .Body = "hello ben"})
            Dim m As BELREDOR.Packet.protocol.client.Message = Nothing
            Do
                Assert.True(inbox.TryTake(m, 30000), "ben received nothing")
            Loop Until m.Body = "hello ben"
            Assert.Equal(sender.UserKey, m.From.Bare)
            sender.Close()
            ben.Close()
        End Using
    End Sub
End Class
