Imports System.Reflection
Imports BELREDOR.Desk
Imports BELREDOR.Host
Imports DeskServer
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The Desk's agent side signed in to the ticket server stand-in on 127.0.0.1, driven through its own forms.</summary>
Public Class DeskTests
    Implements IDisposable

    Private Shared ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly _server As New TicketServer(DeskStore.Sample(), IO.Path.Combine(_dir, "files"))
    Private ReadOnly _host As New PluginHost
    Private ReadOnly _module As New DeskModule
    Private _main As Main

    Public Sub New()
        IO.Directory.CreateDirectory(_dir)
        _server.Start(0, 0)
        Dim settings = String.Format("0||0||http://127.0.0.1:{0}||||", _server.HttpPort)
        _module.Init(_host, GetType(DeskModule).FullName, "127.0.0.1:" & _server.TcpPort, settings)
        _module.Enabled(_dir, "127.0.0.1:" & _server.TcpPort, settings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _module.SignOff()
        _main?.Dispose()
        _server.Stop()
    End Sub

#Region "helpers"
    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim until = Date.Now.AddSeconds(15)
        While Not condition()
            Assert.True(Date.Now < until, "timed out waiting for " & what)
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        Return CType(_main.Controls.Find(name, True).FirstOrDefault(), T)
    End Function

    Private Shared Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    Private Function Grid() As DataGridView
        Return Find(Of DataGridView)("dgvTicket")
    End Function

    Private Function GridSubjects() As String()
        Return Grid().Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.Cells(0), BELREDOR.Common.DeskTextAndImageCell).TicketSubject).OrderBy(Function(x) x).ToArray()
    End Function

    ''' <summary>Opens the Desk tab and signs in through its login view as the stand-in's "agent".</summary>
    Private Sub SignIn()
        _main = New Main()
        _host.MainForm = _main
        _main.Show()
        WaitFor(Function() Find(Of Control)("stxtUsername") IsNot Nothing, "the login view")
        CType(Find(Of Control)("stxtUsername"), Object).TBox.Text = "agent"
        CType(Find(Of Control)("stxtPassw"), Object).TBox.Text = "secret"
        Click(Find(Of Control)("lblLogin"))
        WaitFor(Function() Grid() IsNot Nothing AndAlso Grid().Rows.Count = 2, "the open tickets")
    End Sub
#End Region

    <Fact>
    Public Sub SignInFillsTheTicketListByTabWithCounts()
        SignIn()
        Assert.Equal({"Cannot sign in", "Invoice copy"}, GridSubjects())
        ' Each row draws the ticket it holds: its first row has ink in the list's dark text colours.
        Using bmp As New Bitmap(Grid().Width, Grid().Height)
            Grid().DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
            Dim r = Grid().GetRowDisplayRectangle(0, False), ink = 0
            For x = r.Left To r.Right - 1
                For y = r.Top To r.Bottom - 1
                    Dim c = bmp.GetPixel(x, y)
                    If Math.Max(c.R, Math.Max(c.G, c.B)) < 140 Then ink += 1
                Next
            Next
            Assert.True(ink > 100, "ink pixels in the first row: " & ink)
        End Using
        Assert.Equal("Open(2)", Find(Of Label)("lblOpen").Text)
        Assert.Equal("Pending(1)", Find(Of Label)("lblPending").Text)
        Assert.Equal("Closed(1)", Find(Of Label)("lblClosed").Text)

        Click(Find(Of Label)("lblPending"))
        WaitFor(Function() GridSubjects().SequenceEqual({"Waiting for logs"}), "the pending tab")
        Click(Find(Of Label)("lblClosed"))
        WaitFor(Function() GridSubjects().SequenceEqual({"Old question"}), "the closed tab")
        Click(Find(Of Label)("lblMentions"))
        WaitFor(Function() GridSubjects().SequenceEqual({"Invoice copy"}), "the mentions tab")
    End Sub

    Private Function Ticket(subject As String) As JObject
        SyncLock _server.Store
            Return _server.Store.Tickets.First(Function(t) CStr(t("subject")) = subject)
        End SyncLock
    End Function

    ''' <summary>The page's window.external of an open ticket (what its script calls).</summary>
    Private Shared Function Script(desk As TicketDetail) As DeskScriptHelper
        Return CType(CType(desk.Controls.Find("webTicket", True)(0), WebBrowser).ObjectForScripting, DeskScriptHelper)
    End Function

    <Fact>
    Public Sub OpenTicketReplyWithAttachmentChangeStatusAndAssignee()
        SignIn()
        Dim t = Ticket("Cannot sign in")
        Dim id = CStr(t("_id"))
        DeskActions.OpenTicketDetailIfNotExists(id, True)
        WaitFor(Function() CollectionHelper.CheckDeskExists(id), "the ticket tab")
        Dim page = Script(CollectionHelper.GetDesk(id))

        page.SendMessage("E", "Please try the new version.")
        WaitFor(Function() TicketCollections.GetTicket(id).Content = "Please try the new version.", "the reply")
        Dim reply = CType(t("reply").Last, JObject)
        Assert.Equal("Please try the new version.", CStr(reply("content")))
        Assert.Equal("op1", CStr(reply("from")("id")))

        Dim file = IO.Path.Combine(_dir, "log.txt")
        IO.File.WriteAllText(file, "trace 42")
        DeskActions.UploadAllFiles(id, CStr(reply("_id")), {file})
        Dim att = CType(reply("att")(0), JObject)
        Assert.Equal("log.txt", CStr(att("filename")))
        Dim url = DeskActions.GetFileUrl(DeskStore.EntityName, Date.Now, CStr(att("file")), "")
        Assert.Equal("trace 42", New Net.WebClient().DownloadString(url))

        page.ChangeStatus("P")
        WaitFor(Function() TicketCollections.GetTicket(id).Status = "P", "the status change")
        Assert.Equal("P", CStr(t("status")))
        WaitFor(Function() Find(Of Label)("lblOpen").Text = "Open(1)", "the open count")
        Assert.Equal("Progress(2)", Find(Of Label)("lblProgress").Text)

        page.ChangeAssignee("op2")
        WaitFor(Function() TicketCollections.GetTicket(id).Assignee = "op2", "the new assignee")
        Assert.Equal("op2", CStr(t("assignee")))
    End Sub

    ''' <summary>A ticket's attachment that runs a program when opened (setup.exe) is not fetched to be started: its link
    ''' goes to the browser; a text file is fetched and opened as before.</summary>
    <Fact>
    Public Sub AnAttachmentThatRunsAProgramIsNotFetchedToBeStarted()
        SignIn()
        Dim id = CStr(Ticket("Cannot sign in")("_id"))
        DeskActions.OpenTicketDetailIfNotExists(id, True)
        WaitFor(Function() CollectionHelper.CheckDeskExists(id), "the ticket tab")
        Dim page = Script(CollectionHelper.GetDesk(id))
        Dim folder = IO.Path.Combine(_dir, "files", DeskStore.EntityName, Date.Now.ToString("MM-yyyy", Globalization.CultureInfo.InvariantCulture))
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "notes.txt"), "trace 42")
        IO.File.WriteAllText(IO.Path.Combine(folder, "setup.exe"), "not a program")
        page.DownloadAndOpenURL(DeskActions.GetFileUrl(DeskStore.EntityName, Date.Now, "notes.txt", ""))
        page.DownloadAndOpenURL(DeskActions.GetFileUrl(DeskStore.EntityName, Date.Now, "setup.exe", ""))
        Assert.Equal({"notes.txt"}, IO.Directory.GetFiles(IO.Path.Combine(_dir, "Temp", "Desk", "Files"), "*", IO.SearchOption.AllDirectories).Select(Function(f) IO.Path.GetFileName(f)))
    End Sub

    Private Function ListForm() As TicketList
        Return CType(Find(Of Control)("TicketList"), TicketList)
    End Function

    <Fact>
    Public Sub CreateANewTicketAndFindItBySearch()
        SignIn()
        Dim menu = CType(GetType(TicketList).GetProperty("mnuNewTicket", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ListForm()), ToolStripMenuItem)
        menu.PerformClick()
        WaitFor(Function() CollectionHelper.CheckNewDeskExists(), "the new ticket tab")
        Dim page = CType(CType(CollectionHelper.GetNewDesk().Controls.Find("webTicket", True)(0), WebBrowser).ObjectForScripting, DeskScriptHelper)
        page.SendNewTicket("", "Fay", "fay@example.test", "", "op1", "Printer jam", "Paper stuck in tray 2.", "d1", "", "")
        WaitFor(Function()
                    SyncLock _server.Store
                        Return _server.Store.Tickets.Any(Function(t) CStr(t("subject")) = "Printer jam")
                    End SyncLock
                End Function, "the ticket on the server")
        Dim created = Ticket("Printer jam")
        Assert.Equal("fay@example.test", CStr(created("from")("email")))
        Assert.Equal("O", CStr(created("status")))
        ' The server's new-ticket notice (NTN) puts it in the open list without a Refresh.
        WaitFor(Function() GridSubjects().Contains("Printer jam"), "the new ticket in the open list")

        Dim search = Find(Of Control)("txtSearch")
        Dim box = CType(CType(search, Object).TBox, TextBox)
        box.Text = "printer"
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, {New KeyEventArgs(Keys.Enter)})
        Dim found = Find(Of DataGridView)("dgvFilterTicket")
        WaitFor(Function() found.Rows.Count = 1, "the search result")
        Assert.Equal("Printer jam", CType(found.Rows(0).Cells(0), BELREDOR.Common.DeskTextAndImageCell).TicketSubject)
    End Sub

    <Fact>
    Public Sub TheHostGivesTheDeskItsTicketServerFromItsSettingsAndItsAlertsCountOnItsTab()
        Dim settings = GetType(PluginHost).Assembly.GetType("BELREDOR.Host.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings.GetType().GetProperty("DeskServer").SetValue(settings, "127.0.0.1:" & _server.TcpPort)
        settings.GetType().GetProperty("DeskOptions").SetValue(settings, String.Format("0||0||http://127.0.0.1:{0}||||", _server.HttpPort))
        DeskModule.HOST_IP = Nothing
        Dim p As New PluginHost.LoadedPlugin With {.Names = {Plugin.PluginNames.OUTPUT_DESK}, .Module = _module}
        _host.AddPlugin(p)
        Assert.Equal("127.0.0.1:" & _server.TcpPort, DeskModule.HOST_IP)
        SignIn()
        WaitFor(Function() p.Notifications > 0, "the Desk's alert on its tab")
    End Sub

    <Fact>
    Public Sub SettingsSetTheAgentNotAvailable()
        SignIn()
        Click(Find(Of Label)("lblSettings"))
        WaitFor(Function() Application.OpenForms.OfType(Of TicketSettings).Any(), "the settings")
        Dim settings = Application.OpenForms.OfType(Of TicketSettings).First()
        Dim item = CType(GetType(TicketSettings).GetProperty("tsmNotAvailable", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(settings), ToolStripMenuItem)
        item.PerformClick()
        WaitFor(Function() CStr(_server.Store.FindOperator("op1")("status")) = "A", "the status on the server")
        settings.Close()
    End Sub

    ''' <summary>With the messenger's status mirrored (appear offline), the agent's own Online sets the desk available ("1"
    ''' on the server) and Offline sets it not available ("A"), as the settings' menu does.</summary>
    <Fact>
    Public Sub TheMirroredMessengerStatusSetsTheAgentAvailableOrNot()
        SignIn()
        DeskModule.IS_APPEAR_OFFLINE = True
        Dim u As New BELREDOR.User.UserInfo With {.UserId = BELREDOR.User.UserServices.GetCurrentUserID(), .UserStatus = BELREDOR.User.UserStatus.Online}
        BELREDOR.User.UserServices.RaiseEvent_OnStatusChange(u)
        WaitFor(Function() CStr(_server.Store.FindOperator("op1")("status")) = "1", "available on the server")
        u.UserStatus = BELREDOR.User.UserStatus.Offline
        BELREDOR.User.UserServices.RaiseEvent_OnStatusChange(u)
        WaitFor(Function() CStr(_server.Store.FindOperator("op1")("status")) = "A", "not available on the server")
        Click(Find(Of Label)("lblSettings"))
        WaitFor(Function() Application.OpenForms.OfType(Of TicketSettings).Any(), "the settings")
        Dim settings = Application.OpenForms.OfType(Of TicketSettings).First()
        Assert.Equal("Not Available", CType(GetType(TicketSettings).GetProperty("lnkStatus", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(settings), LinkLabel).Text)
        settings.Close()
    End Sub

    ''' <summary>The assistant's improved email reply, shown in the dialog and sent from it, keeps its line breaks.</summary>
    <Fact>
    Public Sub TheImprovedReplyKeepsItsLineBreaks()
        Using f As New ImproveReplyForm("Hi")
            f.AppendImprovedReply("Dear Fay," & vbCrLf & "it works now.", True, False)
            f.AppendImprovedReply(vbLf & "Agent", True, True)
            Assert.Equal("Dear Fay," & vbCrLf & "it works now." & vbCrLf & "Agent", f.ImprovedText)
        End Using
    End Sub

    ''' <summary>With Sales chosen, the desk list made anew (another tab and back: the host closes it and makes a new one)
    ''' shows Sales over Sales' rows.</summary>
    <Fact>
    Public Sub TheDeskListMadeAnewShowsTheDepartmentChosen()
        SignIn()
        Dim menu = CType(GetType(TicketList).GetProperty("mnuDepartments", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ListForm()), ContextMenuStrip)
        WaitFor(Function() menu.Items.Count = 4, "the departments")
        menu.Items(3).PerformClick()
        WaitFor(Function() GridSubjects().SequenceEqual({"Invoice copy"}), "Sales' open tickets")

        _main.Close()
        _main = New Main()
        _host.MainForm = _main
        _main.Show()
        WaitFor(Function() Grid() IsNot Nothing, "the list made anew")
        Assert.Equal("Sales", Find(Of Label)("lblDepartment").Text)
        Assert.Equal({"Invoice copy"}, GridSubjects())
    End Sub

    ''' <summary>A department whose open total is past 32767 lists its first tickets and offers More for the rest.</summary>
    <Fact>
    Public Sub ADepartmentOfMoreThan32767OpenTicketsOffersMore()
        SignIn()
        SyncLock _server.Store
            For i = 1 To 32768
                _server.Store.AddTicket("Bulk " & i, "Text.", "Fay", "fay@example.test", "O", "", "d2")
            Next
        End SyncLock
        Dim menu = CType(GetType(TicketList).GetProperty("mnuDepartments", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ListForm()), ContextMenuStrip)
        WaitFor(Function() menu.Items.Count = 4, "the departments")
        menu.Items(3).PerformClick()
        WaitFor(Function() Grid().Rows.Count = 20, "Sales' first open tickets")
        Assert.Equal("Open(32769)", Find(Of Label)("lblOpen").Text)
        Assert.True(Find(Of Label)("lblMore").Visible)
    End Sub

    ''' <summary>My Tickets (department "0") lists and counts the tickets assigned to the signed-in agent (op1); a ticket of
    ''' no one's (the agent's mention) put to Pending is counted there but stays out of the list.</summary>
    <Fact>
    Public Sub MyTicketsListsAndCountsTheAgentsTickets()
        SignIn()
        CType(GetType(TicketList).GetProperty("mnuMyTickets", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ListForm()), ToolStripMenuItem).PerformClick()
        WaitFor(Function() GridSubjects().SequenceEqual({"Cannot sign in"}) AndAlso Find(Of Label)("lblOpen").Text = "Open(1)", "op1's open tickets")
        Assert.Equal("Pending(0)", Find(Of Label)("lblPending").Text)
        Assert.Equal("Closed(1)", Find(Of Label)("lblClosed").Text)
        Click(Find(Of Label)("lblProgress"))
        WaitFor(Function() GridSubjects().SequenceEqual({"Crash on start"}), "op1's tickets in progress")

        Dim id = CStr(Ticket("Invoice copy")("_id"))
        Click(Find(Of Label)("lblMentions"))
        WaitFor(Function() TicketCollections.GetTicket(id) IsNot Nothing, "the agent's mention")
        Click(Find(Of Label)("lblPending"))
        WaitFor(Function() Grid().Rows.Count = 0, "op1's empty pending tab")
        DeskActions.OpenTicketDetailIfNotExists(id, True)
        WaitFor(Function() CollectionHelper.CheckDeskExists(id), "the ticket tab")
        Script(CollectionHelper.GetDesk(id)).ChangeStatus("H")
        WaitFor(Function() Find(Of Label)("lblPending").Text = "Pending(1)", "the pending count")
        Assert.Empty(GridSubjects())
    End Sub

    ''' <summary>A reply and a status from a ticket's window opened before the list was made anew: the ticket's row in
    ''' Progress, made from the cached ticket, shows that reply as its last one.</summary>
    <Fact>
    Public Sub ATicketAnsweredFromAWindowOpenedBeforeASwitchShowsItsReplyInItsNewView()
        SignIn()
        Dim id = CStr(Ticket("Cannot sign in")("_id"))
        DeskActions.OpenTicketDetailIfNotExists(id, True)
        WaitFor(Function() CollectionHelper.CheckDeskExists(id), "the ticket tab")
        _main.Close()
        _main = New Main()
        _host.MainForm = _main
        _main.Show()
        WaitFor(Function() Grid() IsNot Nothing, "the list made anew")

        Dim page = Script(CollectionHelper.GetDesk(id))
        page.SendMessage("E", "Please try the new version.")
        WaitFor(Function() TicketCollections.GetTicket(id).Content = "Please try the new version.", "the reply")
        page.ChangeStatus("P")
        WaitFor(Function() Find(Of Label)("lblProgress").Text = "Progress(2)", "the progress count")
        Click(Find(Of Label)("lblProgress"))
        WaitFor(Function() GridSubjects().Contains("Cannot sign in"), "the ticket in Progress")
        Dim cell = Grid().Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.Cells(0), BELREDOR.Common.DeskTextAndImageCell)).First(Function(c) c.TicketId = id)
        Assert.Equal("agent", cell.FromName)
        Assert.Equal("Please try the new version.", cell.TicketLastReply)
    End Sub

    ''' <summary>A contact's recent tickets (GCONT) without a ticket id, for a contact no open ticket has, go to no ticket.</summary>
    <Fact>
    Public Sub RecentTicketsOfAContactWithNoOpenTicketGoToNoTicket()
        SignIn()
        Dim id = CStr(Ticket("Cannot sign in")("_id"))
        DeskActions.OpenTicketDetailIfNotExists(id, True)
        WaitFor(Function() CollectionHelper.CheckDeskExists(id), "the ticket tab")
        Dim route = GetType(TicketRouter).GetMethod("GetTicketID", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.True(String.IsNullOrEmpty(CStr(route.Invoke(Nothing, {JObject.Parse("{""type"":""GCONT"",""cid"":""another-contact""}")}))))
    End Sub

End Class
