Namespace My
    ''' <summary>What the client keeps between runs: where and as whom it signed in, the announcement choices, spell check
    ''' and the plug-ins' settings (the Desk's ticket server).</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1")>
        Public Property ServerAddress As String
            Get
                Return CStr(Me("ServerAddress"))
            End Get
            Set(value As String)
                Me("ServerAddress") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("14120")>
        Public Property ServerPort As Integer
            Get
                Return CInt(Me("ServerPort"))
            End Get
            Set(value As Integer)
                Me("ServerPort") = value
            End Set
        End Property

        ''' <summary>The server's Web API port (ListenWebAPIServerPort), for the plug-ins' HTTP calls.</summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("14126")>
        Public Property WebPort As Integer
            Get
                Return CInt(Me("WebPort"))
            End Get
            Set(value As Integer)
                Me("WebPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property UserName As String
            Get
                Return CStr(Me("UserName"))
            End Get
            Set(value As String)
                Me("UserName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property AutoPlayAnnouncement As Boolean
            Get
                Return CBool(Me("AutoPlayAnnouncement"))
            End Get
            Set(value As Boolean)
                Me("AutoPlayAnnouncement") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property GroupAnnouncement As Boolean
            Get
                Return CBool(Me("GroupAnnouncement"))
            End Get
            Set(value As Boolean)
                Me("GroupAnnouncement") = value
            End Set
        End Property

        ''' <summary>The call server of video calls (006 over the TeamTalk stand-in), "host:port" on 127.0.0.1; the first
        ''' program that finds none there starts it.</summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1:10333")>
        Public Property CallServer As String
            Get
                Return CStr(Me("CallServer"))
            End Get
            Set(value As String)
                Me("CallServer") = value
            End Set
        End Property

        ''' <summary>The Desk's ticket server and its options string (DeskModule Init/Enabled arg1 and arg2): stubs/DeskServer on 127.0.0.1.</summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1:8089")>
        Public Property DeskServer As String
            Get
                Return CStr(Me("DeskServer"))
            End Get
            Set(value As String)
                Me("DeskServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0||0||http://127.0.0.1:8234||||")>
        Public Property DeskOptions As String
            Get
                Return CStr(Me("DeskOptions"))
            End Get
            Set(value As String)
                Me("DeskOptions") = value
            End Set
        End Property

        ''' <summary>Spell check while writing (mail compose), on by default.</summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property SpellCheck As Boolean
            Get
                Return CBool(Me("SpellCheck"))
            End Get
            Set(value As Boolean)
                Me("SpellCheck") = value
            End Set
        End Property

        ' Mono saves a text setting not assigned during the run as empty: mark each dirty so its real value is written.
        Protected Overrides Sub OnSettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs)
            For Each p As System.Configuration.SettingsProperty In Me.Properties
                Me(p.Name) = Me(p.Name)
            Next
            MyBase.OnSettingsSaving(sender, e)
        End Sub
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
