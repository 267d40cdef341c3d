Imports System.Data.SQLite
Imports System.Threading
Imports System.Windows.Forms
Imports BELREDOR.File
Imports BELREDOR.Host
Imports BELREDOR.Packet
Imports Xunit

''' <summary>
''' Users of one company signed in to the server program (ServerProcess). Each user is the client program's host (030) in an
''' AppDomain of its own (018 keeps its connection in shared fields) with its own data folder; the offer the host shows is
''' answered as its user does: OK takes it, Cancel declines it.
''' </summary>
Public MustInherit Class ServerFileUsers
    Implements IDisposable

    Private ReadOnly _domains As New List(Of AppDomain)
    Protected ReadOnly _users As New List(Of HostUser)
    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "servertransfer-" & Guid.NewGuid().ToString("N"))

    Protected Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "alice", "bob", "carol")
        ' The company keeps its files on the server (a file log path: the sign-in details' IsSaveFile), so a file for a
        ' signed-out user is kept there.
        Using c As New SQLiteConnection("Data Source=" & IO.Path.Combine(server.Folder, "DraleZa.db3"))
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "INSERT INTO om_settings (company_id, type, value) SELECT * FROM (SELECT 1, 'LP', '' UNION ALL SELECT 1, 'SP', @p) WHERE NOT EXISTS (SELECT 1 FROM om_settings WHERE type = 'SP')"
                cmd.Parameters.AddWithValue("@p", server.Folder)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _users.ForEach(Sub(u) u.SignOff())
        _domains.ForEach(Sub(d) AppDomain.Unload(d))
        IO.Directory.Delete(_dir, True)
    End Sub

    Protected Function SignIn(name As String) As HostUser
        Dim setup = AppDomain.CurrentDomain.SetupInformation
        setup.ApplicationBase = IO.Path.GetDirectoryName(GetType(HostUser).Assembly.Location)
        setup.ConfigurationFile = GetType(HostUser).Assembly.Location & ".config"
        Dim d = AppDomain.CreateDomain(name, Nothing, setup)
        _domains.Add(d)
        Dim u = CType(d.CreateInstanceAndUnwrap(GetType(HostUser).Assembly.FullName, GetType(HostUser).FullName), HostUser)
        u.SignIn(name, Folder(name))
        _users.Add(u)
        Return u
    End Function

    Protected Function Folder(name As String) As String
        Return IO.Path.Combine(_dir, name)
    End Function

    Protected Function NewFile(name As String, size As Integer) As String
        Dim data(size - 1) As Byte
        Call New Random(size).NextBytes(data)
        Dim path = IO.Path.Combine(_dir, name)
        IO.File.WriteAllBytes(path, data)
        Return path
    End Function
End Class

''' <summary>Files between users of one company through the server program.</summary>
Public Class ServerTransferTests
    Inherits ServerFileUsers
    Implements IClassFixture(Of ServerProcess)

    Public Sub New(server As ServerProcess)
        MyBase.New(server)
    End Sub

    ''' <summary>Where the user's client keeps a file it received (018: Received Files\yyyyMM under its data folder).</summary>
    Private Function Received(name As String, file As String) As String
        Return IO.Path.Combine(Folder(name), "BELREDOR", "Received Files", Now.ToString("yyyyMM"), IO.Path.GetFileName(file))
    End Function

    ''' <summary>The file rows of the user's log database ("type file status"), once it holds count of them (018 writes
    ''' them after the transfer ends) or 20 s have passed.</summary>
    Private Function LogRows(name As String, count As Integer) As String()
        Dim rows = FileRows(name)
        For i = 1 To 100
            If rows.Length >= count Then Exit For
            Thread.Sleep(200)
            rows = FileRows(name)
        Next
        Return rows
    End Function

    Private Function FileRows(name As String) As String()
        Dim rows As New List(Of String)
        Try
            Using c As New SQLiteConnection("Data Source=" & IO.Path.Combine(Folder(name), "BELREDOR", "omlog.db") & ";FailIfMissing=True")
                c.Open()
                Using r = New SQLiteCommand("SELECT type, file_name, file_mode FROM M" & Now.ToString("yyyyMM"), c).ExecuteReader()
                    While r.Read()
                        rows.Add(String.Join(" ", r.GetString(0), r.GetString(1), r.GetString(2)))
                    End While
                End Using
            End Using
        Catch ex As SQLiteException
            ' Not made yet: the month's table comes with the first row.
        End Try
        Return rows.ToArray()
    End Function

    <Fact>
    Public Sub TwoFilesAcceptedByTheReceiverArriveThroughTheRelayWithTheirBytesAndAreInBothLogs()
        Dim alice = SignIn("alice"), bob = SignIn("bob")
        For Each f In {NewFile("report.bin", 70 * 1024), NewFile("notes.txt", 3000)}
            alice.SendFile(bob.Jid(), f)
            Assert.EndsWith(" sends you " & IO.Path.GetFileName(f), bob.Answer(True).Split({" ("}, StringSplitOptions.None)(0))
            Assert.Equal("cancelled False timeout False failed False", alice.WaitSent(30))
            Assert.Equal(IO.File.ReadAllBytes(f), IO.File.ReadAllBytes(Received("bob", f)))
        Next
        ' Each side writes its rows once a transfer ends, the first after its log database is opened: in either order.
        Assert.Equal({"S notes.txt file sent", "S report.bin file sent"}, LogRows("alice", 2).OrderBy(Function(r) r))
        Assert.Equal({"R notes.txt file received", "R report.bin file received"}, LogRows("bob", 2).OrderBy(Function(r) r))
    End Sub

    <Fact>
    Public Sub ADeclineReachesTheSenderAtOnce()
        Dim alice = SignIn("alice"), bob = SignIn("bob")
        alice.SendFile(bob.Jid(), NewFile("unwanted.txt", 500))
        bob.Answer(False)
        ' The sender's offer would time out after 30 s; the decline ends it first.
        Assert.Equal("cancelled True timeout False failed False", alice.WaitSent(5))
        Assert.Equal({"S unwanted.txt cancelled sent"}, LogRows("alice", 1))
    End Sub

    <Fact>
    Public Sub AFileForASignedOutUserIsKeptByTheServerAndHandedOverAtTheNextSignIn()
        ' Carol was signed in before (the test learns her address) and has signed out.
        Dim carol = SignIn("carol"), carolJid = carol.Jid()
        carol.SignOff()
        _users.Remove(carol)
        Dim alice = SignIn("alice")
        Dim f = NewFile("handover.bin", 20000)
        alice.SendFile(carolJid, f)
        Assert.Equal("cancelled False timeout False failed False", alice.WaitSent(30))
        IO.Directory.Delete(Folder("carol"), True)
        SignIn("carol")
        ' The server offers the kept file at sign-in and the client takes it unasked; its row is written once it has come.
        Assert.Equal({"R handover.bin file received"}, LogRows("carol", 1))
        Assert.Equal(IO.File.ReadAllBytes(f), IO.File.ReadAllBytes(Received("carol", f)))
    End Sub
End Class

''' <summary>The server program with 029's "Chat Log &amp; File Storage in Local" unticked and "Do not file auto-download"
''' ticked for its first company, stored before anyone signs in (so no client-settings cache holds others).</summary>
Public Class FileSwitchesServer
    Inherits ServerProcess

    Public Sub New()
        Using c As New SQLiteConnection("Data Source=" & IO.Path.Combine(Folder, "DraleZa.db3"))
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "INSERT INTO om_client_settings (company_id, log_and_file_storage_in_local, donot_file_auto_download) VALUES (1, 0, 1)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

''' <summary>Files through the server program with 029's file switches of FileSwitchesServer.</summary>
Public Class FileSwitchesTests
    Inherits ServerFileUsers
    Implements IClassFixture(Of FileSwitchesServer)

    Private ReadOnly _server As FileSwitchesServer

    Public Sub New(server As FileSwitchesServer)
        MyBase.New(server)
        _server = server
    End Sub

    ''' <summary>The paths of the copies of file, whole, under the user's data folder, once one is there or seconds have passed.</summary>
    Private Function Arrived(name As String, file As String, seconds As Integer) As String()
        Dim until = Now.AddSeconds(seconds)
        Do
            Dim found = IO.Directory.GetFiles(Folder(name), IO.Path.GetFileName(file), IO.SearchOption.AllDirectories).
                Where(Function(p) New IO.FileInfo(p).Length = New IO.FileInfo(file).Length).ToArray()
            If found.Length > 0 OrElse Now > until Then Return found
            Thread.Sleep(200)
        Loop
    End Function

    <Fact>
    Public Sub AFileKeptForASignedOutUserIsOfferedAtHisSignIn_OKTakesItAndCancelNone()
        Dim carol = SignIn("carol"), carolJid = carol.Jid()
        Dim alice = SignIn("alice")
        For Each accept In {True, False}
            carol.SignOff()
            _users.Remove(carol)
            Dim f = NewFile(If(accept, "taken.bin", "declined.bin"), 20000)
            alice.SendFile(carolJid, f)
            Assert.Equal("cancelled False timeout False failed False", alice.WaitSent(30))
            carol = SignIn("carol")
            Assert.EndsWith(" sends you " & IO.Path.GetFileName(f), carol.Answer(accept).Split({" ("}, StringSplitOptions.None)(0))
            If accept Then
                Assert.Equal(IO.File.ReadAllBytes(f), IO.File.ReadAllBytes(Arrived("carol", f, 20).Single()))
            Else
                Assert.Empty(Arrived("carol", f, 5))
            End If
        Next
    End Sub

    <Fact>
    Public Sub AKeptFileNotAnsweredIsOfferedAgainAtTheNextSignIn_AndADeclineDeletesItFromTheServer()
        Dim carol = SignIn("carol"), carolJid = carol.Jid()
        carol.SignOff()
        _users.Remove(carol)
        Dim alice = SignIn("alice"), f = NewFile("unanswered.bin", 20000)
        alice.SendFile(carolJid, f)
        Assert.Equal("cancelled False timeout False failed False", alice.WaitSent(30))
        ' Her program ends while the box is open (its sign-out sends the stream's end, then waits for the box that holds its
        ' connection here); at her next sign-in the file is offered again and she declines it. The first box is closed last.
        Dim first = SignIn("carol"), offered = first.Answer(False, keepOpen:=True)
        _users.Remove(first)
        Dim ending = Tasks.Task.Run(AddressOf first.SignOff)
        Dim offers = {offered, SignIn("carol").Answer(False), first.Answer(False)}
        ending.Wait(10000)
        Assert.All(offers, Sub(o) Assert.EndsWith(" sends you unanswered.bin", o.Split({" ("}, StringSplitOptions.None)(0)))
        Dim kept = IO.Path.Combine(_server.Folder, "OfflineMessages", "1", New Jid(carolJid).User, "File")
        For i = 1 To 25
            If IO.Directory.GetFiles(kept, "*", IO.SearchOption.AllDirectories).Length = 0 Then Exit For
            Thread.Sleep(200)
        Next
        Assert.Empty(IO.Directory.GetFiles(kept, "*", IO.SearchOption.AllDirectories))
    End Sub

    ''' <summary>Alice's mail with two files to bob, who is signed in: the server keeps both for him (and he is asked about
    ''' each, none answered yet); each is offered to him once, the first not again when the second is kept.</summary>
    <Fact>
    Public Sub TheFilesOfAMailKeptForASignedInUserAreEachOfferedToHimOnce()
        Dim alice = SignIn("alice"), bob = SignIn("bob")
        Assert.True(alice.SendMailFiles(bob.Jid(), {NewFile("first.bin", 3000), NewFile("second.bin", 20000)}, 30), "the files did not go")
        Dim info = IO.Path.Combine(_server.Folder, "OfflineMessages", "1", New Jid(bob.Jid()).User, "File", "Info")
        Assert.True(SpinWait.SpinUntil(Function() IO.Directory.Exists(info) AndAlso IO.Directory.GetFiles(info).Length = 2, 20000), "the server did not keep both")
        Dim offers As New List(Of String)
        Do
            Dim offer = bob.Answer(True)
            If offer = "no offer shown" Then Exit Do
            offers.Add(offer.Split({" sends you "}, StringSplitOptions.None)(1).Split({" ("}, StringSplitOptions.None)(0))
            ' Until the box has closed.
            Thread.Sleep(1000)
        Loop
        Assert.Equal({"first.bin", "second.bin"}, offers.OrderBy(Function(o) o))
    End Sub

    <Fact>
    Public Sub AFileTakenWhileLocalStorageIsOffGoesTo018sTempFolder()
        Dim alice = SignIn("alice"), bob = SignIn("bob")
        Dim f = NewFile("temp.bin", 20000)
        alice.SendFile(bob.Jid(), f)
        bob.Answer(True)
        Assert.Equal("cancelled False timeout False failed False", alice.WaitSent(30))
        Dim temp = IO.Path.Combine(Folder("bob"), "BELREDOR", "Temp", "Received Files", "temp.bin")
        Assert.Equal({temp}, Arrived("bob", f, 20))
        Assert.Equal(IO.File.ReadAllBytes(f), IO.File.ReadAllBytes(temp))
    End Sub
End Class

''' <summary>One user of ServerTransferTests: the client program's host signed in, with its data folder as ApplicationData.</summary>
Public Class HostUser
    Inherits MarshalByRefObject

    Private _host As PluginHost
    Private _sent As FileTransfer
    Private ReadOnly _sentDone As New ManualResetEvent(False)

    Public Sub SignIn(name As String, folder As String)
        ' Mono takes ApplicationData from XDG_CONFIG_HOME; the host and 018 fix their paths at sign-in.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        _host = New PluginHost
        Dim err = _host.SignIn("127.0.0.1", 14120, name, name & "-pw")
        If err IsNot Nothing Then Throw New Exception(name & ": " & err)
    End Sub

    Public Sub SignOff()
        _host.SignOff()
    End Sub

    Public Function Jid() As String
        Return _host.CurrentUser.JKey.ToString()
    End Function

    ''' <summary>Sends a file to a user as a chat window does.</summary>
    Public Sub SendFile(toJid As String, path As String)
        _sentDone.Reset()
        _sent = New FileTransfer
        AddHandler _sent.FileCompleted, Sub(ft) _sentDone.Set()
        _sent.Init(New Jid(toJid), path, "", False)
    End Sub

    ''' <summary>Sends files to a user as a mail's attachments, as 002's compose does: each to the sender's group-file address with
    ''' the user in dest, for his MailInbox; True once all have gone within the seconds.</summary>
    Public Function SendMailFiles(toJid As String, paths As String(), seconds As Integer) As Boolean
        Dim gid As New Jid(String.Format("{0}_{1}@groupfile.com", _host.CurrentUser.JKey.Server, Now.ToString("HHmmss")))
        Dim user = New Jid(toJid).User
        Dim done = paths.Select(Function(p, i)
                                    Dim sent As New ManualResetEvent(False), ft As New FileTransfer
                                    AddHandler ft.FileCompleted, Sub(x) sent.Set()
                                    ft.Init(gid, p, "MailInbox", True, "Mfiles", False, user, user & "|O", CShort(i + 1), postAppendToTrimFile:=CStr(i + 1))
                                    Return sent
                                End Function).ToArray()
        Return done.All(Function(d) d.WaitOne(seconds * 1000))
    End Function

    Public Function WaitSent(seconds As Integer) As String
        If Not _sentDone.WaitOne(seconds * 1000) Then Return "not ended in " & seconds & " s"
        Return String.Format("cancelled {0} timeout {1} failed {2}", _sent.Cancelled, _sent.TimeOut, _sent.Failed)
    End Function

    ''' <summary>Waits for the offer the host shows, answers it (OK or Cancel) or with keepOpen leaves it open, and gives its text.</summary>
    Public Function Answer(accept As Boolean, Optional keepOpen As Boolean = False) As String
        Dim until = Now.AddSeconds(20)
        Do
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                If Not f.GetType().Name.Contains("MessageBox") Then Continue For
                Dim text = f.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                    Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f))).FirstOrDefault(Function(s) s IsNot Nothing AndAlso s.Contains("sends you"))
                If Not keepOpen Then f.BeginInvoke(Sub() f.DialogResult = If(accept, DialogResult.OK, DialogResult.Cancel))
                Return text
            Next
            Thread.Sleep(100)
        Loop While Now < until
        Return "no offer shown"
    End Function
End Class
