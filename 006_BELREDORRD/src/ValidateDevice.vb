' Finds an audio input and output device pair for voice chat that can open a sound loopback test.
' SetValidDevice first tests the requested pair, where -1 means the system default. If that fails,
' it either reuses the last saved successful pair or searches for the same device names across
' WASAPI, WinMM and DirectSound, then tries again with the default devices. A pair found by the
' search is saved through SettingsOptions, and also through ModRD.OMDB.SaveSettings when an
' explicitly chosen device changed. The private lookups scan the SoundDevice array from
' TeamTalkBase.GetSoundDevices, either by ID or by name and sound system.
Imports BearWare
Imports BELREDOR.User
''' <summary>
''' Result of a device check: whether a usable pair was found, the device IDs to use and the sound
''' system reported with them.
''' </summary>
Public Class ValidDeviceArg
    Public IsValid As Boolean
    Public InputDeviceID As Short
    Public OutputDeviceID As Short
    Public DefaultSoundSystem As BearWare.SoundSystem
End Class

Public Class ValidateDevice
    ''' <summary>
    ''' Registers TeamTalk and creates a temporary TeamTalk5Pro instance just for the tests; Using
    ''' disposes it once the overload below returns.
    ''' </summary>
    Public Shared Function SetValidDevice(isDuplex As Boolean, isEchoCancel As Boolean, inputDeviceID As Short, outputDeviceID As Short) As ValidDeviceArg
        ModRD.RegisterTeamTalk()
        Using tt5 As New BearWare.TeamTalk5Pro(False)
            Return SetValidDevice(tt5, isDuplex, isEchoCancel, inputDeviceID, outputDeviceID)
        End Using
    End Function


    ''' <summary>
    ''' Verify a test TeamTalk instance that specified audio devices can be used for performing a voice
    ''' chat. If isDuplex is enable, we will test full duplex device
    ''' </summary>
    ''' <param name="tt5"></param>
    ''' <param name="isDuplex"></param>
    Public Shared Function SetValidDevice(tt5 As TeamTalk5Pro, isDuplex As Boolean, isEchoCancel As Boolean, inputDeviceID As Short, outputDeviceID As Short) As ValidDeviceArg
        Dim option_Duplex As Boolean
        ' Saved record of the last pair that passed; it is compared below to decide whether the
        ' search can be skipped.
        Dim voicechat As VoiceChatSuccessDeviceOptions = SettingsOptions.GetVoiceChatSuccessDeviceOptions()
        Dim isSuccess As Boolean
        Dim defaultInputDeviceID As Short
        Dim defaultOutputDeviceID As Short

        Dim isDefaultInput, isDefaultOutput As Boolean

        Dim devices As SoundDevice() = Nothing

        Dim oldSampleRate As Long = 0
        Dim newInputDeviceID, newOutputDeviceID As Short
        Dim testInputDeviceID, testOutputDeviceID As Short
        ' Order in which sound systems are tried during the search; the first combination whose
        ' same-named devices pass is the one used.
        Dim sndSystems As BearWare.SoundSystem() =
            {BearWare.SoundSystem.SOUNDSYSTEM_WASAPI, BearWare.SoundSystem.SOUNDSYSTEM_WINMM, BearWare.SoundSystem.SOUNDSYSTEM_DSOUND}
        Dim sndSysForCompareInput, sndSysForCompareOuput As BearWare.SoundSystem
        Dim newSoundSystem As BearWare.SoundSystem
        Try
            ' System default IDs, used when a caller passes -1 and as the fallback for the second
            ' search pass.
            TeamTalkBase.GetDefaultSoundDevices(defaultInputDeviceID, defaultOutputDeviceID)
            Dim enInputDeviceName, enOutDeviceName, inputDeviceName, outputDeviceName As String
            TeamTalkBase.GetSoundDevices(devices)
            enInputDeviceName = GetDeviceName(devices, defaultInputDeviceID)
            enOutDeviceName = GetDeviceName(devices, defaultOutputDeviceID)
            ' The sound system is overwritten by each side given explicitly below, so when both
            ' sides are explicit the output device's system is the one kept.
            newSoundSystem = GetsoundSystem(devices, defaultInputDeviceID)

            ' -1 selects the default device; isDefaultInput records this so that the stored
            ' settings for this side are never rewritten.
            If inputDeviceID = -1 Then
                isDefaultInput = True
                inputDeviceID = defaultInputDeviceID
                inputDeviceName = enInputDeviceName
            Else
                inputDeviceName = GetDeviceName(devices, inputDeviceID)
                newSoundSystem = GetsoundSystem(devices, inputDeviceID)
            End If
            If outputDeviceID = -1 Then
                isDefaultOutput = True
                outputDeviceID = defaultOutputDeviceID
                outputDeviceName = enOutDeviceName
            Else
                outputDeviceName = GetDeviceName(devices, outputDeviceID)
                newSoundSystem = GetsoundSystem(devices, outputDeviceID)
            End If
            ' The requested pair is tried as is, at the input device's default sample rate; on
            ' success the function returns at once without touching saved options.
            isSuccess = CheckDevice(tt5, isDuplex, isEchoCancel, inputDeviceID, outputDeviceID, GetInputSampleRate(devices, inputDeviceID))
            If isSuccess Then
                ' On direct success the reported sound system is the output device's, looked up by
                ' its ID, or WASAPI when the ID isn't in the list.
                newSoundSystem = GetsoundSystem(devices, outputDeviceID)
                Return New ValidDeviceArg() With {.IsValid = isSuccess, .InputDeviceID = inputDeviceID, .OutputDeviceID = outputDeviceID, .DefaultSoundSystem = newSoundSystem}
            End If
            ' If successduplex doesn't parse, option_Duplex stays False, so a duplex request then
            ' never matches the saved pair.
            Boolean.TryParse(voicechat.successduplex, option_Duplex)
            Dim sucInputDevice, sucOutputDevice As String
            ' The saved successful pair is reused without a new test only when both names, both
            ' IDs and the duplex flag all match the request and the requested pair's own test has
            ' not failed. Otherwise every combination is searched.
            sucInputDevice = voicechat.successInputDeviceName : sucOutputDevice = voicechat.successOutputDeviceName
            'load voice chat option's input , output and duplex then test
            If String.IsNullOrEmpty(sucInputDevice) OrElse String.IsNullOrEmpty(sucOutputDevice) OrElse
                inputDeviceName <> sucInputDevice OrElse outputDeviceName <> sucOutputDevice OrElse
                outputDeviceID <> voicechat.successOutputDeviceID OrElse
                inputDeviceID <> voicechat.successInputDeviceID OrElse
                option_Duplex <> isDuplex OrElse Not isSuccess Then
                ' Pass 0 searches with the requested device names; pass 1 repeats the search with
                ' the default names substituted for each side that was not already a default.
                For firstGetDefault As Short = 0 To 1
                    For inputsystemid As Short = 0 To 2
                        sndSysForCompareInput = sndSystems(inputsystemid)
                        ' Picks the entry with the same name under this sound system; when there
                        ' is none the ID is 0 and the test runs against device 0.
                        testInputDeviceID = GetDeviceID(devices, inputDeviceName, sndSysForCompareInput)
                        ' The sample rate comes from the candidate input entry, so it can differ
                        ' per sound system; an ID not in the list gives 0.
                        oldSampleRate = GetInputSampleRate(devices, testInputDeviceID)

                        For outputsystemid As Short = 0 To 2
                            sndSysForCompareOuput = sndSystems(outputsystemid)
                            testOutputDeviceID = GetDeviceID(devices, outputDeviceName, sndSysForCompareOuput)
                            ' Every output system is tried against this input before the next
                            ' input system, so a pass runs up to nine tests. For example, an input
                            ' chosen as a WinMM entry is tested first under its WASAPI namesake.
                            isSuccess = CheckDevice(tt5, isDuplex, isEchoCancel, testInputDeviceID, testOutputDeviceID, oldSampleRate)
                            If isSuccess Then
                                newInputDeviceID = testInputDeviceID
                                newOutputDeviceID = testOutputDeviceID
                                ' The reported sound system follows the output side of the passing
                                ' pair.
                                newSoundSystem = sndSystems(outputsystemid)
                                ' The saved names are the requested (or default) names, while the
                                ' saved IDs are those of the system-specific entries that passed.
                                SaveSuccessVoiceChatOption(isDuplex, testInputDeviceID, inputDeviceName, testOutputDeviceID, outputDeviceName)
                                Dim listSetting As New List(Of OMDB.DTO.Settings)
                                ' Stored settings change only for a device the user chose
                                ' explicitly, in pass 0 when its ID has changed. A success in pass 1 means a
                                ' default was used, so the setting is reset to the default device
                                ' (-1).
                                If Not isDefaultInput AndAlso (firstGetDefault = 1 OrElse newInputDeviceID <> inputDeviceID) Then
                                    If firstGetDefault = 0 Then
                                        ' For example, a user choice of input ID 3 that passes
                                        ' only as WASAPI ID 7 in pass 0 stores 7 as inputdeviceid
                                        ' and leaves the name setting as it was.
                                        listSetting.Add(New OMDB.DTO.Settings With {.Type = "inputdeviceid", .Value = newInputDeviceID})
                                    Else
                                        listSetting.Add(New OMDB.DTO.Settings With {.Type = "inputdeviceid", .Value = -1})
                                        listSetting.Add(New OMDB.DTO.Settings With {.Type = "inputdevicename", .Value = "Default Input Device"})
                                    End If
                                End If
                                If Not isDefaultOutput AndAlso (firstGetDefault = 1 OrElse newOutputDeviceID <> outputDeviceID) Then
                                    If firstGetDefault = 0 Then
                                        listSetting.Add(New OMDB.DTO.Settings With {.Type = "outputdeviceid", .Value = newOutputDeviceID})
                                    Else
                                        listSetting.Add(New OMDB.DTO.Settings With {.Type = "outputdeviceid", .Value = -1})
                                        listSetting.Add(New OMDB.DTO.Settings With {.Type = "outputdevicename", .Value = "Default Output Device"})
                                    End If

                                End If
                                ' Nothing is written when both sides were defaults or both IDs
                                ' stayed the same in pass 0.
                                If listSetting.Count > 0 Then
                                    ModRD.OMDB.SaveSettings(listSetting)
                                End If
                                ' Leaves only the output loop; the two checks below carry the exit
                                ' out of the input-system loop and the pass loop.
                                Exit For
                            End If
                        Next
                        If isSuccess Then Exit For
                    Next
                    If isSuccess Then Exit For
                    ' After a failed pass 0, each explicitly chosen side switches to the default
                    ' ID and name for pass 1, and those names are searched across systems the same
                    ' way.
                    If firstGetDefault = 0 Then
                        If Not isDefaultInput Then
                            inputDeviceID = defaultInputDeviceID
                            inputDeviceName = enInputDeviceName
                        End If
                        If Not isDefaultOutput Then
                            outputDeviceID = defaultOutputDeviceID
                            outputDeviceName = enOutDeviceName
                        End If
                        'if input and output is default then dont check, break
                        If isDefaultInput AndAlso isDefaultOutput Then Exit For
                    End If
                Next
            Else ''input and output sucess load from default config
                ' Uses the saved pair without a new test; the sound system is taken from the saved
                ' input ID.
                isSuccess = True
                newInputDeviceID = voicechat.successInputDeviceID
                newOutputDeviceID = voicechat.successOutputDeviceID
                newSoundSystem = GetsoundSystem(devices, newInputDeviceID)
            End If
        Catch ex As Exception
            ' An exception is logged and the values reached so far are returned, so IsValid
            ' carries the last test result.
            DebugLog.Write(ex)
        End Try
        ' When every test fails, IsValid is False and both IDs keep their initial value of 0.
        Return New ValidDeviceArg() With {.IsValid = isSuccess, .InputDeviceID = newInputDeviceID, .OutputDeviceID = newOutputDeviceID, .DefaultSoundSystem = newSoundSystem}
    End Function

    ''' <summary>
    ''' Stores the passing pair so a later call can compare against it; the duplex flag, both IDs
    ''' and both names are written together.
    ''' </summary>
    Private Shared Sub SaveSuccessVoiceChatOption(isDuplex As Boolean, inputDeviceID As Short, inputDeviceName As String,
                                           outputDeviceID As Short, ouputDeviceName As String)
        SettingsOptions.SetSuccessVoiceChatOptions(New VoiceChatSuccessDeviceOptions() With {.successduplex = isDuplex,
                                                                                            .successInputDeviceID = inputDeviceID,
                                                                                            .successInputDeviceName = inputDeviceName,
                                                                                            .successOutputDeviceID = outputDeviceID,
                                                                                            .successOutputDeviceName = ouputDeviceName})
    End Sub

    ''' <summary>
    ''' Matches on both sound system and exact name; returns the first match, or 0 if none.
    ''' </summary>
    Private Shared Function GetDeviceID(devices As SoundDevice(), deviceName As String, sndSystem As BearWare.SoundSystem) As Short
        For Each device As SoundDevice In devices
            If device.nSoundSystem = sndSystem AndAlso device.szDeviceName = deviceName Then
                Return device.nDeviceID
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the first entry with this name that has at least one output channel, or 0 when none.
    ''' </summary>
    Private Shared Function GetOutputDeviceID(devices As SoundDevice(), devicename As String) As Integer
        For Each device As SoundDevice In devices
            If device.szDeviceName = devicename AndAlso device.nMaxOutputChannels > 0 Then
                Return device.nDeviceID
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Works like the output lookup but requires at least one input channel.
    ''' </summary>
    Private Shared Function GetInputDeviceID(devices As SoundDevice(), devicename As String) As Integer
        For Each device As SoundDevice In devices
            If device.szDeviceName = devicename AndAlso device.nMaxInputChannels > 0 Then
                Return device.nDeviceID
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Scans by ID and falls back to WASAPI when no entry has that ID.
    ''' </summary>
    Public Shared Function GetsoundSystem(devices As SoundDevice(), deviceID As Short) As BearWare.SoundSystem
        Try
            Dim sndsystem As BearWare.SoundSystem = BearWare.SoundSystem.SOUNDSYSTEM_WASAPI
            For Each device As SoundDevice In devices
                If device.nDeviceID = deviceID Then
                    sndsystem = device.nSoundSystem
                    Exit For
                End If
            Next
            Return sndsystem
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when the ID is not in the list, which makes the later name
    ''' comparisons and name-based lookups miss.
    ''' </summary>
    Private Shared Function GetDeviceName(devices As SoundDevice(), deviceID As Short) As String
        Dim deviceName As String = String.Empty
        For Each device As SoundDevice In devices
            If device.nDeviceID = deviceID Then
                deviceName = device.szDeviceName
                Exit For
            End If
        Next
        Return deviceName
    End Function
    ''' <summary>
    ''' Returns the default sample rate of the entry with this ID, or 0 when none.
    ''' </summary>
    Private Shared Function GetInputSampleRate(inputDevices As SoundDevice(), inputDeviceID As Short) As Long
        Dim result As Long = 0
        For Each device As SoundDevice In inputDevices
            If device.nDeviceID = inputDeviceID Then
                result = device.nDefaultSampleRate
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Opens a loopback test between the two devices and closes it straight away; a pair counts as
    ''' usable when the open returned a non-zero handle.
    ''' </summary>
    Private Shared Function CheckDevice(tt5 As TeamTalk5Pro, isDuplex As Boolean, isEchoCancel As Boolean, inputDeviceID As Short, outputDeviceID As Short, inputSampleRate As Integer) As IntPtr
        Dim ptrloopback As IntPtr
        Dim spt As SpeexDSP
        ' For non-duplex tests spt keeps its default field values; for duplex tests AGC, denoise
        ' and echo settings are filled in from the presets, with echo cancellation following
        ' isEchoCancel.
        If isDuplex Then
            spt.bEnableAGC = True
            spt.nGainLevel = SpeexDSPConstants.DEFAULT_AGC_GAINLEVEL
            spt.nMaxIncDBSec = SpeexDSPConstants.DEFAULT_AGC_INC_MAXDB
            spt.nMaxDecDBSec = SpeexDSPConstants.DEFAULT_AGC_DEC_MAXDB
            spt.nMaxGainDB = SpeexDSPConstants.DEFAULT_AGC_GAINMAXDB
            spt.bEnableDenoise = SpeexDSPConstants.DEFAULT_DENOISE_ENABLE
            spt.nMaxNoiseSuppressDB = SpeexDSPConstants.DEFAULT_DENOISE_SUPPRESS
            spt.bEnableEchoCancellation = isEchoCancel
            spt.nEchoSuppress = SpeexDSPConstants.DEFAULT_ECHO_SUPPRESS
            spt.nEchoSuppressActive = SpeexDSPConstants.DEFAULT_ECHO_SUPPRESS_ACTIVE
        End If
        ' The test runs with one channel, and duplex mode is requested only when isDuplex is
        ' True.
        ptrloopback = TeamTalkBase.StartSoundLoopbackTest(inputDeviceID, outputDeviceID, inputSampleRate, 1, isDuplex, spt)
        TeamTalkBase.CloseSoundLoopbackTest(ptrloopback)
        Return Not ptrloopback = IntPtr.Zero
    End Function

    ''' <summary>
    ''' Preset SpeexDSP values that CheckDevice copies into the duplex test settings.
    ''' </summary>
    Structure SpeexDSPConstants
        Public Const DEFAULT_AGC_ENABLE As Boolean = True
        Public Const DEFAULT_AGC_GAINLEVEL As Integer = 8000
        Public Const DEFAULT_AGC_INC_MAXDB As Integer = 12
        Public Const DEFAULT_AGC_DEC_MAXDB As Integer = -40
        Public Const DEFAULT_AGC_GAINMAXDB As Integer = 30
        Public Const DEFAULT_DENOISE_ENABLE As Boolean = True
        Public Const DEFAULT_DENOISE_SUPPRESS As Integer = -30
        Public Const DEFAULT_ECHO_ENABLE As Boolean = True
        Public Const DEFAULT_ECHO_SUPPRESS As Integer = -40
        Public Const DEFAULT_ECHO_SUPPRESS_ACTIVE As Integer = -15
    End Structure
End Class
