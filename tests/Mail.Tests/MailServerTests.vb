Imports BELREDOR.CALTANIA
Imports BELREDOR.Host
Imports BELREDOR.Mail
Imports Xunit

''' <summary>
''' Mail through the server program (Server.Tests' ServerProcess): two client programs (030's host with the mail
''' plug-in) signed in as Ann and Ben, each in an AppDomain and user folder of its own (the plug-in keeps its host
''' and stores in shared fields). Each is the other's favourite, so each is in the other's roster.
''' </summary>
Public Class MailServerTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "mailserver-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As ServerProcess)
        ' The client's data layer (012) takes this domain's EF configuration first, before the server's users are made.
        Directory.CreateDirectory(_folder)
        Call New BELREDOR.OMDB.OMRepository(Path.Combine(_folder, "om.db")).GetNotesCount()
        ' The compose forms' spell check (WeCantSpell) crashes Mono when its word list is first made in an application domain
        ' that is later unloaded: it is made once in this domain first.
        Call New NHunspellExtender.NHunspellTextBoxExtender().ChangeSpellCheckLanguage()
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben")
        Dim d = AppDomain.CreateDomain("favourites", Nothing, AppDomain.CurrentDomain.SetupInformation)
        d.SetData("folder", server.Folder)
        d.DoCallBack(AddressOf MakeFavourites)
        AppDomain.Unload(d)
    End Sub

    Private Shared Sub MakeFavourites()
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(CStr(AppDomain.CurrentDomain.GetData("folder")), "DraleZa.db3")))
        db.AddUserFavorite(db.GetUser("ann").UserID, db.GetUser("ben").UserID)
        db.AddUserFavorite(db.GetUser("ben").UserID, db.GetUser("ann").UserID)
    End Sub

    ''' <summary>A client program with the mail plug-in, in the domain it is made in.</summary>
    Public Class MailClient
        Inherits MarshalByRefObject
        Private _host As PluginHost

        Public Sub SignIn(folder As String, name As String, other As String)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
            _host = New PluginHost
            ' The main window: what the server sends reaches the plug-in on its thread, as in the program.
            _host.MainForm = New Form()
            If _host.MainForm.Handle = IntPtr.Zero Then Throw New InvalidOperationException("no window")
            _host.AddPlugin(New PluginHost.LoadedPlugin With {.Names = {"Mail"}, .Module = New MailModule, .Assembly = GetType(MailModule).Assembly,
                            .ListClassName = Plugin.PluginListClassNames.MAIL, .DetailClassName = Plugin.PluginDetailClassNames.MAIL})
            Dim err = _host.SignIn("127.0.0.1", 14120, name, name & "-pw")
            If err IsNot Nothing Then Throw New InvalidOperationException(err)
            If Not Threading.SpinWait.SpinUntil(Function() _host.GetUserList().Any(Function(u) u.Name = other), 30000) Then Throw New TimeoutException("no roster")
        End Sub

        ''' <summary>New mail: the start of the recipient's name typed and the suggestion taken (Enter), subject, body, a file
        ''' dropped on the body where one is given, Send.</summary>
        Public Sub SendMail(toName As String, subject As String, body As String, Optional file As String = Nothing)
            Dim frm As New frmMailCompose()
            _host.ShowDetailForm(frm, True)
            frm.txtMailUser2.TBox.Text = toName.Substring(0, 2)
            GetType(frmMailCompose).GetMethod("tKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {frm.txtMailUser2})
            frm.txtSubject.Text = subject
            frm.txtMail.Text = body
            If file IsNot Nothing Then GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.txtMail,
                {New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.lblSend, {EventArgs.Empty})
        End Sub

        ''' <summary>The subjects of this month's received mails, once there is one; the window's messages are handled
        ''' meanwhile (a received mail waits in the plug-in's to-do queue for its timer).</summary>
        Public Function InboxSubjects(Optional seconds As Integer = 30) As String()
            Dim until = Date.Now.AddSeconds(seconds)
            Dim subjects As String()
            Do
                Application.DoEvents()
                ' The month's table is made with its first entry; until then there is no list.
                Dim mails = BELREDOR.File.DBHelper.OMLOGDB.GetMails(BELREDOR.File.DBHelper.GetTableName(Now), "R")
                subjects = If(mails Is Nothing, {}, mails.Select(Function(m) m.Subject).ToArray())
                If subjects.Length > 0 OrElse Date.Now > until Then Return subjects
                Threading.Thread.Sleep(200)
            Loop
        End Function

        ''' <summary>Popup New Mail Window ticked in the mail settings, which are then closed (MailSettings.CloseMe keeps and
        ''' stores the box's state).</summary>
        Public Sub SetPopupNewMail()
            Dim frm As New MailSettings()
            frm.Show()
            frm.chkPopup.Checked = True
            frm.CloseMe()
        End Sub

        ''' <summary>The subjects of the mail windows open, once there is one (the window's messages handled meanwhile).</summary>
        Public Function OpenMailSubjects() As String()
            Dim until = Date.Now.AddSeconds(30)
            Do
                Application.DoEvents()
                Dim subjects = Application.OpenForms.OfType(Of frmMailDisplay)().Select(Function(f) f.lblSubjd.Text).ToArray()
                If subjects.Length > 0 OrElse Date.Now > until Then Return subjects
                Threading.Thread.Sleep(200)
            Loop
        End Function

        ''' <summary>Whether the compose windows have closed, within 30 s (the window's messages handled meanwhile).</summary>
        Public Function ComposeClosed() As Boolean
            Return Threading.SpinWait.SpinUntil(Function()
                                                    Application.DoEvents()
                                                    Return Not Application.OpenForms.OfType(Of frmMailCompose)().Any()
                                                End Function, 30000)
        End Function

        ''' <summary>The window's messages handled for a moment (the plug-in's timers: a mail waiting on its attachment).</summary>
        Public Sub Pump()
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        End Sub

        Public Sub SignOff()
            _host.SignOff()
        End Sub
    End Class

    Private Function Client(name As String, other As String, ByRef domain As AppDomain) As MailClient
        domain = AppDomain.CreateDomain(name, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim c = CType(domain.CreateInstanceAndUnwrap(GetType(MailClient).Assembly.FullName, GetType(MailClient).FullName), MailClient)
        c.SignIn(Path.Combine(_folder, name), name, other)
        Return c
    End Function

    ''' <summary>Ann and Ben signed in, each in a domain of their own; the clients' folders are set in the process's
    ''' environment, and the other tests' is given back at the end.</summary>
    Private Sub AnnAndBen(act As Action(Of MailClient, MailClient))
        Dim xdg = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim annDomain As AppDomain = Nothing, benDomain As AppDomain = Nothing
        Dim ann = Client("ann", "ben", annDomain), ben = Client("ben", "ann", benDomain)
        Try
            act(ann, ben)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", xdg)
            ann.SignOff()
            ben.SignOff()
            AppDomain.Unload(annDomain)
            AppDomain.Unload(benDomain)
        End Try
    End Sub

    <Fact>
    Public Sub AMailAnnSendsReachesBensInbox()
        AnnAndBen(Sub(ann, ben)
                 ann.SendMail("ben", "Budget", "Please check the budget.")
                 Assert.Equal({"Budget"}, ben.InboxSubjects())
             End Sub)
    End Sub

    <Fact>
    Public Sub AMailToBenSignedOutReachesHisInboxAtHisNextSignIn()
        AnnAndBen(Sub(ann, ben)
                 ben.SignOff()
                 ann.SendMail("ben", "Minutes", "The minutes of today's meeting.")
                 ' The server keeps it for Ben meanwhile.
                 For i = 1 To 20
                     ann.Pump()
                 Next
                 ben.SignIn(Path.Combine(_folder, "ben"), "ben", "ann")
                 Assert.Equal({"Minutes"}, ben.InboxSubjects())
             End Sub)
    End Sub

    <Fact>
    Public Sub AMailsAttachmentReachesBenWithTheSameBytesAndAnnsComposeWindowCloses()
        AnnAndBen(Sub(ann, ben)
                 Dim bytes(2999) As Byte
                 Call New Random(7).NextBytes(bytes)
                 Dim file = Path.Combine(_folder, "report.bin")
                 IO.File.WriteAllBytes(file, bytes)
                 ann.SendMail("ben", "Report", "The report is attached.", file)
                 ' The file goes first (to the group-file address, kept by the server for each recipient), then the mail.
                 Dim received = Path.Combine(_folder, "ben", "BELREDOR", "MailInbox", "report.bin")
                 Dim until = Date.Now.AddSeconds(60)
                 Do Until ben.InboxSubjects(0).Length > 0 OrElse Date.Now > until
                     ann.Pump()
                 Loop
                 Assert.Equal({"Report"}, ben.InboxSubjects())
                 Assert.Equal(bytes, IO.File.ReadAllBytes(received))
                 Assert.True(ann.ComposeClosed(), "the compose window stayed open")
             End Sub)
    End Sub

    <Fact>
    Public Sub WithPopupNewMailOnANewMailOpensInItsWindow()
        AnnAndBen(Sub(ann, ben)
                 ben.SetPopupNewMail()
                 ann.SendMail("ben", "Lunch", "Lunch at noon?")
                 Assert.Equal({"Lunch"}, ben.OpenMailSubjects())
             End Sub)
    End Sub

    <Fact>
    Public Sub ThePopupChoiceStoredInMailSettingsActsAfterBensProgramStartsAgain()
        AnnAndBen(Sub(ann, ben) ben.SetPopupNewMail())
        AnnAndBen(Sub(ann, ben)
                 ann.SendMail("ben", "Lunch", "Lunch at noon?")
                 Assert.Equal({"Lunch"}, ben.OpenMailSubjects())
             End Sub)
    End Sub
End Class
