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
    Private ReadOnly _server As New PlayedServer
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New NotesModule

    Public Sub New()
        IO.Directory.CreateDirectory(_dir)
        _module.Init(_host, GetType(NotesModule).FullName)
        _module.Init(_dir, IO.Path.Combine(_dir, "om.db"), IO.Path.Combine(_dir, "omlog.db"), _dir, True, True, IO.Path.Combine(_dir, "Temp"), True)
        _host.Plugins.Add(New PluginHost.LoadedPlugin With {.Names = {"Notes"}, .Module = _module, .Assembly = GetType(NotesModule).Assembly,
                          .ListClassName = Plugin.PluginListClassNames.NOTES, .DetailClassName = Plugin.PluginDetailClassNames.NOTES})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Client.CloseConnection()
        _server.Dispose()
    End Sub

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

    ''' <summary>ann's (7) notes list, shown empty; then a notes file from the server with her note N1 "Shopping" is taken in
    ''' and the list shows it.</summary>
    Private Function ShowListWithNote(ByRef grid As DataGridView) As frmNotes
        _host.CurrentUser = New BELREDOR.User.UserInfo With {.UserId = 7, .Key = "7", .Name = "ann"}
        _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
        Dim list = Assert.IsType(Of frmNotes)(_host.GetListForm())
        list.Show()
        Dim g = CType(list.Controls.Find("dgvNotes", True).Single(), DataGridView)
        Assert.Equal(0, g.RowCount)
        Dim file = IO.Path.Combine(_dir, "notes.json")
        IO.File.WriteAllText(file, JsonConvert.SerializeObject(New Plugin.SynchronizeBothNotes With {
                             .Revision = 3, .Notes = New List(Of Note) From {NewNote("N1", "Shopping", 7)}}))
        Actions.ProcessNotesFile(file)
        Assert.True(Pump(Function() g.RowCount = 1), "the list was not reloaded")
        grid = g
        Return list
    End Function

    <Fact>
    Public Sub ANotesFileIsSavedInTheLocalStoreAndShownInTheOpenList()
        Dim grid As DataGridView = Nothing
        Dim list = ShowListWithNote(grid)
        Assert.Equal("Shopping", NotesModule.OMDB.GetNoteByMessageID("N1").Title)
        Assert.StartsWith("Shopping", CStr(grid(0, 0).Value))
        list.Close()
    End Sub

    <Fact>
    Public Sub TheOwnersRightClickOnANoteRowOffersDeleteAndShare()
        Dim grid As DataGridView = Nothing
        Dim list = ShowListWithNote(grid)
        Dim r = grid.GetRowDisplayRectangle(0, True)
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Right, 1, r.X + 20, r.Y + 20, 0)})
        Dim item = Function(name As String) CType(GetType(frmNotes).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(list), ToolStripItem)
        Assert.True(item("mnuDeleteNote").Enabled, "Delete is disabled")
        Assert.True(item("mnuShareNote").Enabled, "Share is disabled")
        item("mnuDeleteNote").Owner.Hide()
        list.Close()
    End Sub

    <Fact>
    Public Sub TheHistoryRowOfANoteWithNoBodyIsBuilt()
        Dim row = GetType(NotesHistory).GetMethod("GetNotesRowTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New NotesHistory("N1"), {Now, 7L, "Shopping", Nothing, True})
        Assert.EndsWith("<div class='notes-title'>Shopping</div><div class='notes-desc'></div></div>", CStr(row))
    End Sub

    ''' <summary>The signed-in user's own history row reads her display name (the sign-in details'), as another's reads his.</summary>
    <Fact>
    Public Sub TheUsersOwnHistoryRowReadsHerDisplayName()
        _server.SignIn(_host)
        Dim row = GetType(NotesHistory).GetMethod("GetNotesRowTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New NotesHistory("N1"), {Now, 7L, "Shopping", "", False})
        Assert.Contains("<div class='notes-name'>by Ann Smith</div>", CStr(row))
    End Sub

    <Fact>
    Public Sub ANoteSharedWithTheUserArrivesFromTheServerAndIsListedAsShared()
        _server.SignIn(_host)
        _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
        Dim list = Assert.IsType(Of frmNotes)(_host.GetListForm())
        list.Show()
        Dim grid = CType(list.Controls.Find("dgvNotes", True).Single(), DataGridView)

        ' Told that notes changed, the client asks for the shared notes newer than its revision (none yet: -1).
        _server.Send("<message type=""chat"" id=""q1"" cmd=""75""/>")
        Dim ask = _server.NextMessage("110")
        Assert.Equal("1", ask.GetAttribute("step"))
        Assert.Equal(-1, JsonConvert.DeserializeObject(Of Plugin.SynchronizeNotes)(ask.Body).revision)

        ' bob (9) has shared his note with ann (7), who may write in it.
        Dim bobs = NewNote("S1", "Plan", 0)
        bobs.NotesUserList = New List(Of NotesUser) From {New NotesUser With {.UserID = 9, .Role = "O", .IsActive = True},
                                                            New NotesUser With {.UserID = 7, .Role = "W", .IsActive = True}}
        Dim reply = JsonConvert.SerializeObject(New Plugin.SynchronizeNotes With {.revision = 1, .userid = 7, .notes = New List(Of Note) From {bobs}})
        _server.Send(String.Format("<message type=""chat"" id=""a2"" cmd=""110"" step=""1""><body>{0}</body></message>", System.Security.SecurityElement.Escape(reply)))

        Assert.True(Pump(Function() grid.RowCount = 1), "the shared note is not listed")
        Assert.StartsWith("Plan", CStr(grid(0, 0).Value))
        Assert.Equal(2, CType(grid(0, 0), BELREDOR.Common.NotesTextAndImageCell).NotesUsersCount)
        Assert.Equal("W", NotesModule.OMDB.GetRoleOfNotes(NotesModule.OMDB.GetNoteByMessageID("S1").NoteID, 7))
        list.Close()
    End Sub

    ''' <summary>Told to sync the shared notes of partner servers 12 and 7 with an empty entry between (cmd 141), the client
    ''' asks each of them.</summary>
    <Fact>
    Public Sub EachPartnerServerInTheListIsSyncedPastAnEmptyEntry()
        _server.SignIn(_host)
        _server.Send("<message type=""chat"" id=""q1"" cmd=""141""><body>12,,7</body></message>")
        Assert.Equal("12", _server.NextMessage("110").GetAttribute("rsid"))
        Assert.Equal("7", _server.NextMessage("110").GetAttribute("rsid"))
    End Sub

    <Fact>
    Public Sub ASyncRoundWithTheServerStoresTheServersNotes()
        _server.SignIn(_host)
        ' The server asks for a sync; the client sends its revision and changes, and applies the server's newer notes.
        _server.Send("<message type=""chat"" id=""q1"" cmd=""75""/>")
        Dim step1 = _server.NextMessage("109")
        Assert.Equal("1", step1.GetAttribute("step"))
        Dim mine = JsonConvert.DeserializeObject(Of Plugin.SynchronizeNotes)(step1.Body)
        Assert.Equal(7, mine.userid)

        Dim reply = JsonConvert.SerializeObject(New Plugin.SynchronizeNotes With {.revision = mine.revision + 1, .userid = 7,
                                                .notes = New List(Of Note) From {NewNote("R1", "From server", 7)}})
        _server.Send(String.Format("<message type=""chat"" id=""a1"" cmd=""109"" step=""1""><body>{0}</body></message>", System.Security.SecurityElement.Escape(reply)))
        Assert.True(Pump(Function() NotesModule.OMDB.GetNoteByMessageID("R1") IsNot Nothing), "the server's note was not stored")
        Assert.Equal("From server", NotesModule.OMDB.GetNoteByMessageID("R1").Title)
    End Sub
End Class
