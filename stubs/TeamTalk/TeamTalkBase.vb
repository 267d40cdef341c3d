' Stand-in for the BearWare TeamTalk 5 .NET SDK (TeamTalk5.NET; not served): the session class. Sessions reach the
' stand-in server (Server.vb) on 127.0.0.1 over TCP, as the SDK reaches the TeamTalk server; events are posted to the
' thread that made the session, as the SDK does.
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace BearWare

    Public Delegate Sub UserVideoFrame(nUserID As Integer, nStreamID As Integer)
    Public Delegate Sub CommandProcessing(nCmdID As Integer, bComplete As Boolean)
    Public Delegate Sub UserDesktopInput(nSrcUserID As Integer, input As DesktopInput)
    Public Delegate Sub UserDesktopWindow(nUserID As Integer, nStreamID As Integer)

    Public Class TeamTalkBase
        Implements IDisposable

        Private Shared _lastCmdID As Integer = 1
        Private ReadOnly _context As SynchronizationContext
        Private _tcp As TcpClient, _writer As StreamWriter
        Private _me As User
        Private ReadOnly _replies As New Dictionary(Of Integer, String())
        Private ReadOnly _frames As New Dictionary(Of Integer, Bitmap), _desktops As New Dictionary(Of Integer, Bitmap)

        Public Event OnUserVideoCapture As UserVideoFrame
        Public Event OnCmdProcessing As CommandProcessing
        Public Event OnUserDesktopInput As UserDesktopInput
        Public Event OnUserDesktopWindow As UserDesktopWindow

        Public Sub New(poll_based As Boolean)
            _context = SynchronizationContext.Current
        End Sub

        Private Sub Post(a As Action)
            If _context Is Nothing Then ThreadPool.QueueUserWorkItem(Sub(s) a()) Else _context.Post(Sub(s) a(), Nothing)
        End Sub

        ''' <summary>Sends a command to the server and waits for its reply {"1"|"0", data...}; "0" when not connected.</summary>
        Private Function Request(ParamArray args As Object()) As String()
            Dim id = Interlocked.Increment(_lastCmdID), w = _writer
            If w Is Nothing Then Return {"0"}
            SyncLock w
                w.WriteLine(id & ControlChars.Tab & String.Join(ControlChars.Tab, args))
            End SyncLock
            SyncLock _replies
                Do Until _replies.ContainsKey(id) OrElse _writer Is Nothing
                    Monitor.Wait(_replies)
                Loop
                Dim r As String() = Nothing
                If _replies.TryGetValue(id, r) Then _replies.Remove(id) Else r = {"0"}
                Return r
            End SyncLock
        End Function

        ''' <summary>A command's id; its completion is raised later, as the server's reply.</summary>
        Private Function Command(ParamArray args As Object()) As Integer
            Dim id = Interlocked.Increment(_lastCmdID)
            Dim ok = Request(args)(0) = "1"
            Post(Sub() RaiseEvent OnCmdProcessing(id, ok))
            Return If(ok, id, -1)
        End Function

        ''' <summary>What the server sends: replies, and frames and input from other sessions.</summary>
        Private Sub Receive(reader As StreamReader)
            Try
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim f = line.Split(ControlChars.Tab)
                    Select Case f(0)
                        Case "R"
                            SyncLock _replies
                                _replies(CInt(f(1))) = f.Skip(2).ToArray()
                                Monitor.PulseAll(_replies)
                            End SyncLock
                        Case "V"
                            Using ms As New MemoryStream(Convert.FromBase64String(f(2)))
                                Deliver(Me, CInt(f(1)), New Bitmap(ms))
                            End Using
                        Case "D"
                            Dim fromID = CInt(f(1))
                            Using ms As New MemoryStream(Convert.FromBase64String(f(2))), bmp As New Bitmap(ms)
                                SyncLock _desktops
                                    _desktops(fromID) = New Bitmap(bmp)
                                End SyncLock
                            End Using
                            Post(Sub() RaiseEvent OnUserDesktopWindow(fromID, 1))
                        Case "I"
                            Dim i As New DesktopInput With {.uMousePosX = CUShort(f(2)), .uMousePosY = CUShort(f(3))}
                            Post(Sub() RaiseInput(CInt(f(1)), i))
                    End Select
                Loop
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
            SyncLock _replies
                _writer = Nothing
                Monitor.PulseAll(_replies)
            End SyncLock
        End Sub

        ''' <summary>Only the local machine has a server; the first session that finds none on the port starts it.</summary>
        Public Function Connect(szHostAddress As String, nTcpPort As Integer, nUdpPort As Integer, nLocalTcpPort As Integer, nLocalUdpPort As Integer, bEncrypted As Boolean) As Boolean
            If szHostAddress <> "127.0.0.1" AndAlso szHostAddress <> "localhost" Then Return False
            Try
                _tcp = New TcpClient("127.0.0.1", nTcpPort)
            Catch ex As SocketException
                Server.Start(nTcpPort)
                _tcp = New TcpClient("127.0.0.1", nTcpPort)
            End Try
            _writer = New StreamWriter(_tcp.GetStream()) With {.AutoFlush = True}
            Dim reader As New StreamReader(_tcp.GetStream())
            Call New Thread(Sub() Receive(reader)) With {.IsBackground = True, .Name = "TeamTalk session"}.Start()
            Return True
        End Function

        Public Function DoLogin(szNickname As String, szUsername As String, szPassword As String) As Integer
            Dim id = Interlocked.Increment(_lastCmdID)
            Dim r = Request("LOGIN", szNickname, szUsername)
            If r(0) <> "1" Then Return -1
            _me = New User With {.nUserID = CInt(r(1)), .szNickname = szNickname, .szUsername = szUsername}
            Post(Sub() RaiseEvent OnCmdProcessing(id, True))
            Return id
        End Function

        Public Function DoJoinChannelByID(nChannelID As Integer, szPassword As String) As Integer
            _me.nChannelID = nChannelID
            Return Command("JOIN", nChannelID)
        End Function

        Public Function GetMyUserID() As Integer
            Return _me.nUserID
        End Function

        ''' <summary>A user on the server, with what this session subscribes of theirs.</summary>
        Public Function GetUser(nUserID As Integer, ByRef lpUser As User) As Boolean
            Dim r = Request("USER", nUserID)
            If r(0) <> "1" Then Return False
            lpUser = New User With {.nUserID = nUserID, .szNickname = r(1), .szUsername = r(2), .nChannelID = CInt(r(3)), .uLocalSubscriptions = CType(CInt(r(4)), Subscription)}
            Return True
        End Function

        Public Function DoSubscribe(nUserID As Integer, uSubscriptions As Subscription) As Integer
            Return Command("SUB", nUserID, CInt(uSubscriptions))
        End Function

        Public Function DoUnsubscribe(nUserID As Integer, uSubscriptions As Subscription) As Integer
            Return Command("UNSUB", nUserID, CInt(uSubscriptions))
        End Function

        ''' <summary>The camera: this session shows the frame as its own (user 0), and the server sends it to those in
        ''' its channel who subscribe to its video.</summary>
        Public Function InsertVideoCaptureFrame(bmp As Bitmap) As Boolean
            Deliver(Me, 0, bmp)
            Using ms As New MemoryStream
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return Request("VIDEO", Convert.ToBase64String(ms.ToArray()))(0) = "1"
            End Using
        End Function

        Private Shared Sub Deliver(t As TeamTalkBase, fromID As Integer, bmp As Bitmap)
            SyncLock t._frames
                t._frames(fromID) = New Bitmap(bmp)
            End SyncLock
            t.Post(Sub() t.RaiseVideo(fromID))
        End Sub

        ''' <summary>The last frame from the user (0: the own camera); an empty frame if none came.</summary>
        Public Function AcquireUserVideoCaptureFrame(nUserID As Integer, ByRef bmp As Bitmap) As VideoFrame
            SyncLock _frames
                Dim f As Bitmap = Nothing
                If Not _frames.TryGetValue(nUserID, f) Then Return New VideoFrame
                _frames.Remove(nUserID)
                bmp = f
                Return New VideoFrame With {.nWidth = f.Width, .nHeight = f.Height, .nFrameBufferSize = f.Width * f.Height * 4}
            End SyncLock
        End Function

        Public Function ReleaseUserVideoCaptureFrame(lpVideoFrame As VideoFrame) As Boolean
            Return lpVideoFrame.nFrameBufferSize > 0
        End Function

        ''' <summary>This session's desktop (a BMP_RGB32 frame); the server sends it to those in its channel who subscribe to
        ''' its desktop. The frame's size in bytes, or -1 if it was not sent.</summary>
        Public Function SendDesktopWindow(lpDesktopWindow As DesktopWindow, nConvertBmpFormat As BitmapFormat) As Integer
            Dim w = lpDesktopWindow
            Using bmp As New Bitmap(w.nWidth, w.nHeight, w.nBytesPerLine, Imaging.PixelFormat.Format32bppRgb, w.frameBuffer), ms As New MemoryStream
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return If(Request("DESKTOP", Convert.ToBase64String(ms.ToArray()))(0) = "1", w.nFrameBufferSize, -1)
            End Using
        End Function

        ''' <summary>The last desktop frame from the user, in a buffer that ReleaseUserDesktopWindow frees; an empty frame if
        ''' none came.</summary>
        Public Function AcquireUserDesktopWindow(nUserID As Integer) As DesktopWindow
            Dim bmp As Bitmap = Nothing
            SyncLock _desktops
                If Not _desktops.TryGetValue(nUserID, bmp) Then Return New DesktopWindow
                _desktops.Remove(nUserID)
            End SyncLock
            Using bmp
                Dim bits = bmp.LockBits(New Rectangle(Point.Empty, bmp.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppRgb)
                Dim data(bits.Stride * bmp.Height - 1) As Byte
                Marshal.Copy(bits.Scan0, data, 0, data.Length)
                bmp.UnlockBits(bits)
                Dim w As New DesktopWindow With {.nWidth = bmp.Width, .nHeight = bmp.Height, .bmpFormat = BitmapFormat.BMP_RGB32, .nBytesPerLine = bits.Stride,
                                                 .frameBuffer = Marshal.AllocHGlobal(data.Length), .nFrameBufferSize = data.Length}
                Marshal.Copy(data, 0, w.frameBuffer, data.Length)
                Return w
            End Using
        End Function

        Public Function ReleaseUserDesktopWindow(lpDesktopWindow As DesktopWindow) As Boolean
            If lpDesktopWindow.frameBuffer = IntPtr.Zero Then Return False
            Marshal.FreeHGlobal(lpDesktopWindow.frameBuffer)
            Return True
        End Function

        ''' <summary>Mouse and keys for the user whose desktop this session views; the server delivers them only if that
        ''' user subscribes to this session's desktop input.</summary>
        Public Function SendDesktopInput(nUserID As Integer, lpDesktopInputs As DesktopInput()) As Boolean
            For Each i In lpDesktopInputs
                If Request("INPUT", nUserID, i.uMousePosX, i.uMousePosY)(0) <> "1" Then Return False
            Next
            Return True
        End Function

        Private Sub RaiseVideo(fromID As Integer)
            RaiseEvent OnUserVideoCapture(fromID, 1)
        End Sub

        Private Sub RaiseInput(fromID As Integer, i As DesktopInput)
            RaiseEvent OnUserDesktopInput(fromID, i)
        End Sub

        Public Function Disconnect() As Boolean
            If _tcp IsNot Nothing Then _tcp.Close()
            _me = New User
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub

#Region "Sound devices (none here)"
        Private Shared ReadOnly Loopbacks As New HashSet(Of IntPtr)

        Public Shared Function GetDefaultSoundDevices(ByRef lpnInputDeviceID As Integer, ByRef lpnOutputDeviceID As Integer) As Boolean
            lpnInputDeviceID = -1
            lpnOutputDeviceID = -1
            Return False
        End Function

        Public Shared Function GetSoundDevices(ByRef lpSoundDevices As SoundDevice()) As Boolean
            lpSoundDevices = New SoundDevice() {}
            Return True
        End Function

        ''' <summary>With no sound device a loopback test never starts (handle zero).</summary>
        Public Shared Function StartSoundLoopbackTest(nInputDeviceID As Integer, nOutputDeviceID As Integer, nSampleRate As Integer, nChannels As Integer, bDuplexMode As Boolean, lpSpeexDSP As SpeexDSP) As IntPtr
            Return IntPtr.Zero
        End Function

        Public Shared Function CloseSoundLoopbackTest(lpTTSoundLoop As IntPtr) As Boolean
            Return lpTTSoundLoop <> IntPtr.Zero
        End Function
#End Region

        ''' <summary>The SDK's own registration: this stand-in takes no key.</summary>
        Public Shared Function SetLicenseInformation(szRegName As String, szRegKey As String) As Boolean
            Return False
        End Function
    End Class

    Public Class TeamTalk5Pro
        Inherits TeamTalkBase
        Public Sub New(poll_based As Boolean)
            MyBase.New(poll_based)
        End Sub
    End Class

End Namespace
