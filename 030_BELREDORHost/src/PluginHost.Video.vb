Imports BearWare
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Video calls from the chat window over the call server (006's windows on the TeamTalk stand-in, at the CallServer
''' setting). Their messages are the voice call's (cmd 1121, key K: R rings, A accepts, C ends) with V, the sender's
''' user id on the call server. The caller shares her window: her toolbar's cursor button lets the callee's input reach
''' her session, shown as his cursor; the callee sees her video and the shared window, whose mouse goes to her.
''' </summary>
Partial Public Class PluginHost
    ''' <summary>This program's session on the call server, made on the window thread by its first video call.</summary>
    Public CallSession As TeamTalk5Pro

    Private Class VideoCall
        Public Key As String, Chat As frmChat, Peer As Integer
        Public Toolbar As RD.frmVideoIcon, Video As RD.frmVideoChat, View As RD.frmRDReceive, Cursor As RD.CursorUserImage
    End Class
    Private ReadOnly _videoCalls As New Dictionary(Of String, VideoCall)

    ''' <summary>Connects and signs in to the call server once; Nothing if it is not reached.</summary>
    Private Function TeamTalk() As TeamTalk5Pro
        If CallSession IsNot Nothing Then Return CallSession
        RD.Modules.ModRD.RegisterTeamTalk()
        Dim tt As New TeamTalk5Pro(False)
        Dim server = My.Settings.CallServer.Split(":"c)
        If Not tt.Connect(server(0), CInt(server(1)), CInt(server(1)), 0, 0, False) Then Return Nothing
        tt.DoLogin(CurrentUser.Name, CurrentUser.Key, "")
        tt.DoJoinChannelByID(1, "")
        AddHandler tt.OnUserDesktopInput, AddressOf OnDesktopInput
        CallSession = tt
        Return tt
    End Function

    Private Function VideoCallMessage(toJid As Jid, key As String, state As String) As Message
        Dim m = CallMessage(toJid, key, state)
        m.SetAttribute("V", CallSession.GetMyUserID())
        Return m
    End Function

    ''' <summary>Rings the chat's user for a video call; the caller's toolbar shows it.</summary>
    Public Sub StartVideoCall(frm As frmChat)
        If TeamTalk() Is Nothing Then
            frm.AddLine(CurrentUser.DisplayName, "call server not reached")
            Return
        End If
        Dim key = Guid.NewGuid().ToString("N")
        VideoToolbar(key, frm, True)
        SendElement(VideoCallMessage(frm.To, key, "R"))
        frm.AddLine(CurrentUser.DisplayName, "video call")
    End Sub

    ''' <summary>The caller's toolbar shares her window (cursor button); the callee's rings with its answer button.</summary>
    Private Function VideoToolbar(key As String, frm As frmChat, caller As Boolean) As VideoCall
        Dim c As New VideoCall With {.Key = key, .Chat = frm, .Toolbar = New RD.frmVideoIcon(frm.To.Bare, False, isvideochat:=True, isremotedesktop:=caller) With {.DesktopSession = CallSession}}
        AddHandler c.Toolbar.VoiceChatCall, Sub()
                                                c.Toolbar.SetVoiceChatButton(False, String.Empty)
                                                If TeamTalk() Is Nothing Then Return
                                                SendElement(VideoCallMessage(frm.To, key, "A"))
                                                ShowVideo(c, Subscription.SUBSCRIBE_VIDEOCAPTURE Or Subscription.SUBSCRIBE_DESKTOP)
                                                c.View = New RD.frmRDReceive(CallSession, c.Peer) With {.Text = frm.Text}
                                                AddHandler c.View.MouseMove, Sub(s, e) CallSession.SendDesktopInput(c.Peer, {New DesktopInput With {.uMousePosX = CUShort(e.X), .uMousePosY = CUShort(e.Y)}})
                                                c.View.Show()
                                            End Sub
        AddHandler c.Toolbar.Sharecursor, Sub(allow)
                                              If allow Then CallSession.DoSubscribe(c.Peer, Subscription.SUBSCRIBE_DESKTOPINPUT) Else CallSession.DoUnsubscribe(c.Peer, Subscription.SUBSCRIBE_DESKTOPINPUT)
                                          End Sub
        AddHandler c.Toolbar.EndRDCall, Sub() CallSession.DoUnsubscribe(c.Peer, Subscription.SUBSCRIBE_DESKTOPINPUT)
        AddHandler c.Toolbar.EndVideoCall, Sub() EndVideoCall(c, False)
        _videoCalls(key) = c
        Return c
    End Function

    ''' <summary>Subscribes to the peer and shows 006's video window; its closing ends the call.</summary>
    Private Sub ShowVideo(c As VideoCall, subscriptions As Subscription)
        CallSession.DoSubscribe(c.Peer, subscriptions)
        RD.Modules.ModRD.Videochataccess = True
        c.Video = New RD.frmVideoChat(CallSession, c.Peer, c.Chat.Text) With {.frm = c.Toolbar}
        AddHandler c.Video.FormClosed, Sub()
                                           c.Video = Nothing
                                           EndVideoCall(c, False)
                                       End Sub
        c.Video.Show()
    End Sub

    ''' <summary>Hang-up on either side: the other side is told (unless it hung up) and the call's windows close.</summary>
    Private Sub EndVideoCall(c As VideoCall, closedBySender As Boolean)
        If Not _videoCalls.Remove(c.Key) Then Return
        If Not closedBySender Then SendElement(VideoCallMessage(c.Chat.To, c.Key, "C"))
        If c.Video IsNot Nothing Then c.Video.CloseVideoChatWindow(closedBySender)
        c.Toolbar.Close()
        If c.View IsNot Nothing Then c.View.Close()
        If c.Cursor IsNot Nothing Then c.Cursor.Close()
        c.Chat.AddLine(If(closedBySender, c.Chat.Text, CurrentUser.DisplayName), "call ended")
    End Sub

    ''' <summary>A video call's message (it carries V).</summary>
    Private Sub OnVideoCallMessage(m As Message)
        Dim key = m.GetAttribute("K"), peer = CInt(m.GetAttribute("V"))
        Dim frm = ChatWindow(m.From.User)
        Dim c As VideoCall = Nothing
        If m.HasAttribute("R") Then
            c = VideoToolbar(key, frm, False)
            c.Peer = peer
            c.Toolbar.SetVoiceChatButton(True, "R")
            frm.AddLine(frm.Text, "video call")
        ElseIf Not _videoCalls.TryGetValue(key, c) Then
            Return
        ElseIf m.HasAttribute("A") Then
            c.Peer = peer
            ShowVideo(c, Subscription.SUBSCRIBE_VIDEOCAPTURE)
            frm.AddLine(frm.Text, "call accepted")
        ElseIf m.HasAttribute("C") Then
            EndVideoCall(c, True)
        End If
    End Sub

    ''' <summary>The callee's input on the shared window moves the caller's pointer, which his cursor image follows.</summary>
    Private Sub OnDesktopInput(fromID As Integer, i As DesktopInput)
        Dim c = _videoCalls.Values.FirstOrDefault(Function(x) x.Peer = fromID)
        If c Is Nothing Then Return
        If c.Cursor Is Nothing Then
            c.Cursor = New RD.CursorUserImage(fromID, SystemIcons.Application.ToBitmap())
            c.Cursor.Show()
        End If
        Cursor.Position = New Point(i.uMousePosX, i.uMousePosY)
        c.Cursor.LastAccessingTime = Now
    End Sub
End Class
