Imports System.Reflection
Imports BELREDOR.Host
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>The client program's chat windows between users signed in to the server program: messages, an offline
''' message at the next sign-in, and a file and a snip offered from the chat.</summary>
Public Class ChatTests
    Implements IClassFixture(Of ServerProcess), IDisposable

    Private ReadOnly _hosts As New List(Of PluginHost)

    Public Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben", "cid")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _hosts.ForEach(Sub(h) h.SignOff())
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
    End Sub

    ''' <summary>A signed-in host whose window thread is the test's (what arrives is shown while WaitFor pumps).</summary>
    Private Function SignIn(name As String) As PluginHost
        Dim host As New PluginHost With {.MainForm = New Form}
        Dim handle = host.MainForm.Handle
        Assert.Null(host.SignIn("127.0.0.1", 14120, name, name & "-pw"))
        _hosts.Add(host)
        Return host
    End Function

    Friend Shared Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 20000) As Boolean
        Dim until = Now.AddMilliseconds(ms)
        Do Until cond()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>The open chat window with the user or room of that key.</summary>
    Private Shared Function Chat(key As String) As frmChat
        Return Application.OpenForms.OfType(Of frmChat)().FirstOrDefault(Function(f) f.Key = key)
    End Function

    Friend Shared Sub Click(frm As frmChat, button As String)
        CType(GetType(frmChat).GetProperty(button, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), Button).PerformClick()
    End Sub

    ''' <summary>The text of the file offer a host shows (its prompt, which the timer declines: 018's transfer is one per
    ''' process, so no bytes are taken here).</summary>
    Private Shared Function OfferShown() As String
        Dim text As String = Nothing
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name.Contains("MessageBox")).ToArray()
                                       text = f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Where(Function(x) x.FieldType Is GetType(String)).
                                           Select(Function(x) CStr(x.GetValue(f))).FirstOrDefault(Function(v) v IsNot Nothing AndAlso v.Contains("sends you"))
                                       f.DialogResult = DialogResult.Cancel
                                   Next
                               End Sub
            t.Start()
            WaitFor(Function() text IsNot Nothing, 30000)
        End Using
        Return text
    End Function

    <Fact>
    Public Sub TwoLinesOpenTheOtherUsersWindowInOrderAndTheAnswerComesBack()
        Dim ann = SignIn("ann"), ben = SignIn("ben")
        ' Ben's presence tells Ann he is online: her messages go to him as chats only.
        Assert.True(WaitFor(Function() ann.IsUserOnline(ben.CurrentUser.Key)), "no presence of ben")
        Dim annChat = ann.ChatWindow(ben.CurrentUser.Key)
        ' An empty message is not sent.
        annChat.SetMessage("  ", True)
        annChat.SetMessage("hello ben", True)
        annChat.SetMessage("second line", True)
        Assert.Equal(2, annChat.Lines.Length)
        Assert.True(WaitFor(Function() Chat(ann.CurrentUser.Key) IsNot Nothing AndAlso Chat(ann.CurrentUser.Key).Lines.Length = 2), "ben's window did not show both lines")
        Dim benChat = Chat(ann.CurrentUser.Key)
        Assert.EndsWith(": hello ben", benChat.Lines(0))
        Assert.EndsWith(": second line", benChat.Lines(1))

        benChat.SetMessage("hi ann", True)
        Assert.True(WaitFor(Function() annChat.Lines.Length = 3), "the answer did not come back")
        Assert.EndsWith(": hi ann", annChat.Lines(2))
    End Sub

    ''' <summary>Lines that come while the receiver's window thread is busy show in the order sent.</summary>
    <Fact>
    Public Sub LinesThatComeWhileTheWindowThreadIsBusyShowInTheOrderSent()
        Dim ann = SignIn("ann"), ben = SignIn("ben")
        Assert.True(WaitFor(Function() ann.IsUserOnline(ben.CurrentUser.Key)), "no presence of ben")
        Dim annChat = ann.ChatWindow(ben.CurrentUser.Key)
        Dim sent = Enumerable.Range(1, 80).Select(Function(i) "line " & i).ToArray()
        For Each line In sent
            ann.SendChat(annChat, line)
        Next
        Threading.Thread.Sleep(3000)
        Assert.True(WaitFor(Function() Chat(ann.CurrentUser.Key) IsNot Nothing AndAlso Chat(ann.CurrentUser.Key).Lines.Length = 80), "not all lines came")
        Assert.Equal(sent, Chat(ann.CurrentUser.Key).Lines.Select(Function(l) l.Substring(l.IndexOf(": ") + 2)))
    End Sub

    <Fact>
    Public Sub AMessageToASignedOutUserOpensHerWindowAtHerNextSignIn()
        Dim ann = SignIn("ann")
        Assert.True(WaitFor(Function() ann.GetUserList().Any(Function(u) u.DisplayName = "cid")), "cid is not listed")
        Dim cidKey = ann.GetUserList().Single(Function(u) u.DisplayName = "cid").Key
        Assert.False(ann.IsUserOnline(cidKey))
        For Each line In {"while you were out", "second", "third"}
            ann.ChatWindow(cidKey).SetMessage(line, True)
        Next
        ' The server keeps them (its log role writes them to the database) before she comes back.
        Threading.Thread.Sleep(3000)

        SignIn("cid")
        Assert.True(WaitFor(Function() Chat(ann.CurrentUser.Key) IsNot Nothing AndAlso Chat(ann.CurrentUser.Key).Lines.Length = 3), "no window at sign-in")
        ' In the order sent.
        Assert.Equal({"while you were out", "second", "third"}, Chat(ann.CurrentUser.Key).Lines.Select(Function(l) l.Substring(l.IndexOf(": ") + 2)))
    End Sub

    ''' <summary>A line sent as its receiver signs in (his session bound, her list still showing him offline) shows once
    ''' in his window, which bears her name, as does the line, after the one the server kept for him before.</summary>
    <Fact>
    Public Sub ALineSentAsTheReceiverSignsInShowsOnceUnderTheSendersName()
        Dim ann = SignIn("ann")
        Assert.True(WaitFor(Function() ann.GetUserList().Any(Function(u) u.DisplayName = "ben")), "ben is not listed")
        Dim benKey = ann.GetUserList().Single(Function(u) u.DisplayName = "ben").Key
        Dim annChat = ann.ChatWindow(benKey)
        ann.SendChat(annChat, "before you sign in")
        Dim ben As New PluginHost With {.MainForm = New Form}
        Dim handle = ben.MainForm.Handle
        Dim shownOffline As Boolean
        ' Sent at his OnLogin (bound, before his roster request).
        AddHandler ben.Client.OnLogin, Sub(s)
                                           shownOffline = Not ann.IsUserOnline(benKey)
                                           ann.SendChat(annChat, "as you sign in")
                                       End Sub
        Assert.Null(ben.SignIn("127.0.0.1", 14120, "ben", "ben-pw"))
        _hosts.Add(ben)
        Assert.True(shownOffline)
        ' His roster's answer, and the offline lines it hands over, come within these seconds.
        WaitFor(Function() False, 4000)
        Assert.Equal("ann", Chat(ann.CurrentUser.Key)?.Text)
        Assert.Equal({"ann: before you sign in", "ann: as you sign in"}, Chat(ann.CurrentUser.Key).Lines)
    End Sub

    ''' <summary>A plug-in's group chat (OpenGroupchatForm): the server puts the users in the room (cmd 1009), whose
    ''' window opens at each, and a line reaches the others under its sender's name.</summary>
    <Fact>
    Public Sub AGroupChatAPluginOpensReachesItsUsers()
        Dim ann = SignIn("ann"), ben = SignIn("ben")
        Dim key = ann.CurrentUser.JKey.Server & "_task1"
        ann.OpenGroupchatForm("Task", key, "Task 1", "", ben.CurrentUser.Key)
        Dim annRoom = ann.FindGroupChat(key)
        Assert.True(WaitFor(Function() ben.FindGroupChat(key) IsNot Nothing AndAlso ben.FindGroupChat(key) IsNot annRoom), "no room at ben")
        ' Under the room's title.
        Assert.Equal("Task 1", ben.FindGroupChat(key).Text)
        annRoom.SetMessage("hello team", True)
        Dim benRoom = ben.FindGroupChat(key)
        Assert.True(WaitFor(Function() benRoom.Lines.Length = 1), "the line did not reach ben")
        Assert.Equal("ann: hello team", benRoom.Lines(0))
        ' The room hands ann her own line back; it is shown once.
        Threading.Thread.Sleep(1000)
        Application.DoEvents()
        Assert.Equal({"ann: hello team"}, annRoom.Lines)
    End Sub

    ''' <summary>A task's room: its new assignee is shown in it, and a follower taken out of it gets its lines no more.</summary>
    <Fact>
    Public Sub ATaskRoomShowsItsAssigneeAndLetsAUserGo()
        Dim ann = SignIn("ann"), ben = SignIn("ben"), cid = SignIn("cid")
        Dim key = ann.CurrentUser.JKey.Server & "_task2"
        ann.OpenGroupchatForm("Task", key, "Task 2", "", ben.CurrentUser.Key & ";" & cid.CurrentUser.Key)
        Assert.True(WaitFor(Function() ben.FindGroupChat(key) IsNot Nothing AndAlso cid.FindGroupChat(key) IsNot Nothing), "no room")
        Assert.True(WaitFor(Function() ann.GetUser(ben.CurrentUser.UserId) IsNot Nothing), "ben is not in ann's list")
        ann.UpdateInPluginGroupChat(key, "Assignee", CStr(ben.CurrentUser.UserId), "")
        Assert.Equal({"Assignee: ben"}, ann.FindGroupChat(key).Lines)
        ann.RemoveUserFromGroupChat(key, "cid")
        Threading.Thread.Sleep(1000)
        ann.FindGroupChat(key).SetMessage("without cid", True)
        Assert.True(WaitFor(Function() ben.FindGroupChat(key).Lines.Length = 1), "the line did not reach ben")
        Threading.Thread.Sleep(1000)
        Application.DoEvents()
        Assert.Empty(cid.FindGroupChat(key).Lines)
    End Sub

    ''' <summary>018's transfer is one per process: ben signs in first, so the one made last is ann's; ben is shown the offer.</summary>
    <Fact>
    Public Sub AFileFromTheChatIsOfferedToTheUser()
        Dim ben = SignIn("ben"), ann = SignIn("ann")
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "chat-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(path, "report")
        ann.ChatWindow(ben.CurrentUser.Key).SendFile(path)
        Assert.Contains("sends you " & IO.Path.GetFileName(path), OfferShown())
    End Sub

    ''' <summary>The chat's snip: a dragged region opens 015's editor with the chat's key; its Send offers the image.</summary>
    <Fact>
    Public Sub ASnipFromTheChatIsOfferedToTheUserAsAnImage()
        Dim ben = SignIn("ben"), ann = SignIn("ann")
        ' The editor saves into the folder that the program makes as it loads its plug-ins (AddPlugin); none are loaded here.
        IO.Directory.CreateDirectory(IO.Path.Combine(PluginHost.AppDataPath, "Temp"))
        Dim annChat = ann.ChatWindow(ben.CurrentUser.Key)
        Using t As New Timer With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   Dim clip = Application.OpenForms.OfType(Of Snip.ScreenClipper)().FirstOrDefault()
                                   If clip Is Nothing Then Return
                                   t.Stop()
                                   For Each m In {"OnMouseDown", "OnMouseMove", "OnMouseUp"}
                                       GetType(Snip.ScreenClipper).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(clip, {New MouseEventArgs(MouseButtons.Left, 1, If(m = "OnMouseDown", 20, 70), If(m = "OnMouseDown", 30, 80), 0)})
                                   Next
                               End Sub
            t.Start()
            Click(annChat, "btnSnip")
        End Using
        Dim editor = Application.OpenForms.OfType(Of Snip.ImageEditor)().Single()
        Dim send = editor.Controls.Find("lblSend", True)(0)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(send, {EventArgs.Empty})
        Assert.Matches("sends you .*\.png", OfferShown())
    End Sub
End Class
