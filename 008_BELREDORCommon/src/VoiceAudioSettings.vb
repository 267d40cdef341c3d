''' <summary>
''' Pure-function helpers for the voice audio pipeline settings (noise
''' level, quality) and their related parsing / clamping / mapping
''' logic. Extracted so the behavior is testable without instantiating
''' AudioDevice / RdPro COM objects.
'''
''' Keep this module COM-free.
''' </summary>
Public Class VoiceAudioSettings

    ' Noise suppression levels (0 = off, 1..3 = increasing suppression)
    Public Const NOISE_OFF As Integer = 0
    Public Const NOISE_LOW As Integer = 1
    Public Const NOISE_MEDIUM As Integer = 2
    Public Const NOISE_HIGH As Integer = 3

    ' Quality levels. Index into the bitrate ladder for RdPro codecs.
    Public Const QUALITY_LOW_BANDWIDTH As Integer = 0
    Public Const QUALITY_BALANCED As Integer = 1
    Public Const QUALITY_HIGH As Integer = 2

    ' Mic gain range (percent scalar, 100 = unity).
    Public Const DEFAULT_MIC_LEVEL As Integer = 100
    Public Const MAX_MIC_LEVEL As Integer = 200

    ' Speaker volume range. The default used to be 6000
    ' (see LEGACY_DEFAULT_SPEAKER_VOLUME); it is now 1000.
    Public Const DEFAULT_SPEAKER_VOLUME As Integer = 1000
    Public Const MAX_SPEAKER_VOLUME As Integer = 16000

    ' In-call speaker volume slider covers 0-4000. Persisted settings
    ' accept up to MAX_SPEAKER_VOLUME for headroom above what the
    ' slider exposes.
    Public Const SPEAKER_SLIDER_RANGE As Integer = 4000

    ' Older builds persisted 6000 as the default. Treat reads of that exact
    ' value as stale default data so existing systems converge on the
    ' quieter default.
    Public Const LEGACY_DEFAULT_SPEAKER_VOLUME As Integer = 6000

    ' Codec defaults.
    Public Const ECHO_CANCEL As Boolean = True
    Public Const AUTO_GAIN As Boolean = True

    ' Settings version marker.
    Public Const SETTINGS_VERSION As String = "2"

    ''' <summary>
    ''' Parse + clamp an integer Setting string into [min, max]. Falls
    ''' back to <paramref name="fallback"/> on non-numeric input.
    ''' </summary>
    Public Shared Function ClampInt(raw As String, min As Integer, max As Integer, fallback As Integer) As Integer
        Dim v As Integer
        ' Empty input, Nothing, text, and numbers beyond Integer range such as "3000000000" all
        ' fail TryParse and get the fallback, not the nearest bound.
        If Not Integer.TryParse(raw, v) Then Return fallback
        ' For example, MicLevel("250") gives 200 and MicLevel("-5") gives 0. If min exceeded max,
        ' min would win.
        Return Math.Max(min, Math.Min(max, v))
    End Function

    ''' <summary>
    ''' Noise suppression level. Clamped to [0, 3]. Default = 2 (medium).
    ''' </summary>
    Public Shared Function NoiseLevel(raw As String) As Integer
        ' The fallback 2 matches NOISE_MEDIUM.
        Return ClampInt(raw, NOISE_OFF, NOISE_HIGH, 2)
    End Function

    ''' <summary>
    ''' Audio quality level. Clamped to [0, 2]. Default = 1 (balanced).
    ''' </summary>
    Public Shared Function Quality(raw As String) As Integer
        ' The fallback 1 matches QUALITY_BALANCED.
        Return ClampInt(raw, QUALITY_LOW_BANDWIDTH, QUALITY_HIGH, 1)
    End Function

    ''' <summary>
    ''' Mic gain 0-200 (percent scalar). Clamped to [0, 200]. Default
    ''' is 100 (unity).
    ''' </summary>
    Public Shared Function MicLevel(raw As String) As Integer
        Return ClampInt(raw, 0, MAX_MIC_LEVEL, DEFAULT_MIC_LEVEL)
    End Function

    ''' <summary>
    ''' Speaker volume, clamped to [0, MAX_SPEAKER_VOLUME]. Default is
    ''' DEFAULT_SPEAKER_VOLUME. The 16000 ceiling is intentionally above
    ''' the in-call slider range ([0, 4000]).
    ''' </summary>
    Public Shared Function SpeakerVolume(raw As String) As Integer
        ' A stored 6000 lies within range and passes through unchanged here. Only
        ' MigrateSpeakerVolume turns it into 1000.
        Return ClampInt(raw, 0, MAX_SPEAKER_VOLUME, DEFAULT_SPEAKER_VOLUME)
    End Function

    ''' <summary>
    ''' Migrates legacy persisted speaker volume values to current app
    ''' defaults. Only the exact old default is converted; intentional
    ''' explicit values remain unchanged.
    ''' </summary>
    Public Shared Function MigrateSpeakerVolume(raw As String) As String
        Dim v As Integer
        ' Only the exact legacy value is rewritten, so 5999, text or Nothing come back as given.
        ' TryParse also accepts surrounding spaces and a sign, so " 6000" becomes "1000".
        If Integer.TryParse(raw, v) AndAlso v = LEGACY_DEFAULT_SPEAKER_VOLUME Then
            Return CStr(DEFAULT_SPEAKER_VOLUME)
        End If
        Return raw
    End Function

    ''' <summary>
    ''' Map quality (0/1/2) to the RdPro bitrate (bits/sec).
    ''' </summary>
    Public Shared Function RdProBitrate(quality As Integer) As Integer
        Select Case quality
            Case QUALITY_LOW_BANDWIDTH : Return 16000
            Case QUALITY_HIGH         : Return 48000
            ' Balanced and any value outside 0..2 both get 32000.
            Case Else                 : Return 32000
        End Select
    End Function

End Class
