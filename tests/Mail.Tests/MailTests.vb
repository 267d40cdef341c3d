Imports System.Threading
Imports BELREDOR.Host
Imports BELREDOR.Mail
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>The mail plug-in in the client program, with its own databases, signed in as ann (7) to a socket on
''' 127.0.0.1 where the test plays the server; bob (9) is in the user directory.</summary>
Public Class MailTests
    Implements IDisposable

    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly _server As New PlayedServer With {.Pump = Function(done) Pump(done, 40000)}
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New MailModule

    Public Sub New()
        IO.Directory.CreateDirectory(_dir)
        ' The main window: received elements reach the module on this (the test's) thread, as in the program.
        _host.MainForm = New Form()
        Assert.NotEqual(IntPtr.Zero, _host.MainForm.Handle)
        _module.Init(_host, GetType(MailModule).FullName)
        _module.Init(_dir, IO.Path.Combine(_dir, "om.db"), IO.Path.Combine(_dir, "omlog.db"), _dir, True, True, IO.Path.Combine(_dir, "Temp"), True)
        _host.Plugins.Add(New PluginHost.LoadedPlugin With {.Names = {"Mail"}, .Module = _module, .Assembly = GetType(MailModule).Assembly,
                          .ListClassName = Plugin.PluginListClassNames.MAIL, .DetailClassName = Plugin.PluginDetailClassNames.MAIL})
        _server.SignIn(_host)
        _server.Answer("<query xmlns=""jabber:iq:roster""><item jid=""9@srv"" name=""bob"" subscription=""both""><group>Sales</group></item></query>")
        Assert.True(SpinWait.SpinUntil(Function() _host.GetUserList().Count = 1, 10000), "no users")
        ' The mail store is 018's (DBHelper), kept in this test's folder as the program keeps it in its own.
        Dim files As New BELREDOR.File.Settings(_host.Client, Nothing, 0, _dir, IO.Path.Combine(_dir, "om.db"), IO.Path.Combine(_dir, "omlog.db"),
                                               IO.Path.Combine(_dir, "Temp"), New Version(2, 0, 70), _dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Client.CloseConnection()
        _server.Dispose()
    End Sub

    Private Shared Function Pump(done As Func(Of Boolean), Optional timeout As Integer = 10000) As Boolean
        Return SpinWait.SpinUntil(Function()
                                      Application.DoEvents()
                                      Return done()
                                  End Function, timeout)
    End Function

    Private Shared Sub ClickLabel(lbl As Label)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lbl, {EventArgs.Empty})
    End Sub

    ''' <summary>bob's mail M1 as the server hands it on, stored and listed by the module.</summary>
    Private Function ReceiveMail(list As frmMail) As DataGridView
        Dim grid = CType(list.Controls.Find("dgvMailInbox", True).Single(), DataGridView)
        SendMail()
        Assert.True(Pump(Function() grid.RowCount = 1), "the mail was not listed")
        Return grid
    End Function

    Private Sub SendMail(Optional files As String = "", Optional toname As String = "ann;")
        _server.Send("<message from=""9@srv/om"" to=""7@srv/om"" type=""chat"" id=""x1"" cmd=""8"" messageid=""M1"" mail="""" " &
             "mdate=""" & UTCFormatDate(New Date(2026, 12, 1, 9, 30, 0)) & """ sub=""Budget"" toname=""" & toname & """ pry=""L"" ft=""Segoe UI|10"" files=""" & files & """>" &
             "<body>Please check the budget.</body></message>")
    End Sub

    <Fact>
    Public Sub AComposedMailWithAnAttachmentGoesToTheServerAsOneMailElement()
        Dim file = IO.Path.Combine(_dir, "plan.txt")
        IO.File.WriteAllText(file, "plan")
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        frm.txtMailUsers.Text = "bob;"
        frm.txtSubject.Text = "Plan"
        frm.txtMail.Text = "The plan is attached."
        Dim item = frm.lsvAttach.Items.Add("plan.txt")
        item.Tag = file
        item.Name = "plan.txt"
        ClickLabel(frm.lblSend)

        Dim m = _server.NextMessage("8")
        Assert.Equal("The plan is attached.", m.Body)
        Assert.Equal("plan.txt;", m.GetAttribute("files"))
        Assert.Equal("Plan", m.GetAttribute("sub"))
        Assert.Equal("", m.GetAttribute("mail"))
        Assert.Contains("bob", m.GetAttribute("toname"))
        Assert.Equal("9", m.GetAttribute("tou"))
        ' The sent copy of the attachment is kept in the sent-mail folder.
        Assert.True(IO.File.Exists(IO.Path.Combine(MAIL_SENT_PATH, "plan.txt")))
        frm.Close()
    End Sub

    <Fact>
    Public Sub AMailComposedWhileTheServerIsAwayIsKeptInTheOfflineStore()
        Dim id = "m" & Guid.NewGuid().ToString("N")
        ' As 002's compose calls it (SavetosendServer) for a mail.
        _host.Saveofflinemsg(Now, 7L, 0, "bob", "ann", id, "body", "9", "Subject", "H", "", False, False, True, False, "", "", "", "", "", 0L, "", False, "", "mailplugin", "srv", False, "", False, "", False, False)
        Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & IO.Path.Combine(_dir, "omlog.db")), cmd = c.CreateCommand()
            c.Open()
            cmd.CommandText = "SELECT subject || '|' || priority || '|' || ismail FROM om_offline_message WHERE messageid = @id"
            cmd.Parameters.AddWithValue("@id", id)
            Assert.Equal("Subject|H|1", CStr(cmd.ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub AReceivedMailIsStoredAndListedInTheInbox()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = Assert.IsType(Of frmMail)(_host.GetListForm())
        list.Show()
        Dim grid = ReceiveMail(list)

        Dim stored = BELREDOR.File.DBHelper.OMLOGDB.GetMail(BELREDOR.File.DBHelper.GetTableName(New Date(2026, 12, 1)), "M1")
        Assert.NotNull(stored)
        Assert.Equal("Budget", stored.Subject)
        Assert.Equal("Please check the budget.", stored.Message)
        Assert.Contains("Budget", CStr(grid(0, 0).Value))
        list.Close()
    End Sub

    ''' <summary>ann on the Notes tab gets bob's mail (the module adds a row only to the list shown): back on the Mail tab
    ''' it is a row of her inbox.</summary>
    <Fact>
    Public Sub AMailThatCameWhileTheNotesTabWasShownIsInTheInboxWhenTheMailTabIsShownAgain()
        Dim notes As New BELREDOR.Notes.NotesModule
        notes.Init(_host, GetType(BELREDOR.Notes.NotesModule).FullName)
        notes.Init(_dir, IO.Path.Combine(_dir, "om.db"), IO.Path.Combine(_dir, "omlog.db"), _dir, True, True, IO.Path.Combine(_dir, "Temp"), True)
        _host.Plugins.Add(New PluginHost.LoadedPlugin With {.Names = {"Notes"}, .Module = notes, .Assembly = notes.GetType().Assembly, .ListClassName = Plugin.PluginListClassNames.NOTES})
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        _host.GetListForm().Show()
        _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
        SendMail()
        Assert.True(Pump(Function() BELREDOR.File.DBHelper.OMLOGDB.GetMail(BELREDOR.File.DBHelper.GetTableName(New Date(2026, 12, 1)), "M1") IsNot Nothing), "the mail was not stored")

        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = Assert.IsType(Of frmMail)(_host.GetListForm())
        list.Show()
        Dim grid = CType(list.Controls.Find("dgvMailInbox", True).Single(), DataGridView)
        Assert.True(Pump(Function() grid.RowCount = 1), "the mail is not in the inbox")
        list.Close()
    End Sub

    ''' <summary>The Notes tab shown and the Mail tab again, as the main window's tabs do: the mail list is made anew.</summary>
    Private Function MailListMadeAnew() As frmMail
        Dim notes As New BELREDOR.Notes.NotesModule
        notes.Init(_host, GetType(BELREDOR.Notes.NotesModule).FullName)
        _host.Plugins.Add(New PluginHost.LoadedPlugin With {.Names = {"Notes"}, .Module = notes, .Assembly = notes.GetType().Assembly, .ListClassName = Plugin.PluginListClassNames.NOTES})
        _host.OpenListForm(Plugin.PluginListClassNames.NOTES)
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = CType(_host.GetListForm(), frmMail)
        list.Show()
        Return list
    End Function

    ''' <summary>ann opens bob's mail, goes to Notes and back, and deletes it in its window (Yes): its row leaves the inbox
    ''' shown.</summary>
    <Fact>
    Public Sub AMailDeletedInItsWindowAfterATabSwitchLeavesTheInboxShown()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim first = CType(_host.GetListForm(), frmMail)
        first.Show()
        ReceiveMail(first)
        Dim shown As New frmMailDisplay("M1", BELREDOR.File.DBHelper.GetTableName(New Date(2026, 12, 1)), False, True)
        _host.ShowDetailForm(shown, True)
        Dim list = MailListMadeAnew()
        Dim grid = CType(list.Controls.Find("dgvMailInbox", True).Single(), DataGridView)
        Assert.Equal(1, grid.RowCount)

        DeleteAnsweringYes(shown)
        Assert.Equal(0, grid.RowCount)
        list.Close()
    End Sub

    ''' <summary>Delete in the mail's window, and Yes in the box it asks.</summary>
    Private Shared Sub DeleteAnsweringYes(shown As frmMailDisplay)
        Dim yes As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
        AddHandler yes.Tick, Sub() Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Modal)?.Controls.OfType(Of Button)().First().PerformClick()
        shown.mnuDelete.PerformClick()
        yes.Dispose()
    End Sub

    ''' <summary>bob's mail with plan.txt (received into MailInbox), opened from ann's list: the window's save link writes
    ''' the file's bytes where she saves it, and Delete there (Yes) removes it from MailInbox.</summary>
    <Fact>
    Public Sub AReceivedMailsAttachmentSavesFromItsWindowAndDeleteThereRemovesItFromMailInbox()
        Dim received = IO.Path.Combine(MAIL_INBOX_PATH, "plan.txt"), saved = IO.Path.Combine(_dir, "saved.txt")
        IO.File.WriteAllText(received, "the plan")
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = CType(_host.GetListForm(), frmMail)
        list.Show()
        Dim grid = CType(list.Controls.Find("dgvMailInbox", True).Single(), DataGridView)
        SendMail("plan.txt;")
        Assert.True(Pump(Function() grid.RowCount = 1), "the mail was not listed")
        list.ClickMailToView(0, grid, False)
        Dim shown = Application.OpenForms.OfType(Of frmMailDisplay)().Single()
        ' The save dialog: the path typed in its file name box, then Save.
        Dim answer As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
        AddHandler answer.Tick, Sub()
                                    Dim dialog = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Modal)
                                    If dialog Is Nothing Then Return
                                    dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.Text = "plan.txt").Text = saved
                                    dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Save").PerformClick()
                                End Sub
        ClickLabel(shown.lnkSaveAttach)
        answer.Dispose()
        Assert.Equal("the plan", IO.File.ReadAllText(saved))

        DeleteAnsweringYes(shown)
        Assert.False(IO.File.Exists(received), "the attachment stayed in MailInbox")
        list.Close()
    End Sub

    ''' <summary>With Popup New Mail Window on and no mail list made yet, bob's mail opens in its window: Delete there (Yes)
    ''' removes the mail and its file from MailInbox.</summary>
    <Fact>
    Public Sub AMailDeletedInTheWindowThatPoppedUpBeforeTheMailListIsRemoved()
        ISMAILPOPUP = True
        Dim received = IO.Path.Combine(MAIL_INBOX_PATH, "plan.txt")
        IO.File.WriteAllText(received, "the plan")
        Try
            SendMail("plan.txt;")
            Assert.True(Pump(Function() Application.OpenForms.OfType(Of frmMailDisplay)().Any()), "no window popped up")
            Dim shown = Application.OpenForms.OfType(Of frmMailDisplay)().Single()
            DeleteAnsweringYes(shown)
            Assert.Null(BELREDOR.File.DBHelper.OMLOGDB.GetMail(BELREDOR.File.DBHelper.GetTableName(New Date(2026, 12, 1)), "M1"))
            Assert.True(shown.IsDisposed, "the window stayed open")
            Assert.False(IO.File.Exists(received), "the attachment stayed in MailInbox")
        Finally
            ISMAILPOPUP = False
        End Try
    End Sub

    ''' <summary>ann opens a compose window, goes to Notes and back, shows Sent and sends: the mail is a row of the Sent view
    ''' shown.</summary>
    <Fact>
    Public Sub AMailSentFromAWindowOpenedBeforeATabSwitchIsARowOfTheSentViewShown()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        _host.GetListForm().Show()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.txtMailUsers.Text = "bob;"
        frm.txtSubject.Text = "Plan"
        frm.txtMail.Text = "Draft plan"
        Dim list = MailListMadeAnew()
        list.mnuSent.PerformClick()
        ClickLabel(frm.lblSend)
        _server.NextMessage("8")
        Assert.Equal(1, list.dgvMailSent.RowCount)
        list.Close()
    End Sub

    ''' <summary>ann mails bob, bob leaves the user list (the server's DELETEUSER) and then reads it: his read notice still
    ''' marks him as a reader of the sent mail.</summary>
    <Fact>
    Public Sub AReadNoticeFromAUserNoLongerListedStillMarksTheSentMailRead()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.txtMailUsers.Text = "bob;"
        frm.txtSubject.Text = "Plan"
        frm.txtMail.Text = "Draft plan"
        ClickLabel(frm.lblSend)
        Dim id = _server.NextMessage("8").GetAttribute("messageid")
        Dim table = BELREDOR.File.DBHelper.GetTableName(Now)
        Dim readers = Function() BELREDOR.File.DBHelper.OMLOGDB.GetMail(table, id).readusers
        Assert.Equal("9|U;", readers())
        _server.Send("<message type=""headline"" cmd=""254"" process=""DELETEUSER"" cid=""1"" key=""9@srv""/>")
        Assert.True(Pump(Function() _host.GetUserList().Count = 0), "bob is still listed")
        _server.Send("<message from=""9@srv/om"" to=""7@srv/om"" cmd=""48"" msgid=""" & id & """ tname=""" & table & """/>")
        Assert.True(Pump(Function() readers() = "9|R;"), "the read mark was lost: " & readers())
    End Sub

    <Fact>
    Public Sub ReplyAndForwardFillTheComposeFormFromTheShownMail()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = Assert.IsType(Of frmMail)(_host.GetListForm())
        list.Show()
        ReceiveMail(list)
        Dim shown As New frmMailDisplay("M1", BELREDOR.File.DBHelper.GetTableName(New Date(2026, 12, 1)), False, True)
        _host.ShowDetailForm(shown, True)
        shown.Show()
        Assert.True(Pump(Function() shown.lblSubjd.Text = "Budget"), "the mail was not shown")

        Dim reply As New frmMailCompose(shown, 0)
        Assert.Equal("RE: Budget", reply.txtSubject.Text)
        Assert.Equal("bob;", reply.txtMailUsers.Text)
        Assert.Contains("From: bob", reply.txtMail.Text)

        Dim forward As New frmMailCompose(shown, 2)
        Assert.Equal("FWD: Budget", forward.txtSubject.Text)
        Assert.Equal("", forward.txtMailUsers.Text)
        Assert.Contains("Subject: Budget", forward.txtMail.Text)
        shown.Close()
        list.Close()
    End Sub

    ''' <summary>bob's mail to ann and jimbob: its window lists both names whole (only bob's own entry is left out).</summary>
    <Fact>
    Public Sub AReceivedMailsWindowListsTheOtherRecipientsNamesWhole()
        Dim table = BELREDOR.File.DBHelper.GetTableName(New Date(2026, 12, 1))
        SendMail(toname:="ann;jimbob;")
        Assert.True(Pump(Function() BELREDOR.File.DBHelper.OMLOGDB.GetMail(table, "M1") IsNot Nothing), "the mail was not stored")
        Dim shown As New frmMailDisplay("M1", table, False, True)
        _host.ShowDetailForm(shown, True)
        shown.Show()
        Assert.True(Pump(Function() shown.lblSubjd.Text = "Budget"), "the mail was not shown")
        Assert.Equal({"ann;", "jimbob"}, shown.FLPanelUsers.Controls.OfType(Of Label)().Select(Function(l) l.Text).ToArray())
        shown.Close()
    End Sub

    ''' <summary>ann's mail to bob, opened from her Sent view: its window names bob once.</summary>
    <Fact>
    Public Sub ASentMailsWindowNamesEachRecipientOnce()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = CType(_host.GetListForm(), frmMail)
        list.Show()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.txtMailUsers.Text = "bob;"
        frm.txtSubject.Text = "Plan"
        frm.txtMail.Text = "Draft plan"
        list.mnuSent.PerformClick()
        ClickLabel(frm.lblSend)
        _server.NextMessage("8")
        list.ClickMailToView(0, list.dgvMailSent, False)
        Dim shown = Application.OpenForms.OfType(Of frmMailDisplay)().Single()
        Assert.True(Pump(Function() shown.lblSubjd.Text = "Plan"), "the mail was not shown")
        Assert.Equal({"bob"}, shown.FLPanelUsers.Controls.OfType(Of Label)().Select(Function(l) l.Text).ToArray())
        shown.Close()
        list.Close()
    End Sub

    ''' <summary>bob's announcement saved from its window (Save As): the RTF file keeps the text's backslashes and braces
    ''' and closes its groups.</summary>
    <Fact>
    Public Sub AnAnnouncementSavedAsRtfKeepsItsTextAndClosesItsGroups()
        Dim saved = IO.Path.Combine(_dir, "saved.rtf")
        Dim shown As New frmMailDisplay("A1", "bob", New Jid("9@srv"), New Date(2026, 12, 1), "", "Plans are in C:\plans\{2027}", "", False, "", Nothing, 0)
        _host.ShowDetailForm(shown, True)
        shown.Show()
        shown.sfdAnnounce.FileName = "saved.rtf"
        Dim answer As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
        AddHandler answer.Tick, Sub()
                                    Dim dialog = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Modal)
                                    If dialog Is Nothing Then Return
                                    dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.Text = "saved.rtf").Text = saved
                                    dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Save").PerformClick()
                                End Sub
        shown.mnuSave.PerformClick()
        answer.Dispose()
        Dim rtf = IO.File.ReadAllText(saved)
        Assert.Contains("Plans are in C:\\plans\\\{2027\}", rtf)
        Dim bare = rtf.Replace("\\", "").Replace("\{", "").Replace("\}", "")
        Assert.Equal(bare.Count(Function(c) c = "{"c), bare.Count(Function(c) c = "}"c))
        shown.Close()
    End Sub

    ''' <summary>bob's announcement with plan.txt in the compose window's announcement view: the file is a row of its
    ''' list, which opens the received copy.</summary>
    <Fact>
    Public Sub AnAnnouncementsFileIsListedInTheComposeWindow()
        Dim received = IO.Path.Combine(_dir, "plan.txt")
        IO.File.WriteAllText(received, "the plan")
        Dim frm As New frmMailCompose("A1", "bob", New Jid("9@srv"), New Date(2026, 12, 1), received & ";", "See the plan", "", False, "", Nothing, 0)
        _host.ShowDetailForm(frm, True)
        frm.Show()
        Dim item = frm.lsvAttach.Items.Cast(Of ListViewItem)().Single()
        Assert.Equal("plan.txt", item.Text)
        Assert.Equal(received, item.Tag)
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub TheComposeFormsSpellCheckIsOnFromItsOpeningAndMarksAMisspeltWordWhenTheBodyIsLeft()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        frm.txtMail.Text = "Plese send the report"
        GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.txtMail, {EventArgs.Empty})
        Assert.Equal({"Plese"}, frm.NHunspellTextBoxExtender1.GetMisspelledWords(frm.txtMail))
        ' Closing a form with a body asks whether to discard it.
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub TypingTheStartOfTheNameOfAUserWithNoPresenceYetShowsTheSuggestion()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        frm.txtMailUser2.TBox.Text = "bo"
        Assert.True(frm.dgvUsers.Visible, "no suggestion shown")
        Assert.Equal("bob", CStr(frm.dgvUsers(0, 0).Value))
        frm.Close()
    End Sub

    <Fact>
    Public Sub AFileDraggedOverTheMailBodyIsTakenAsACopy()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, {"plan.txt"}), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        GetType(Control).GetMethod("OnDragEnter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.txtMail, {e})
        Assert.Equal(DragDropEffects.Copy, e.Effect)
        frm.Close()
    End Sub

    <Fact>
    Public Sub AShownMailsLinksCallTheScriptHelpersOpenURL()
        Dim shown As New frmMailDisplay()
        _host.ShowDetailForm(shown, True)
        shown.Show()
        ' The link calls the page's openinnewtab, which calls OpenURL on the helper the display hands the page.
        Assert.Contains("openinnewtab('http://x.example/a')", Pathing.ConvertUrlsToLinks("see http://x.example/a"))
        Assert.Contains("function openinnewtab(url){if (url.indexOf('://') == -1) url = 'http://' + url; window.external.OpenURL(url);}", HtmlHelper.GetJavascript())
        Assert.IsType(Of ChatScriptHelper)(shown.webrMail.ObjectForScripting)
        shown.Close()
    End Sub

    ''' <summary>A sent mail to bob and carl, its list of names ending in ";": the Sent row names both, apart.</summary>
    <Fact>
    Public Sub ASentRowKeepsTheRecipientsApart()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = CType(_host.GetListForm(), frmMail)
        list.Show()
        list.AddMailSendGrid("S1", BELREDOR.Common.Modcommon.ToFullDate(New Date(2026, 12, 1, 9, 30, 0)), "bob;carl;", "Plan", "", "", "body", False)
        Assert.Contains("<D<bob;carl<D<", CStr(list.dgvMailSent(0, 0).Value))
        list.Close()
    End Sub

    ''' <summary>Down in the host's search box, then Enter: the mail opened is the one on the next result row.</summary>
    <Fact>
    Public Sub DownInTheSearchBoxMovesToTheNextResult()
        _host.OpenListForm(Plugin.PluginListClassNames.MAIL)
        Dim list = CType(_host.GetListForm(), frmMail)
        list.Show()
        Dim grid = list.dgvFilterMail
        For Each id In {"M1", "M2", "M3"}
            list.AddMailFilterInGrid(id, BELREDOR.Common.Modcommon.ToFullDate(New Date(2026, 12, 1)), "bob", "9", "Budget " & id, "", "", "body", False, False)
        Next
        grid.CurrentCell = grid(0, 0)
        Dim down = Sub() GetType(frmMail).GetMethod("OnsearchKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {Nothing, New KeyEventArgs(Keys.Down)})
        down()
        down()
        Assert.Equal(2, grid.CurrentRow.Index)
        list.Close()
    End Sub

    ''' <summary>The body's menu item Paste: the clipboard's text is in the body once.</summary>
    <Fact>
    Public Sub TheBodysPasteItemPastesTheClipboardOnce()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        Clipboard.SetText("See the plan")
        frm.mnuPasteSend.PerformClick()
        Assert.Equal("See the plan", frm.txtMail.Text)
        frm.Dispose()
    End Sub

    ''' <summary>Paste "abob;bob;" in the To box, remove bob's chip, Copy: the To list and the clipboard keep "abob;" whole.</summary>
    <Fact>
    Public Sub RemovingAChipInTheToBoxKeepsTheOtherNamesWholeAndCopyCopiesThem()
        Dim frm As New frmMailCompose()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.txtMailUser2.TBox, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Clipboard.SetText("abob;bob;")
        frm.mnuPasteUsers.PerformClick()
        ClickLabel(frm.FLPanelTo.Controls.OfType(Of MailUsers)().Single(Function(c) c.uname = "bob").lblClose)
        Assert.Equal("abob;", frm.txtMailUsers.Text)
        Clipboard.SetText("x")
        frm.mnuCopyUsers.PerformClick()
        Assert.Equal("abob;", Clipboard.GetText())
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub TheOlderMailFormsPriorityButtonTogglesHighAndLow()
        Dim frm As New frmAddMail()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        Dim priority = Function() GetType(frmAddMail).GetField("_mpriority", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm)
        frm.tbrPriority.PerformClick()
        Assert.Equal("H", priority())
        frm.tbrPriority.PerformClick()
        Assert.Equal("L", priority())
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub TheOlderMailFormOpensAndItsHeaderCloseLabelClosesIt()
        Dim frm As New frmAddMail()
        _host.ShowDetailForm(frm, True)
        frm.Show()
        ClickLabel(frm.lblHeaderClose)
        Assert.True(frm.IsDisposed)
    End Sub
End Class
