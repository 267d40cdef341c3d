Imports System.Reflection
Imports BELREDOR.Host
Imports BELREDOR.RD
Imports Xunit

''' <summary>A video call between two client programs (030's host, each in an AppDomain of its own, so that nothing but
''' the call server on 127.0.0.1 joins their call sessions) signed in to the server program: started and answered from
''' the chat window, frames from the caller's camera in the callee's video window, her screen in his shared window, the callee's input on the caller's
''' shared window in her session, and a hang-up that closes both sides' windows.</summary>
Public Class VideoCallTests
    Implements IClassFixture(Of ServerProcess), IDisposable

    Private ReadOnly _domains As New List(Of AppDomain)
    Private ReadOnly _users As New List(Of CallUser)
    Private ReadOnly _dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "videocall-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "alice", "bob")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _users.ForEach(Sub(u) u.SignOff())
        _domains.ForEach(Sub(d) AppDomain.Unload(d))
    End Sub

    Private Function SignIn(name As String) As CallUser
        Dim setup = AppDomain.CurrentDomain.SetupInformation
        setup.ApplicationBase = IO.Path.GetDirectoryName(GetType(CallUser).Assembly.Location)
        setup.ConfigurationFile = GetType(CallUser).Assembly.Location & ".config"
        Dim d = AppDomain.CreateDomain(name, Nothing, setup)
        _domains.Add(d)
        Dim u = CType(d.CreateInstanceAndUnwrap(GetType(CallUser).Assembly.FullName, GetType(CallUser).FullName), CallUser)
        u.SignIn(name, IO.Path.Combine(_dir, name))
        _users.Add(u)
        Return u
    End Function

    <Fact>
    Public Sub AVideoCallFromTheChatShowsTheCallersFramesTakesTheCalleesInputAndEndsOnBothSides()
        Dim alice = SignIn("alice"), bob = SignIn("bob")
        alice.Click("bob", "btnVideoCall")
        Assert.True(bob.Answer(), "no video call rang at bob")
        Assert.True(alice.WaitFor("frmVideoChat"), "alice's video window did not open")

        ' Alice's camera: a frame she inserts is shown in Bob's video window, with its size and pixels.
        Dim sent = alice.InsertFrame(7, 5)
        Assert.Equal("7x5 ff0a141e ff112037 ff1a2e50", sent)
        Assert.Equal(sent, bob.ShownFrame())
        ' Her toolbar sends her screen each second: Bob's shared window shows it.
        alice.Pump(1.5)
        Assert.Equal(Screen.PrimaryScreen.Bounds.Size.ToString(), bob.ShownDesktop())

        ' Alice shares her cursor: Bob's mouse on her shared window reaches her session: it moves her pointer, with his cursor image.
        alice.Click(Nothing, "picsharecursor")
        bob.MoveMouse(40, 30)
        Assert.Equal("40,30", alice.CursorAt())

        ' Bob hangs up: his windows close, then Alice's.
        bob.Click(Nothing, "picclosevideo")
        Assert.Equal("", bob.OpenCallWindows())
        Assert.Equal("", alice.OpenCallWindows())
    End Sub
End Class

''' <summary>One user of VideoCallTests: the client program's host signed in, its windows pumped while it waits.</summary>
Public Class CallUser
    Inherits MarshalByRefObject

    Private _host As PluginHost
    Private _name As String

    Public Sub SignIn(name As String, folder As String)
        _name = name
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        _host = New PluginHost With {.MainForm = New Form}
        Dim handle = _host.MainForm.Handle
        Dim err = _host.SignIn("127.0.0.1", 14120, name, name & "-pw")
        If err IsNot Nothing Then Throw New Exception(name & ": " & err)
    End Sub

    Public Sub SignOff()
        _host.SignOff()
    End Sub

    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        Do Until cond()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Private Shared Function Open(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    Public Function WaitFor(formType As String) As Boolean
        Return WaitFor(Function() Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = formType))
    End Function

    ''' <summary>Clicks a button of the chat with the user, or of the call toolbar (chatWith Nothing).</summary>
    Public Sub Click(chatWith As String, name As String)
        Dim frm As Form = If(chatWith Is Nothing, Open(Of frmVideoIcon)(), _host.ChatWindow(chatWith))
        Dim c = frm.Controls.Find(name, True).FirstOrDefault()
        If c Is Nothing Then c = CType(frm.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Answers the ringing call on the toolbar.</summary>
    Public Function Answer() As Boolean
        If Not WaitFor(Function() Open(Of frmVideoIcon)() IsNot Nothing AndAlso Open(Of frmVideoIcon)().Controls.Find("picvoicechat", True)(0).Visible) Then Return False
        Click(Nothing, "picvoicechat")
        Return WaitFor("frmVideoChat")
    End Function

    Private Shared Function Describe(bmp As Bitmap) As String
        Return String.Format("{0}x{1} {2:x8} {3:x8} {4:x8}", bmp.Width, bmp.Height, bmp.GetPixel(0, 0).ToArgb(), bmp.GetPixel(2, 3).ToArgb(), bmp.GetPixel(6, 4).ToArgb())
    End Function

    ''' <summary>A camera frame of a colour gradient, inserted as the camera would; gives its size and some pixels.</summary>
    Public Function InsertFrame(w As Integer, h As Integer) As String
        Dim bmp As New Bitmap(w, h)
        For x = 0 To w - 1
            For y = 0 To h - 1
                bmp.SetPixel(x, y, Color.FromArgb(10 + x * 2 + y, 20 + x * 3 + y * 2, 30 + x * 5 + y * 5))
            Next
        Next
        _host.CallSession.InsertVideoCaptureFrame(bmp)
        Return Describe(bmp)
    End Function

    ''' <summary>The peer's frame the video window shows.</summary>
    Public Function ShownFrame() As String
        Dim field = GetType(frmVideoChat).GetField("bmp", BindingFlags.NonPublic Or BindingFlags.Instance)
        If Not WaitFor(Function() field.GetValue(Open(Of frmVideoChat)()) IsNot Nothing) Then Return "no frame shown"
        Return Describe(CType(field.GetValue(Open(Of frmVideoChat)()), Bitmap))
    End Function

    ''' <summary>The window thread runs (its timers tick) for the given time.</summary>
    Public Sub Pump(seconds As Double)
        Dim until = Now.AddSeconds(seconds)
        WaitFor(Function() Now > until)
    End Sub

    ''' <summary>The size of the desktop frame the shared window shows.</summary>
    Public Function ShownDesktop() As String
        Dim field = GetType(frmRDReceive).GetField("_desktop", BindingFlags.NonPublic Or BindingFlags.Instance)
        If Not WaitFor(Function() field.GetValue(Open(Of frmRDReceive)()) IsNot Nothing) Then Return "no desktop shown"
        Return CType(field.GetValue(Open(Of frmRDReceive)()), Bitmap).Size.ToString()
    End Function

    ''' <summary>The mouse moves over the shared window.</summary>
    Public Sub MoveMouse(x As Integer, y As Integer)
        GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Open(Of frmRDReceive)(), {New MouseEventArgs(MouseButtons.None, 0, x, y, 0)})
    End Sub

    ''' <summary>Where the pointer is once the peer's cursor image shows.</summary>
    Public Function CursorAt() As String
        If Not WaitFor(Function() Open(Of CursorUserImage)() IsNot Nothing) Then Return "no cursor shown"
        Return Cursor.Position.X & "," & Cursor.Position.Y
    End Function

    ''' <summary>The call windows still open once they have closed (or 20 s passed).</summary>
    Public Function OpenCallWindows() As String
        Dim calls = Function() Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f Is frmVideoChat OrElse TypeOf f Is frmVideoIcon OrElse TypeOf f Is frmRDReceive OrElse TypeOf f Is CursorUserImage).Select(Function(f) f.GetType().Name)
        WaitFor(Function() Not calls().Any())
        Return String.Join(" ", calls())
    End Function
End Class
