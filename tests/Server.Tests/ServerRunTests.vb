Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Reflection
Imports System.Net.Sockets
Imports BELREDOR.CALTANIA
Imports BELREDOR.Client
Imports BELREDOR.Packet
Imports Xunit

Public Class ServerRunTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _server As ServerProcess

    Public Sub New(server As ServerProcess)
        _server = server
    End Sub

    Friend Function CompanyUser(name As String, Optional company As String = "Default") As String
        Return ServerProcess.CompanyUser(_server.Folder, name, company)
    End Function

    ''' <summary>Signs in through 017's client; returns it once signed in, with the messages it receives. The client's
    ''' roster request (after its OnLogin handlers) can be held back holdRoster ms.</summary>
    Friend Shared Function SignIn(user As String, password As String, Optional received As BlockingCollection(Of BELREDOR.Packet.protocol.client.Message) = Nothing, Optional holdRoster As Integer = 0) As XMPPClient
        Dim client As New XMPPClient With {.ServerIPs = "127.0.0.1:14120", .Username = user, .Password = password}
        Dim done As New Threading.ManualResetEventSlim()
        Dim failure As String = Nothing
        AddHandler client.OnLogin, Sub(s)
                                       done.Set()
                                       Threading.Thread.Sleep(holdRoster)
                                   End Sub
        ' The sign-in details are "^"-separated; the third is the user's key (id@server), as the client host reads them.
        AddHandler client.ServerStatusChange, Sub(s, st, details)
                                                  If st = ConnectionState.Authenticated Then client.UserKey = details.Split("^"c)(2)
                                              End Sub
        AddHandler client.OnAuthError, Sub(s, e)
                                           failure = e.ToString()
                                           done.Set()
                                       End Sub
        If received IsNot Nothing Then AddHandler client.OnMessage, Sub(s, m) received.Add(m)
        client.Connect()
        Assert.True(done.Wait(60000), "no answer to the sign-in of " & user)
        Assert.Null(failure)
        Return client
    End Function

    <Fact>
    Public Sub TheServerStartsFromLsCfgAndListens()
        Assert.True(ServerProcess.Listens(), "nothing listens on 127.0.0.1:14120")
        ' The Wall's notification server (NSListener) on ls.cfg's ListenNotificationServerPort, started after the others.
        Dim until = Date.Now.AddSeconds(30)
        While Not ServerProcess.Listens(14130) AndAlso Date.Now < until
            Threading.Thread.Sleep(200)
        End While
        Assert.True(ServerProcess.Listens(14130), "nothing listens on 127.0.0.1:14130")
        ' The SQLite database ls.cfg names (type D) is made beside the program with its schema and default admin.
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3")))
        Assert.Contains(db.GetUserList(0), Function(u) u.LoginName = "admin")
    End Sub

    Friend Function CompanyUserID(name As String) As Long
        Return New LSDb(LSDb.SQLiteConnectionString(Path.Combine(_server.Folder, "DraleZa.db3"))).GetUser(name).UserID
    End Function
End Class

Public Class ServerStartTests
    ''' <summary>
    ''' The server's start (main's one-shot timer) runs once also where its thread is slow against the clock: libfaketime
    ''' runs the program's clock 60 times fast (before the mend its first listener start ran twice, 3 of 3 runs, and
    ''' 14120 did not listen).
    ''' </summary>
    <Fact>
    Public Sub TheServerStartsOnceWithItsClockSpedUp()
        Dim preload = Directory.GetDirectories("/usr/lib").Select(Function(d) Path.Combine(d, "faketime", "libfaketimeMT.so.1")).First(AddressOf IO.File.Exists)
        Dim env As New Dictionary(Of String, String) From {{"LD_PRELOAD", preload}, {"FAKETIME", "+0 x60"}, {"FAKETIME_NO_CACHE", "1"}}
        For Each v In env
            Environment.SetEnvironmentVariable(v.Key, v.Value)
        Next
        Try
            Using server As New ServerProcess()
                Assert.True(ServerProcess.Listens())
                Dim log = Path.Combine(server.Folder, "BELREDOR.Server.log")
                Assert.DoesNotContain("another listener", If(IO.File.Exists(log), IO.File.ReadAllText(log), ""))
            End Using
        Finally
            For Each v In env
                Environment.SetEnvironmentVariable(v.Key, Nothing)
            Next
        End Try
    End Sub
End Class
