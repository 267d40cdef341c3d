Imports System.ComponentModel
Imports System.Reflection

'*******************************************************************************************************************************
'*  Purpose : this class is used to get the setting values from db and set to class member. 
'*  Created date : 16 April 2013
'*******************************************************************************************************************************
Friend Class SettingsOptions


#Region "Video chat options"

    Public Shared Function GetVideoChatOptions() As VideochatOptions
        Dim videoChatOptions As New VideochatOptions()
        GetSettings(videoChatOptions)
        Return videoChatOptions

    End Function

#End Region

#Region "Voice chat options"
    Public Shared Function GetVoiceChatOptions() As VoiceChatOptions
        Dim voiceChatOptions As New VoiceChatOptions()
        GetSettings(voiceChatOptions)
        Return voiceChatOptions
    End Function

    Public Shared Function GetVoiceChatSuccessDeviceOptions() As VoiceChatSuccessDeviceOptions
        Dim successChatOption As New VoiceChatSuccessDeviceOptions()
        GetSettings(successChatOption)
        Return successChatOption
    End Function

    Public Shared Function SetSuccessVoiceChatOptions(ByVal successVoiceChatOption As VoiceChatSuccessDeviceOptions) As Boolean
        Return SetSettings(successVoiceChatOption)
    End Function

#End Region

#Region "Remote Desktop settings"

    Public Shared Function GetRemoteDesktopOptions() As RemoteDesktopOptions
        Dim remoteDesktopOptions As New RemoteDesktopOptions()
        GetSettings(remoteDesktopOptions)
        Return remoteDesktopOptions
    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Fills settingObject in place and always returns Nothing. Each public property is looked up
    ''' under its Description text, not its name. On any exception, including a missing repository,
    ''' the object keeps its class defaults or is only partly filled.
    ''' </summary>
    Private Shared Function GetSettings(ByVal settingObject As Object, Optional ByVal checkMemory As Boolean = False) As Object

        Try
            Dim memberNames As String() = GetClassMemberVariables(settingObject)
            Dim settings As List(Of OMDB.DTO.Settings) = ModRD.OMDB.GetSettingsValue(memberNames, checkMemory)

            SetValueToClassMemberVariables(settingObject, settings)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes every public property of settingObject under its Description key. Returns True
    ''' on success, and False when saving threw and the error was logged.
    ''' </summary>
    Private Shared Function SetSettings(ByVal settingObject As Object) As Boolean

        Try

            Dim memberNames As String() = GetClassMemberVariables(settingObject)
            Dim settings As New List(Of OMDB.DTO.Settings)
            Dim memberName As String
            Dim memberValue As Object

            For Each prop As PropertyInfo In settingObject.GetType.GetProperties()
                memberValue = prop.GetValue(settingObject, Nothing)
                memberName = GetMemberVariableDescription(settingObject, prop.Name)
                ' CStr turns a Boolean into "True" or "False", which Convert.ChangeType parses
                ' back on load. A string property holding Nothing is stored as Nothing.
                settings.Add(New OMDB.DTO.Settings With {.Type = memberName, .Value = CStr(memberValue)})
            Next
            ModRD.OMDB.SaveSettings(settings)
        Catch ex As Exception
            DebugLog.Write(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A missing, Nothing or empty stored value leaves the property at its class default, so a
    ''' string setting saved as empty reads back as its default. When several rows share a key, the
    ''' first one wins.
    ''' </summary>
    Private Shared Sub SetValueToClassMemberVariables(ByVal objInstance As Object, ByVal settings As List(Of OMDB.DTO.Settings))

        For Each prop As PropertyInfo In objInstance.GetType.GetProperties()
            Dim memberName As String = GetMemberVariableDescription(objInstance, prop.Name)
            Dim objValue As Object = settings.Where(Function(s) s.Type = memberName).Select(Function(s) s.Value).FirstOrDefault()

            If Not String.IsNullOrEmpty(CStr(objValue)) Then
                ' A value that cannot convert to the property type throws here and ends the loop.
                ' Properties later in GetProperties order then stay at their defaults, and that
                ' order is not fixed.
                prop.SetValue(objInstance, Convert.ChangeType(objValue, prop.PropertyType), Nothing)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns one key per public property, in GetProperties order, for the repository lookup.
    ''' </summary>
    Private Shared Function GetClassMemberVariables(ByVal objInstance As Object) As String()
        Dim classMembers As New List(Of String)
        Dim var As PropertyInfo

        For Each var In objInstance.GetType.GetProperties()
            classMembers.Add(GetMemberVariableDescription(objInstance, var.Name))
        Next

        Return classMembers.ToArray
    End Function

    ''' <summary>
    ''' The DescriptionAttribute text is the database key. It must stay unique within a class and
    ''' unchanged, or saved values stop loading. Errors are logged and return Nothing.
    ''' </summary>
    Private Shared Function GetMemberVariableDescription(ByVal objInstance As Object, ByVal variableName As String) As String
        Try

            Return CType(TypeDescriptor.GetProperties(objInstance)(variableName).Attributes(GetType(DescriptionAttribute)), DescriptionAttribute).Description
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

#End Region

End Class

''' <summary>
''' Voice chat settings. Each default applies until the database holds a non-empty value for that
''' key. Adding a public property adds a stored setting.
''' </summary>
Class VoiceChatOptions
#Region "Public properties"
    Private _soundsystem As String = "5"
    <System.ComponentModel.Description("soundsystem")> Public Property soundsystem() As String
        Get
            Return Me._soundsystem
        End Get
        Set(ByVal value As String)
            Me._soundsystem = value
        End Set
    End Property

    Private _inputdeviceid As String = String.Empty
    <System.ComponentModel.Description("inputdeviceid")> Public Property inputdeviceid() As String
        Get
            Return Me._inputdeviceid
        End Get
        Set(ByVal value As String)
            Me._inputdeviceid = value
        End Set
    End Property

    Private _inputdevicename As String = String.Empty
    <System.ComponentModel.Description("inputdevicename")> Public Property inputdevicename() As String
        Get
            Return Me._inputdevicename
        End Get
        Set(ByVal value As String)
            Me._inputdevicename = value
        End Set
    End Property

    Private _outputdevicename As String = String.Empty
    <System.ComponentModel.Description("outputdevicename")> Public Property outputdevicename() As String
        Get
            Return Me._outputdevicename
        End Get
        Set(ByVal value As String)
            Me._outputdevicename = value
        End Set
    End Property

    Private _outputdeviceid As String = String.Empty
    <System.ComponentModel.Description("outputdeviceid")> Public Property outputdeviceid() As String
        Get
            Return Me._outputdeviceid
        End Get
        Set(ByVal value As String)
            Me._outputdeviceid = value
        End Set
    End Property

    Private _voicerecord As Boolean = False
    <System.ComponentModel.Description("voicerecord")> Public Property voicerecord() As Boolean
        Get
            Return Me._voicerecord
        End Get
        Set(ByVal value As Boolean)
            Me._voicerecord = value
        End Set
    End Property

    Private _echocancel As Boolean = False
    <System.ComponentModel.Description("echocancel")> Public Property echocancel() As Boolean
        Get
            Return Me._echocancel
        End Get
        Set(ByVal value As Boolean)
            Me._echocancel = value
        End Set
    End Property

    Private _mastervolume As String = "6000"
    <System.ComponentModel.Description("mastervolume")> Public Property mastervolume() As String
        Get
            Return Me._mastervolume
        End Get
        Set(ByVal value As String)
            Me._mastervolume = value
        End Set
    End Property

    Private _voiceactivationlevel As String = "1"
    <System.ComponentModel.Description("voiceactivationlevel")> Public Property voiceactivationlevel() As String
        Get
            Return Me._voiceactivationlevel
        End Get
        Set(ByVal value As String)
            Me._voiceactivationlevel = value
        End Set
    End Property
#End Region
End Class

''' <summary>
''' Device settings saved through SetSuccessVoiceChatOptions. The keys are the lowercase Description
''' texts, not the mixed-case property names.
''' </summary>
Class VoiceChatSuccessDeviceOptions

#Region "Public properties"

    Private _successInputDeviceID As String = String.Empty
    <System.ComponentModel.Description("successinputdeviceid")> Public Property successInputDeviceID() As String
        Get
            Return Me._successInputDeviceID
        End Get
        Set(ByVal value As String)
            Me._successInputDeviceID = value
        End Set
    End Property

    Private _successInputDeviceName As String = String.Empty
    <System.ComponentModel.Description("successinputdevicename")> Public Property successInputDeviceName() As String
        Get
            Return Me._successInputDeviceName
        End Get
        Set(ByVal value As String)
            Me._successInputDeviceName = value
        End Set
    End Property

    Private _successOutputDeviceName As String = String.Empty
    <System.ComponentModel.Description("successoutputdevicename")> Public Property successOutputDeviceName() As String
        Get
            Return Me._successOutputDeviceName
        End Get
        Set(ByVal value As String)
            Me._successOutputDeviceName = value
        End Set
    End Property

    Private _successOutputDeviceID As String = String.Empty
    <System.ComponentModel.Description("successoutputdeviceid")> Public Property successOutputDeviceID() As String
        Get
            Return Me._successOutputDeviceID
        End Get
        Set(ByVal value As String)
            Me._successOutputDeviceID = value
        End Set
    End Property

    Private _successduplex As Boolean = False
    <System.ComponentModel.Description("successduplex")> Public Property successduplex() As Boolean
        Get
            Return Me._successduplex
        End Get
        Set(ByVal value As Boolean)
            Me._successduplex = value
        End Set
    End Property

#End Region
End Class

''' <summary>
''' Video chat settings. Keys and defaults follow the same rules as VoiceChatOptions.
''' </summary>
Class VideochatOptions

#Region "Public Properites"

    Private _camera As String = String.Empty
    <System.ComponentModel.Description("camera")> Public Property camera() As String
        Get
            Return Me._camera
        End Get
        Set(ByVal value As String)
            Me._camera = value
        End Set
    End Property

    Private _deviceid As String = String.Empty
    <System.ComponentModel.Description("deviceid")> Public Property deviceid() As String
        Get
            Return Me._deviceid
        End Get
        Set(ByVal value As String)
            Me._deviceid = value
        End Set
    End Property

    Private _captureformat As String = String.Empty
    <System.ComponentModel.Description("captureformat")> Public Property captureformat() As String
        Get
            Return Me._captureformat
        End Get
        Set(ByVal value As String)
            Me._captureformat = value
        End Set
    End Property

    Private _captureformatkey As String = String.Empty
    <System.ComponentModel.Description("captureformatkey")> Public Property captureformatkey() As String
        Get
            Return Me._captureformatkey
        End Get
        Set(ByVal value As String)
            Me._captureformatkey = value
        End Set
    End Property

    Private _codec As String = "codec"
    <System.ComponentModel.Description("codec")> Public Property codec() As String
        Get
            Return Me._codec
        End Get
        Set(ByVal value As String)
            Me._codec = value
        End Set
    End Property

    Private _quality As String = "20"
    <System.ComponentModel.Description("quality")> Public Property quality() As String
        Get
            Return Me._quality
        End Get
        Set(ByVal value As String)
            Me._quality = value
        End Set
    End Property

    Private _bitrate As String = "100"
    <System.ComponentModel.Description("bitrate")> Public Property bitrate() As String
        Get
            Return Me._bitrate
        End Get
        Set(ByVal value As String)
            Me._bitrate = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Remote desktop settings. Keys and defaults follow the same rules as VoiceChatOptions.
''' </summary>
Class RemoteDesktopOptions

#Region "Public properties"

    Private _colormode As String = "2"
    <System.ComponentModel.Description("colormode")> Public Property colormode() As String
        Get
            Return Me._colormode
        End Get
        Set(ByVal value As String)
            Me._colormode = value
        End Set
    End Property

    Private _sharecursor As Boolean = False
    <System.ComponentModel.Description("sharecursor")> Public Property sharecursor() As Boolean
        Get
            Return Me._sharecursor
        End Get
        Set(ByVal value As Boolean)
            Me._sharecursor = value
        End Set
    End Property

    Private _controldesktop As Boolean = False
    <System.ComponentModel.Description("controldesktop")> Public Property controldesktop() As Boolean
        Get
            Return Me._controldesktop
        End Get
        Set(ByVal value As Boolean)
            Me._controldesktop = value
        End Set
    End Property

    Private _updateinterval As String = "700"
    <System.ComponentModel.Description("updateinterval")> Public Property updateinterval() As String
        Get
            Return Me._updateinterval
        End Get
        Set(ByVal value As String)
            Me._updateinterval = value
        End Set
    End Property

#End Region


End Class
