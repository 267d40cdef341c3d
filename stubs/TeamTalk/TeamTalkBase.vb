' Stand-in for the BearWare TeamTalk 5 .NET SDK (TeamTalk5.NET; not served): the session class. Sessions in one
' process share one "server" on 127.0.0.1; events are posted to the thread that made the session, as the SDK does.
Imports System.Threading

Namespace BearWare

    Public Delegate Sub UserVideoFrame(nUserID As Integer, nStreamID As Integer)
    Public Delegate Sub CommandProcessing(nCmdID As Integer, bComplete As Boolean)
    Public Delegate Sub UserDesktopInput(nSrcUserID As Integer, input As DesktopInput)

    Public Class TeamTalkBase
        Implements IDisposable

        Private Shared ReadOnly Server As New List(Of TeamTalkBase)
        Private Shared _lastUserID As Integer, _lastCmdID As Integer = 1
        Private ReadOnly _context As SynchronizationContext
        Private _connected As Boolean
        Private _me As User
        Private ReadOnly _subscriptions As New Dictionary(Of Integer, Subscription)
        Private ReadOnly _frames As New Dictionary(Of Integer, Bitmap)

        Public Event OnUserVideoCapture As UserVideoFrame
        Public Event OnCmdProcessing As CommandProcessing
        Public Event OnUserDesktopInput As UserDesktopInput

        Public Sub New(poll_based As Boolean)
            _context = SynchronizationContext.Current
        End Sub

        Private Sub Post(a As Action)
            If _context Is Nothing Then ThreadPool.QueueUserWorkItem(Sub(s) a()) Else _context.Post(Sub(s) a(), Nothing)
        End Sub

        ''' <summary>A command's id; its completion is raised later, as the server's reply.</summary>
        Private Function Command(ok As Boolean) As Integer
            Dim id = Interlocked.Increment(_lastCmdID)
            Post(Sub() RaiseEvent OnCmdProcessing(id, ok))
            Return If(ok, id, -1)
        End Function

        Private Shared Function Find(id As Integer) As TeamTalkBase
            SyncLock Server
                Return Server.FirstOrDefault(Function(t) t._me.nUserID = id)
            End SyncLock
        End Function

        ''' <summary>Only the local machine has a server.</summary>
        Public Function Connect(szHostAddress As String, nTcpPort As Integer, nUdpPort As Integer, nLocalTcpPort As Integer, nLocalUdpPort As Integer, bEncrypted As Boolean) As Boolean
            _connected = szHostAddress = "127.0.0.1" OrElse szHostAddress = "localhost"
            Return _connected
        End Function

        Public Function DoLogin(szNickname As String, szUsername As String, szPassword As String) As Integer
            If Not _connected Then Return -1
            _me = New User With {.nUserID = Interlocked.Increment(_lastUserID), .szNickname = szNickname, .szUsername = szUsername}
            SyncLock Server
                Server.Add(Me)
            End SyncLock
            Return Command(True)
        End Function

        Public Function DoJoinChannelByID(nChannelID As Integer, szPassword As String) As Integer
            _me.nChannelID = nChannelID
            Return Command(_me.nUserID > 0)
        End Function

        Public Function GetMyUserID() As Integer
            Return _me.nUserID
        End Function

        ''' <summary>A user on the server, with what this session subscribes of theirs.</summary>
        Public Function GetUser(nUserID As Integer, ByRef lpUser As User) As Boolean
            Dim t = Find(nUserID)
            If t Is Nothing OrElse Not _connected Then Return False
            lpUser = t._me
            lpUser.uLocalSubscriptions = If(_subscriptions.ContainsKey(nUserID), _subscriptions(nUserID), Subscription.SUBSCRIBE_NONE)
            Return True
        End Function

        Public Function DoSubscribe(nUserID As Integer, uSubscriptions As Subscription) As Integer
            If Find(nUserID) Is Nothing Then Return Command(False)
            Dim s As Subscription = Nothing
            _subscriptions.TryGetValue(nUserID, s)
            _subscriptions(nUserID) = s Or uSubscriptions
            Return Command(True)
        End Function

        Public Function DoUnsubscribe(nUserID As Integer, uSubscriptions As Subscription) As Integer
            If _subscriptions.ContainsKey(nUserID) Then _subscriptions(nUserID) = _subscriptions(nUserID) And Not uSubscriptions
            Return Command(Find(nUserID) IsNot Nothing)
        End Function

        Private Function Subscribes(t As TeamTalkBase, s As Subscription) As Boolean
            Return t._me.nChannelID = _me.nChannelID AndAlso t._subscriptions.ContainsKey(_me.nUserID) AndAlso (t._subscriptions(_me.nUserID) And s) = s
        End Function

        ''' <summary>The camera: this session shows the frame as its own (user 0) and sends it to those in its channel
        ''' who subscribe to its video.</summary>
        Public Function InsertVideoCaptureFrame(bmp As Bitmap) As Boolean
            Deliver(Me, 0, bmp)
            SyncLock Server
                For Each t In Server.Where(Function(x) x IsNot Me AndAlso Subscribes(x, Subscription.SUBSCRIBE_VIDEOCAPTURE))
                    Deliver(t, _me.nUserID, bmp)
                Next
            End SyncLock
            Return True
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

        ''' <summary>Mouse and keys for the user whose desktop this session views; delivered only if that user
        ''' subscribes to this session's desktop input.</summary>
        Public Function SendDesktopInput(nUserID As Integer, lpDesktopInputs As DesktopInput()) As Boolean
            Dim t = Find(nUserID)
            If t Is Nothing OrElse Not t.Subscribes(Me, Subscription.SUBSCRIBE_DESKTOP) OrElse Not Subscribes(t, Subscription.SUBSCRIBE_DESKTOPINPUT) Then Return False
            For Each i In lpDesktopInputs
                Dim from = _me.nUserID
                t.Post(Sub() t.RaiseInput(from, i))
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
            SyncLock Server
                Server.Remove(Me)
            End SyncLock
            _connected = False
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
