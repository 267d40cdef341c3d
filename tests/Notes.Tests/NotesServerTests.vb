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
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben")
    End Sub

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

        ''' <summary>What the share dialog's OK does (Actions.SaveSharedNotesUsers): the note goes to the user as a reader.</summary>
        Public Sub ShareNote(title As String, withUserID As Long)
            Dim note = NotesModule.OMDB.GetNotesList(_host.CurrentUser.UserId).Single(Function(n) n.Title = title)
            Actions.SaveSharedNotesUsers(note, False, New List(Of OMDB.DTO.NotesUser) From {
                New OMDB.DTO.NotesUser With {.NoteID = note.NoteID, .UserID = _host.CurrentUser.UserId, .Role = "O", .IsActive = True},
                New OMDB.DTO.NotesUser With {.NoteID = note.NoteID, .UserID = withUserID, .Role = "R", .IsActive = True}})
        End Sub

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
