Namespace Modules
    ''' <summary>What the call and remote desktop windows share: the OM database, the temp folder and the call state.</summary>
    Public Module ModRD
        Public OMDB As Global.BELREDOR.OMDB.OMRepository
        Public TEMP_PATH As String
        ''' <summary>"S" while the microphone is muted, else "".</summary>
        Public MUTE_MIC As String = ""
        ''' <summary>Whether a remote desktop session starts with the cursor shared (control allowed).</summary>
        Public ALLOW_CONTROL As Boolean
        ''' <summary>Whether the status popup takes the bottom of the screen, so the call toolbar sits above it.</summary>
        Public STATUS_POPUP As Boolean
        ''' <summary>True while a video call holds the camera; the call windows clear it when the call ends.</summary>
        Public Videochataccess As Boolean
        ''' <summary>Set by the resizable call windows (ProportionateResize).</summary>
        Public ENABLE_RESIZE As Boolean

        Private Const TEAMTALK_REG_NAME As String = "TEAMTALK_REG_NAME_PLACEHOLDER"
        Private Const TEAMTALK_REG_KEY As String = "TEAMTALK_REG_KEY_PLACEHOLDER"

        Public Function ChangeLanguageForText(ByVal str As String) As String
            Try
                Return RemoteDesktopSettings.PLUGIN_HOST.ConvertTextLanguage(str)
            Catch ex As Exception
                DebugLog.Write("ChangeLanguageForText", ex)
            End Try
            Return str
        End Function

        ''' <summary>Registers the media SDK before a TeamTalk instance is made.</summary>
        Public Sub RegisterTeamTalk()
            BearWare.TeamTalkBase.SetLicenseInformation(TEAMTALK_REG_NAME, TEAMTALK_REG_KEY)
        End Sub
    End Module
End Namespace
