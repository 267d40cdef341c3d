Imports System.Collections.Concurrent
Imports BELREDOR.Host
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.RD
Imports BELREDOR.ValvaTec.Commands
Imports Xunit

''' <summary>A call between two client programs (030's host) signed in to the server program. The chat window that
''' starts and answers calls is not in the repo: the test plays it for the call's messages (cmd STOVOICE, key K; R=1
''' rings, A accepts, C ends), which the server relays and keeps as ringing calls; 006's call toolbars show the call.</summary>
Public Class RDServerTests
    Implements IClassFixture(Of ServerProcess)

    Public Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "ann", "ben")
    End Sub

    Private Function SignIn(name As String, inbox As BlockingCollection(Of Message)) As PluginHost
        Dim host As New PluginHost
        AddHandler host.Client.OnMessage, Sub(s, m) If m.HasAttribute("cmd") Then inbox.Add(m)
        Assert.Null(host.SignIn("127.0.0.1", 14120, name, name & "-pw"))
        Return host
    End Function

    Private Shared Function Voice(toJid As Jid, key As String, state As String) As Message
        Dim m As New Message With {.Type = MessageType.data, .To = toJid}
        m.SetAttribute("mt", CInt(CTF.logger))
        m.SetAttribute("cmd", CInt(CAD.STOVOICE))
        m.SetAttribute("K", key)
        m.SetAttribute(state, "1")
        Return m
    End Function

    Private Shared Function Take(inbox As BlockingCollection(Of Message), cmd As CAD) As Message
        Dim m As Message = Nothing
        Do
            Assert.True(inbox.TryTake(m, 30000), "nothing came with cmd " & cmd.ToString())
        Loop Until m.GetAttribute("cmd") = CInt(cmd).ToString()
        Return m
    End Function

    ''' <summary>The calls ringing at the user, as the server lists them ("from|key|chatroom").</summary>
    Private Shared Function Ringing(host As PluginHost, inbox As BlockingCollection(Of Message)) As String
        Dim m As New Message With {.Type = MessageType.data, .To = host.CurrentUser.JKey}
        m.SetAttribute("mt", CInt(CTF.OtherProcess))
        m.SetAttribute("cmd", CInt(CAD.RequestActiveVoiceCalls))
        host.SendMessage(m)
        Return Take(inbox, CAD.RequestActiveVoiceCalls).Body
    End Function

    <Fact>
    Public Sub ACallRingsAtTheOtherUserThroughTheServerIsAcceptedAndEnded()
        Dim annIn As New BlockingCollection(Of Message), benIn As New BlockingCollection(Of Message)
        Dim ann = SignIn("ann", annIn), ben = SignIn("ben", benIn)
        ' Ann calls Ben: the call rings at Ben, and the server lists it for him until he answers.
        ann.SendMessage(Voice(ben.CurrentUser.JKey, "c1", "R"))
        Dim ring = Take(benIn, CAD.STOVOICE)
        Assert.Equal(ann.CurrentUser.JKey.Bare, ring.From.Bare)
        Assert.Equal(ring.From.Bare & "|c1|0", Ringing(ben, benIn))

        ' Ben takes it: his call toolbar shows, and his answer reaches Ann, whose toolbar shows the call.
        Dim benIcon As New frmVideoIcon(ring.From.Bare, False, isvoicechat:=True)
        ben.SendMessage(Voice(ring.From, "c1", "A"))
        Assert.True(Take(annIn, CAD.STOVOICE).HasAttribute("A"))
        Assert.Equal("", Ringing(ben, benIn))
        Dim annIcon As New frmVideoIcon(ben.CurrentUser.JKey.Bare, False, isvoicechat:=True)

        ' Ann hangs up on her toolbar: her end of the call reaches Ben.
        AddHandler annIcon.EndVoiceCall, Sub() ann.SendMessage(Voice(ben.CurrentUser.JKey, "c1", "C"))
        RDTests.Click(annIcon, "picclosevideo")
        Assert.True(annIcon.IsDisposed)
        Assert.True(Take(benIn, CAD.STOVOICE).HasAttribute("C"))
        benIcon.Close()
        ann.SignOff()
        ben.SignOff()
    End Sub
End Class
