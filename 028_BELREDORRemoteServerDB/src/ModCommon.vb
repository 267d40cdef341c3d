' Written from its callers (RDModule, RSChatModule, AddRemoteServer, FileTransfer, Func, TraceLog).
Imports BELREDOR.Plugin
Imports BELREDOR.RemoteServer.DB.SQLite

Public Module ModCommon
    Public PLUGIN_HOST As IPluginHost
    Public PLUGIN_SERVICE_HOST As IPluginServiceHost
    Public PLUGIN_ID As String
    Public DDB As RSDatabase
    Public TRACE As Boolean
    ''' <summary>This server's own key, as partner servers know it (setting "access_key").</summary>
    Public ACCESS_KEY As String

    ''' <summary>Opens the store and rs.cfg; the host calls it from RDModule.Init and RSChatModule.Init.</summary>
    Public Sub Init()
        ConfigOpt.Initialize(Config.GetConfigPath())
        If DDB Is Nothing Then DDB = New RSDatabase(Config.GetSQLitePath())
        ' This server's own name and key for partners, where rs.cfg names them, become the store's settings.
        For Each t In {RSSettingsType.IDENTIFICATION_NAME, RSSettingsType.ACCESS_KEY}
            If ConfigOpt.GetOption(t) <> "" Then Call New RSSettings().AddSetting(t, ConfigOpt.GetOption(t))
        Next
        ACCESS_KEY = New RSSettings().GetSettingValue(RSSettingsType.ACCESS_KEY)
    End Sub

    Public Function GetMyIdentificationName() As String
        Return New RSSettings().GetSettingValue(RSSettingsType.IDENTIFICATION_NAME)
    End Function

    Public Sub RaiseRefreshServer()
        RSEventHandlers.RaiseRefreshServer()
    End Sub

    Public Sub CollectClusterUsers()
        ClusterUsersHelper.CollectClusterUsers()
    End Sub

    Public Function CreateJID(user As Object, server As String, Optional resource As String = Nothing) As Jid
        Return New Jid(CStr(user), server, resource)
    End Function

    Public Function CreateJID(bare As String, resource As String) As Jid
        Dim j As New Jid(bare)
        Return New Jid(j.User, j.Server, resource)
    End Function

    Public Function UserID(j As Jid) As Long
        Dim id As Long
        If j IsNot Nothing Then Long.TryParse(j.User, id)
        Return id
    End Function

    ''' <summary>A group chat key without its resource part.</summary>
    Public Function ToBareKey(key As String) As String
        If String.IsNullOrEmpty(key) Then Return key
        Return Split(key, "/")(0)
    End Function

    ''' <summary>A file name without the key a kept file's stored name carries before "@D@" (&lt;sid&gt;@D@&lt;name&gt;, as TrimFileName keeps it).</summary>
    Public Function ExcludeFileKey(fileName As String) As String
        Dim i As Integer = fileName.IndexOf("@D@")
        Return If(i >= 0, fileName.Substring(i + 3), fileName)
    End Function

    Public Function HRSize(bytes As Long) As String
        Return Func.HRSize(bytes)
    End Function

    Public Function CBit(val As Boolean?) As Integer
        Return Func.CBit(val)
    End Function

    Public Function UTCFormatDate(d As Date) As String
        Return d.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Module
