Imports BELREDOR.Host
Imports BELREDOR.Notes
Imports Xunit

''' <summary>
''' Notes sync through the server program (Server.Tests' ServerProcess): client programs (030's host with the notes
''' plug-in) signed in as Ann and Ben, each in an AppDomain and user folder of its own (the plug-in keeps its host in
''' shared fields).
''' </summary>
Public Class NotesServerTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "notesserver-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As ServerProcess)
        ' The client's data layer (012) takes this domain's EF configuration first, before the server's users are made.
        Directory.CreateDirectory(_folder)
        Call New BELREDOR.OMDB.OMRepository(Path.Combine(_folder, "om.db")).GetNotesCount()
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben", "cat")
        _server = server
    End Sub

    Private ReadOnly _server As ServerProcess

    ''' <summary>A value the server keeps, once it is there (up to 20 s).</summary>
    Private Function ServerValue(sql As String, expected As Object) As Object
        Dim value As Object = Nothing
        Threading.SpinWait.SpinUntil(Function()
                                         Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(_server.Folder, "DraleZa.db3")), cmd = c.CreateCommand()
                                             c.Open()
                                             cmd.CommandText = sql
                                             value = cmd.ExecuteScalar()
                                         End Using
                                         Return Equals(value, expected)
                                     End Function, 20000)
        Return value
    End Function

    ''' <summary>A client program with the notes plug-in, in the domain it is made in.</summary>
    Public Class NotesClient
        Inherits MarshalByRefObject
        Private _host As PluginHost

        Public Function SignIn(folder As String, name As String) As Long
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
            _host = New PluginHost
            ' The main window: what the server sends reaches the plug-in on its thread, as in the program.
            _host.MainForm = New Form()
            If _host.MainForm.Handle = IntPtr.Zero Then Throw New InvalidOperationException("no window")
            _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Notes"}, .Module = New NotesModule, .Assembly = GetType(NotesModule).Assembly,
                            .ListClassName = Plugin.PluginListClassNames.NOTES, .DetailClassName = Plugin.PluginDetailClassNames.NOTES})
            Dim err = _host.SignIn("127.0.0.1", 14120, name, name & "-pw")
            If err IsNot Nothing Then Throw New InvalidOperationException(err)
            Return _host.CurrentUser.UserId
        End Function

        ''' <summary>Add note in the notes list, a subject, Save; returns the notes still waiting for the server after up to 30 s.</summary>
        Public Function WriteNote(subject As String) As Integer
            _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
            Dim list = CType(_host.GetListForm(), frmNotes)
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list.Controls.Find("lblAddNote", True).Single(), {EventArgs.Empty})
            Return SaveNote(subject)
        End Function

        ''' <summary>The open note's subject set, Save; returns the notes still waiting for the server after up to 30 s.</summary>
        Public Function SaveNote(subject As String) As Integer
            Dim note = Application.OpenForms.OfType(Of frmAddNote)().Single()
            note.Controls.Find("txtSubject", True).Single().Text = subject
            note.SaveNotes()
            Dim until = Date.Now.AddSeconds(30)
            Do
                Application.DoEvents()
                Dim waiting = NotesModule.OMDB.GetNotesChangesFromLocalDB().Count
                If waiting = 0 OrElse Date.Now > until Then Return waiting
                Threading.Thread.Sleep(300)
            Loop
        End Function

        ''' <summary>The window's messages handled for 3 s: the replies of the last sync round come in before the next edit,
        ''' as they do before a user's.</summary>
        Public Sub Settle()
            Dim until = Date.Now.AddSeconds(3)
            Do While Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop
        End Sub

        ''' <summary>What the share dialog's OK does (Actions.SaveSharedNotesUsers): the note goes to the user as a reader.</summary>
        Public Sub ShareNote(title As String, withUserID As Long)
            Dim note = NotesModule.OMDB.GetNotesList(_host.CurrentUser.UserId).Single(Function(n) n.Title = title)
            Actions.SaveSharedNotesUsers(note, False, New List(Of OMDB.DTO.NotesUser) From {
                New OMDB.DTO.NotesUser With {.NoteID = note.NoteID, .UserID = _host.CurrentUser.UserId, .Role = "O", .IsActive = True},
                New OMDB.DTO.NotesUser With {.NoteID = note.NoteID, .UserID = withUserID, .Role = "R", .IsActive = True}})
        End Sub

        Private Function MessageID(title As String) As String
            Return NotesModule.OMDB.GetNotesList(_host.CurrentUser.UserId).Single(Function(n) n.Title = title).MessageID
        End Function

        ''' <summary>What the notes list's Star Note sends for the user's note (Actions.SendStarNotes).</summary>
        Public Sub StarNote(title As String)
            Actions.SendStarNotes(MessageID(title), True)
        End Sub

        ''' <summary>The titles in the server's answer to the history request of the note's history window, up to 30 s.</summary>
        Public Function HistoryTitles(title As String) As String()
            Dim history As Plugin.NotesHistoryResponse = Nothing
            AddHandler Plugin.EventHandlers.ReadNotesHistory, Sub(h) history = h
            Call New NotesHistory(MessageID(title)).Show()
            Threading.SpinWait.SpinUntil(Function()
                                             Application.DoEvents()
                                             Return history IsNot Nothing
                                         End Function, 30000)
            Return history.notes.Select(Function(n) n.Title).ToArray()
        End Function

        ''' <summary>The titles of the user's notes, once there is one (up to 30 s, with the window's messages handled).</summary>
        Public Function NoteTitles() As String()
            Dim until = Date.Now.AddSeconds(30)
            Do
                Application.DoEvents()
                Dim titles = NotesModule.OMDB.GetNotesList(_host.CurrentUser.UserId).Select(Function(n) n.Title).ToArray()
                If titles.Length > 0 OrElse Date.Now > until Then Return titles
                Threading.Thread.Sleep(200)
            Loop
        End Function

        Public Sub SignOff()
            _host.SignOff()
        End Sub
    End Class

    Private Function Client(name As String, ByRef domain As AppDomain, ByRef id As Long) As NotesClient
        domain = AppDomain.CreateDomain(name, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim c = CType(domain.CreateInstanceAndUnwrap(GetType(NotesClient).Assembly.FullName, GetType(NotesClient).FullName), NotesClient)
        id = c.SignIn(Path.Combine(_folder, name), name)
        Return c
    End Function

    <Fact>
    Public Sub ANoteAnnWritesIsTakenByTheServer()
        ' The clients' folders are set in the process's environment; the other tests' is given back at the end.
        Dim xdg = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim annDomain As AppDomain = Nothing, annID As Long
        Dim ann = Client("ann", annDomain, annID)
        Try
            Assert.Equal(0, ann.WriteNote("Shopping list"))
            Assert.Equal({"Shopping list"}, ann.NoteTitles())
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", xdg)
            ann.SignOff()
            AppDomain.Unload(annDomain)
        End Try
    End Sub

    ''' <summary>Cat signed in in a domain of her own, as the tests above sign in Ann.</summary>
    Private Sub WithCat(act As Action(Of NotesClient))
        Dim xdg = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim catDomain As AppDomain = Nothing, catID As Long
        Dim cat = Client("cat", catDomain, catID)
        Try
            act(cat)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", xdg)
            cat.SignOff()
            AppDomain.Unload(catDomain)
        End Try
    End Sub

    <Fact>
    Public Sub AStarOnASavedNoteReachesTheServer()
        WithCat(Sub(cat)
                    Assert.Equal(0, cat.WriteNote("Errands"))
                    cat.StarNote("Errands")
                    Assert.Equal(True, ServerValue("SELECT is_star FROM om_notes WHERE title = 'Errands'", True))
                End Sub)
    End Sub

    <Fact>
    Public Sub ANoteEditedTwiceKeepsItsTwoEarlierVersionsInItsHistory()
        WithCat(Sub(cat)
                    Assert.Equal(0, cat.WriteNote("Agenda v1"))
                    For Each v In {"Agenda v2", "Agenda v3"}
                        cat.Settle()
                        Assert.Equal(0, cat.SaveNote(v))
                    Next
                    Assert.Equal({"Agenda v2", "Agenda v1"}, cat.HistoryTitles("Agenda v3"))
                End Sub)
    End Sub

    <Fact>
    Public Sub ANoteAnnSharesWithBenIsListedByBensClient()
        Dim xdg = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim annDomain As AppDomain = Nothing, benDomain As AppDomain = Nothing, annID, benID As Long
        Dim ann = Client("ann", annDomain, annID), ben = Client("ben", benDomain, benID)
        Try
            Assert.Equal(0, ann.WriteNote("Plan"))
            ann.ShareNote("Plan", benID)
            Assert.Equal({"Plan"}, ben.NoteTitles())
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", xdg)
            ann.SignOff()
            ben.SignOff()
            AppDomain.Unload(annDomain)
            AppDomain.Unload(benDomain)
        End Try
    End Sub
End Class
