Imports System.Collections.Concurrent
Imports BELREDOR.Host
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.RD
Imports BELREDOR.ValvaTec.Commands
Imports Xunit

''' <summary>A voice call between two client programs (030's host) signed in to the server program, started and
''' answered from the chat window: its messages (cmd 1121, key K; R rings, A accepts, C ends) go through the server,
''' which lists a ringing call until it is answered; 006's call toolbar shows the call on both sides.</summary>
Public Class RDServerTests
    Implements IClassFixture(Of ServerProcess)

    Public Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben")
    End Sub

    ''' <summary>A signed-in host whose window thread is the test's (what arrives is shown while WaitFor pumps).</summary>
    Private Function SignIn(name As String, inbox As BlockingCollection(Of Message)) As PluginHost
        Dim host As New PluginHost With {.MainForm = New Form}
        Dim handle = host.MainForm.Handle
        AddHandler host.Client.OnMessage, Sub(s, m) If m.HasAttribute("cmd") Then inbox.Add(m)
        Assert.Null(host.SignIn("127.0.0.1", 14120, name, name & "-pw"))
        Return host
    End Function

    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(30)
        Do Until cond()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>The calls ringing at the user, as the server lists them ("from|key|chatroom").</summary>
    Private Shared Function Ringing(host As PluginHost, inbox As BlockingCollection(Of Message)) As String
        Dim m As New Message With {.Type = MessageType.data, .To = host.CurrentUser.JKey}
        m.SetAttribute("mt", CInt(CTF.OtherProcess))
        m.SetAttribute("cmd", CInt(CAD.RequestActiveVoiceCalls))
        Dim got As Message = Nothing
        host.SendMessage(m)
        Do
            Assert.True(inbox.TryTake(got, 30000), "the server listed no calls")
        Loop Until got.GetAttribute("cmd") = CInt(CAD.RequestActiveVoiceCalls).ToString()
        Return got.Body
    End Function

    Private Shared Function Toolbar(answerShown As Boolean) As frmVideoIcon
        Return Application.OpenForms.OfType(Of frmVideoIcon)().FirstOrDefault(Function(f) f.Controls.Find("picvoicechat", True)(0).Visible = answerShown)
    End Function

    <Fact>
    Public Sub ACallFromTheChatRingsIsAcceptedAndEndsOnBothSides()
        Dim annIn As New BlockingCollection(Of Message), benIn As New BlockingCollection(Of Message)
        Dim ann = SignIn("ann", annIn), ben = SignIn("ben", benIn)
        ' Ann calls Ben from her chat with him: her toolbar shows the call, Ben's shows it with its answer button.
        Dim annChat = ann.ChatWindow(ben.CurrentUser.Key)
        CType(GetType(frmChat).GetProperty("btnVoiceCall", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(annChat), Button).PerformClick()
        Dim annIcon = Toolbar(False)
        Assert.NotNull(annIcon)
        Assert.True(WaitFor(Function() Toolbar(True) IsNot Nothing), "no call rang at Ben")
        Dim benIcon = Toolbar(True)
        Assert.StartsWith(ann.CurrentUser.JKey.Bare & "|", Ringing(ben, benIn))

        ' Ben answers: Ann's chat says so, and the server no longer lists the call.
        RDTests.Click(benIcon, "picvoicechat")
        Assert.True(WaitFor(Function() annChat.Lines.Last().EndsWith("call accepted")))
        Assert.Equal("", Ringing(ben, benIn))

        ' Ann hangs up on her toolbar: Ben's closes too.
        RDTests.Click(annIcon, "picclosevideo")
        Assert.True(annIcon.IsDisposed)
        Assert.True(WaitFor(Function() benIcon.IsDisposed), "Ben's toolbar stayed")
        ann.SignOff()
        ben.SignOff()
    End Sub
End Class
