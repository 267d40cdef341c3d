' Stand-in for the BearWare TeamTalk 5 .NET SDK (TeamTalk5.NET; not served): the structures and enums 006 uses.
Namespace BearWare

    Public Enum SoundSystem
        SOUNDSYSTEM_NONE = 0
        SOUNDSYSTEM_WINMM = 1
        SOUNDSYSTEM_DSOUND = 2
        SOUNDSYSTEM_WASAPI = 5
    End Enum

    <Flags>
    Public Enum Subscription
        SUBSCRIBE_NONE = 0
        SUBSCRIBE_VOICE = &H10
        SUBSCRIBE_VIDEOCAPTURE = &H20
        SUBSCRIBE_DESKTOP = &H40
        SUBSCRIBE_DESKTOPINPUT = &H80
        SUBSCRIBE_INTERCEPT_VIDEOCAPTURE = &H200000
    End Enum

    Public Structure SoundDevice
        Public nDeviceID As Integer
        Public nSoundSystem As SoundSystem
        Public szDeviceName As String
        Public nMaxInputChannels As Integer
        Public nMaxOutputChannels As Integer
        Public nDefaultSampleRate As Integer
    End Structure

    Public Structure User
        Public nUserID As Integer
        Public szNickname As String
        Public szUsername As String
        Public nChannelID As Integer
        Public uLocalSubscriptions As Subscription
    End Structure

    Public Structure VideoFrame
        Public nWidth As Integer
        Public nHeight As Integer
        Public nFrameBufferSize As Integer
    End Structure

    Public Enum BitmapFormat
        BMP_NONE = 0
        BMP_RGB8_PALETTE = 1
        BMP_RGB16_555 = 2
        BMP_RGB24 = 3
        BMP_RGB32 = 4
    End Enum

    ''' <summary>A shared desktop's frame: rows of nBytesPerLine bytes in the unmanaged frameBuffer.</summary>
    Public Structure DesktopWindow
        Public nWidth As Integer
        Public nHeight As Integer
        Public bmpFormat As BitmapFormat
        Public nBytesPerLine As Integer
        Public nSessionID As Integer
        Public frameBuffer As IntPtr
        Public nFrameBufferSize As Integer
    End Structure

    Public Structure DesktopInput
        Public uMousePosX As UShort
        Public uMousePosY As UShort
    End Structure

    Public Structure SpeexDSP
        Public bEnableAGC As Boolean
        Public nGainLevel As Integer
        Public nMaxIncDBSec As Integer
        Public nMaxDecDBSec As Integer
        Public nMaxGainDB As Integer
        Public bEnableDenoise As Boolean
        Public nMaxNoiseSuppressDB As Integer
        Public bEnableEchoCancellation As Boolean
        Public nEchoSuppress As Integer
        Public nEchoSuppressActive As Integer
    End Structure

End Namespace
