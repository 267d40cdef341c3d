Imports System.Reflection
Imports System.Threading
Imports BearWare
Imports BELREDOR.RD
Imports BELREDOR.RD.Modules
Imports Xunit

''' <summary>Calls and remote desktop through 006's windows, between two sessions of the TeamTalk stand-in in this
''' process; the test plays the chat window that starts them.</summary>
Public Class RDTests
    Implements IDisposable

    Private ReadOnly _alice As TeamTalk5Pro, _bob As TeamTalk5Pro

    Public Sub New()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim temp = IO.Path.Combine(IO.Path.GetTempPath(), "rdtests")
        IO.Directory.CreateDirectory(temp)
        RemoteDesktopSettings.Init(New Host.PluginHost, IO.Path.Combine(temp, "om.db"), temp)
        _alice = SignIn("alice")
        _bob = SignIn("bob")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _alice.Dispose()
        _bob.Dispose()
    End Sub

    Private Shared Function SignIn(name As String) As TeamTalk5Pro
        Dim tt As New TeamTalk5Pro(False)
        Assert.True(tt.Connect("127.0.0.1", 10333, 10333, 0, 0, False))
        tt.DoLogin(name, name, "")
        tt.DoJoinChannelByID(1, "")
        Return tt
    End Function

    Private Shared Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 3000) As Boolean
        Dim until = Now.AddMilliseconds(ms)
        Do Until cond()
            If Now > until Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Private Shared Function Part(frm As Form, name As String) As Control
        Return frm.Controls.Find(name, True)(0)
    End Function

    Friend Shared Sub Click(frm As Form, name As String)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Part(frm, name), {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub VideoCallWithAnotherUserStartsAndEnds()
        Dim bobID = _bob.GetMyUserID()
        _alice.DoSubscribe(bobID, Subscription.SUBSCRIBE_VIDEOCAPTURE)
        Videochataccess = True
        Dim frm As New frmVideoChat(_alice, bobID, "bob")
        frm.Show()
        Assert.Equal("bob - Video Call", frm.lblTitle.Text)

        ' Alice's own camera, then Bob's video: the call shows Bob with Alice's inset.
        _alice.InsertVideoCaptureFrame(New Bitmap(8, 6))
        _bob.InsertVideoCaptureFrame(New Bitmap(8, 6))
        Assert.True(WaitFor(Function() Part(frm, "picown").Visible))

        ' Hanging up waits for the unsubscribe to complete, then closes the window.
        frm.Close()
        Assert.False(frm.IsDisposed)
        Assert.True(WaitFor(Function() frm.IsDisposed))
        Assert.False(Videochataccess)
        Dim bob As BearWare.User
        Assert.True(_alice.GetUser(bobID, bob))
        Assert.Equal(Subscription.SUBSCRIBE_NONE, bob.uLocalSubscriptions And Subscription.SUBSCRIBE_VIDEOCAPTURE)
    End Sub

    <Fact>
    Public Sub RemoteDesktopIsRequestedAcceptedAndEndedWithTheSharedCursor()
        Dim aliceID = _alice.GetMyUserID(), bobID = _bob.GetMyUserID()
        Dim input = {New DesktopInput With {.uMousePosX = 5, .uMousePosY = 5}}
        ' Alice asks to see Bob's desktop; Bob takes it with his toolbar and Alice's cursor image over his screen.
        _alice.DoSubscribe(bobID, Subscription.SUBSCRIBE_DESKTOP)
        Dim view As New frmRDReceive
        view.Show()
        ALLOW_CONTROL = False
        Dim icon As New frmVideoIcon("alice", False, isremotedesktop:=True)
        Dim cursor As New CursorUserImage(aliceID, New Bitmap(4, 4))
        Dim silent = 0
        AddHandler icon.Sharecursor, Sub(allow)
                                         If allow Then _bob.DoSubscribe(aliceID, Subscription.SUBSCRIBE_DESKTOPINPUT) Else _bob.DoUnsubscribe(aliceID, Subscription.SUBSCRIBE_DESKTOPINPUT)
                                     End Sub
        AddHandler icon.EndRDCall, Sub()
                                       _bob.DoUnsubscribe(aliceID, Subscription.SUBSCRIBE_DESKTOPINPUT)
                                       cursor.Close()
                                   End Sub
        AddHandler _bob.OnUserDesktopInput, Sub(id, i) cursor.LastAccessingTime = Now
        AddHandler cursor.RemoteUserImageChanged, Sub(id) silent = id
        cursor.Show()
        Assert.False(_alice.SendDesktopInput(bobID, input))

        ' Bob shares his cursor: Alice's input reaches him and moves her image; 2 s later without input it is let go.
        Click(icon, "picsharecursor")
        Assert.True(_alice.SendDesktopInput(bobID, input))
        Assert.True(WaitFor(Function() cursor.LastAccessingTime.Year > 1900))
        Assert.True(WaitFor(Function() silent = aliceID, 6000))

        ' Bob ends the session: Alice's input no longer reaches him.
        Click(icon, "picEndRD")
        Assert.True(cursor.IsDisposed)
        Assert.False(_alice.SendDesktopInput(bobID, input))
        view.Close()
        icon.Close()
    End Sub

    <Fact>
    Public Sub VideoIconShowsTheCallState()
        Dim icon As New frmVideoIcon("bob", True, isvoicechat:=True)
        Dim muted As Boolean = True, ended As Boolean
        AddHandler icon.MuteMicIcon, Sub(m) muted = m
        AddHandler icon.EndVoiceCall, Sub() ended = True
        ' A voice call started muted: the toolbar shows itself with mute and hang-up buttons, none for remote desktop.
        Assert.True(icon.Visible)
        Assert.True(Part(icon, "picMute").Visible)
        Assert.False(Part(icon, "picEndRD").Visible)
        Assert.Equal("S", Part(icon, "picMute").Tag)
        Assert.Equal("S", MUTE_MIC)

        Click(icon, "picMute")
        Assert.False(muted)
        Assert.Equal("", MUTE_MIC)

        Click(icon, "picclosevideo")
        Assert.True(ended)
        Assert.True(icon.IsDisposed)
    End Sub
End Class
