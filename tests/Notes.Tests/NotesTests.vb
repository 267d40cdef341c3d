Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.Host
Imports BELREDOR.Notes
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports Note = BELREDOR.OMDB.DTO.Notes
Imports BELREDOR.Packet.protocol.client
Imports Newtonsoft.Json
Imports Xunit

''' <summary>The notes plug-in in the client program, with its own database, signed in to a socket on 127.0.0.1 where
''' the test plays the server.</summary>
Public Class NotesTests
    Implements IDisposable

    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _received As New BlockingCollection(Of Node)
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New NotesModule
    Private _tcp As TcpClient
    Private _net As NetworkStream

    Public Sub New()
        IO.Directory.CreateDirectory(_dir)
        _listener.Start()
        _module.Init(_host, GetType(NotesModule).FullName)
        _module.Init(_dir, IO.Path.Combine(_dir, "om.db"), IO.Path.Combine(_dir, "omlog.db"), _dir, True, True, IO.Path.Combine(_dir, "Temp"), True)
        _host.Plugins.Add(New PluginHost.LoadedPlugin With {.Names = {"Notes"}, .Module = _module, .Assembly = GetType(NotesModule).Assembly,
                          .ListClassName = Plugin.PluginListClassNames.NOTES, .DetailClassName = Plugin.PluginDetailClassNames.NOTES})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Client.CloseConnection()
        _tcp?.Close()
        _listener.Stop()
    End Sub

    Private Sub Send(xml As String)
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(xml)
        _net.Write(b, 0, b.Length)
    End Sub

    Private Function NextNode() As Node
        Dim n As Node = Nothing
        Assert.True(_received.TryTake(n, 10000), "the client sent nothing")
        Return n
    End Function

    Private Sub Answer(payload As String)
        Send(String.Format("<iq type=""result"" id=""{0}"">{1}</iq>", Assert.IsType(Of IQ)(NextNode()).Id, payload))
    End Sub

    Private Sub SendHeader(features As String)
        NextNode()
        Send("<stream:stream xmlns=""jabber:client"" xmlns:stream=""http://etherx.jabber.org/streams"" from=""srv"" id=""s1"">" &
             "<stream:features>" & features & "</stream:features>")
    End Sub

    ''' <summary>Signs the host in as user 7 (ann) through the same steps as the server.</summary>
    Private Sub SignIn()
        Dim port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim signIn = System.Threading.Tasks.Task.Run(Function() _host.SignIn("127.0.0.1", port, "ann", "pw"))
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
        NextNode()
        Send("<success xmlns=""urn:ietf:params:xml:ns:xmpp-sasl"" Detail=""1^7^ann^0^Ann Smith""/>")
        SendHeader("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""/>")
        Answer("<bind xmlns=""urn:ietf:params:xml:ns:xmpp-bind""><jid>7@srv/om</jid></bind>")
        Answer("")
        Answer("<query xmlns=""http://jabber.org/protocol/disco#items""/>")
        Assert.True(signIn.Wait(20000), "sign-in did not end")
        Assert.Null(signIn.Result)
    End Sub

    ''' <summary>The next message the client sends with this cmd.</summary>
    Private Function NextMessage(cmd As String) As Message
        Do
            Dim m = TryCast(NextNode(), Message)
            If m IsNot Nothing AndAlso m.GetAttribute("cmd") = cmd Then Return m
        Loop
    End Function

    Private Shared Function NewNote(messageID As String, title As String, userID As Long) As Note
        Return New Note With {.MessageID = messageID, .Title = title, .Description = "<b>" & title & "</b>", .UserID = userID,
                               .LastModifiedBy = 7, .LastModifiedDate = Now, .CreatedDate = Now, .Revision = 1, .IsDeleted = False,
                               .IsStar = False, .IsStickyNotes = False, .RemoteServerID = 0}
    End Function

    Private Shared Function Pump(done As Func(Of Boolean)) As Boolean
        Return SpinWait.SpinUntil(Function()
                                      Application.DoEvents()
                                      Return done()
                                  End Function, 10000)
    End Function

    <Fact>
    Public Sub ANotesFileIsSavedInTheLocalStoreAndShownInTheOpenList()
        _host.CurrentUser = New BELREDOR.User.UserInfo With {.UserId = 7, .Key = "7", .Name = "ann"}
        _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
        Dim list = Assert.IsType(Of frmNotes)(_host.GetListForm())
        list.Show()
        Dim grid = CType(list.Controls.Find("dgvNotes", True).Single(), DataGridView)
        Assert.Equal(0, grid.RowCount)

        Dim file = IO.Path.Combine(_dir, "notes.json")
        IO.File.WriteAllText(file, JsonConvert.SerializeObject(New Plugin.SynchronizeBothNotes With {
                             .Revision = 3, .Notes = New List(Of Note) From {NewNote("N1", "Shopping", 7)}}))
        Actions.ProcessNotesFile(file)

        Assert.Equal("Shopping", NotesModule.OMDB.GetNoteByMessageID("N1").Title)
        Assert.True(Pump(Function() grid.RowCount = 1), "the list was not reloaded")
        Assert.StartsWith("Shopping", CStr(grid(0, 0).Value))
        list.Close()
    End Sub

    <Fact>
    Public Sub ANoteSharedWithTheUserArrivesFromTheServerAndIsListedAsShared()
        SignIn()
        _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
        Dim list = Assert.IsType(Of frmNotes)(_host.GetListForm())
        list.Show()
        Dim grid = CType(list.Controls.Find("dgvNotes", True).Single(), DataGridView)

        ' Told that notes changed, the client asks for the shared notes newer than its revision (none yet: -1).
        Send("<message type=""chat"" id=""q1"" cmd=""75""/>")
        Dim ask = NextMessage("110")
        Assert.Equal("1", ask.GetAttribute("step"))
        Assert.Equal(-1, JsonConvert.DeserializeObject(Of Plugin.SynchronizeNotes)(ask.Body).revision)

        ' bob (9) has shared his note with ann (7), who may write in it.
        Dim bobs = NewNote("S1", "Plan", 0)
        bobs.NotesUserList = New List(Of NotesUser) From {New NotesUser With {.UserID = 9, .Role = "O", .IsActive = True},
                                                            New NotesUser With {.UserID = 7, .Role = "W", .IsActive = True}}
        Dim reply = JsonConvert.SerializeObject(New Plugin.SynchronizeNotes With {.revision = 1, .userid = 7, .notes = New List(Of Note) From {bobs}})
        Send(String.Format("<message type=""chat"" id=""a2"" cmd=""110"" step=""1""><body>{0}</body></message>", System.Security.SecurityElement.Escape(reply)))

        Assert.True(Pump(Function() grid.RowCount = 1), "the shared note is not listed")
        Assert.StartsWith("Plan", CStr(grid(0, 0).Value))
        Assert.Equal(2, CType(grid(0, 0), BELREDOR.Common.NotesTextAndImageCell).NotesUsersCount)
        Assert.Equal("W", NotesModule.OMDB.GetRoleOfNotes(NotesModule.OMDB.GetNoteByMessageID("S1").NoteID, 7))
        list.Close()
    End Sub

    <Fact>
    Public Sub ASyncRoundWithTheServerStoresTheServersNotes()
        SignIn()
        ' The server asks for a sync; the client sends its revision and changes, and applies the server's newer notes.
        Send("<message type=""chat"" id=""q1"" cmd=""75""/>")
        Dim step1 = NextMessage("109")
        Assert.Equal("1", step1.GetAttribute("step"))
        Dim mine = JsonConvert.DeserializeObject(Of Plugin.SynchronizeNotes)(step1.Body)
        Assert.Equal(7, mine.userid)

        Dim reply = JsonConvert.SerializeObject(New Plugin.SynchronizeNotes With {.revision = mine.revision + 1, .userid = 7,
                                                .notes = New List(Of Note) From {NewNote("R1", "From server", 7)}})
        Send(String.Format("<message type=""chat"" id=""a1"" cmd=""109"" step=""1""><body>{0}</body></message>", System.Security.SecurityElement.Escape(reply)))
        Assert.True(Pump(Function() NotesModule.OMDB.GetNoteByMessageID("R1") IsNot Nothing), "the server's note was not stored")
        Assert.Equal("From server", NotesModule.OMDB.GetNoteByMessageID("R1").Title)
    End Sub
End Class
