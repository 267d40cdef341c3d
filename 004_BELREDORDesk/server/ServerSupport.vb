Imports System.IO

' The rest of what the Desk's server half calls but no file holds (written from ModCommon.2.vb, DisplayModule,
' the collections, Actions, DeskChatModule and the settings dialogs).

Namespace DB
    ''' <summary>The Desk's settings file and SQLite database, beside this assembly (as the other server plug-ins keep theirs).</summary>
    Public Class Config
        Public Shared Function GetSQLitePath() As String
            Return Path.Combine(Folder(), "desk.db3")
        End Function

        Public Shared Function GetConfigPath() As String
            Return Path.Combine(Folder(), "desk.cfg")
        End Function

        Friend Shared Function Folder() As String
            Return Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
        End Function
    End Class
End Namespace

''' <summary>The Desk's options ("Server", "AppToken", "WebServerURL" ...), kept as an XML DataSet file.</summary>
Public Class ConfigOpt
    Private Shared _options As DataTable
    Private Shared _file As String
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Initialize(configFile As String)
        SyncLock _lock
            _file = configFile
            Dim ds As New DataSet("ConfigOpt")
            If File.Exists(configFile) Then ds.ReadXml(configFile)
            If ds.Tables.Count = 0 Then
                ds.Tables.Add("ConfigValues")
                ds.Tables(0).Columns.Add("OptionName")
                ds.Tables(0).Columns.Add("OptionValue")
            End If
            _options = ds.Tables(0)
        End SyncLock
    End Sub

    Public Shared Sub Reload()
        Initialize(_file)
    End Sub

    Public Shared Sub Store()
        SyncLock _lock
            _options.DataSet.WriteXml(_file)
        End SyncLock
    End Sub

    Public Shared Function GetOption(name As String, Optional defaultValue As String = "") As String
        SyncLock _lock
            Dim row = _options.Select("OptionName = '" & name.Replace("'", "''") & "'").FirstOrDefault()
            Return If(row Is Nothing, defaultValue, CStr(row("OptionValue")))
        End SyncLock
    End Function

    Public Shared Sub SetOption(name As String, value As String)
        SyncLock _lock
            Dim row = _options.Select("OptionName = '" & name.Replace("'", "''") & "'").FirstOrDefault()
            If row Is Nothing Then _options.Rows.Add(name, value) Else row("OptionValue") = value
        End SyncLock
    End Sub
End Class

''' <summary>Signs the agents of ReconnectOperatorCollection in again, after a wait that grows while they stay out.</summary>
Public Class DeskConnectionTimer
    Private Shared _timer As Threading.Timer
    Private Shared _seconds As Integer = 5

    Public Shared Sub StartTimer()
        ResetIntervalValues()
    End Sub

    Public Shared Sub StopTimer()
        _timer?.Dispose()
        _timer = Nothing
    End Sub

    Public Shared Sub ResetIntervalValues()
        _seconds = 5
        StopTimer()
        _timer = New Threading.Timer(AddressOf Reconnect, Nothing, _seconds * 1000, Threading.Timeout.Infinite)
    End Sub

    Private Shared Sub Reconnect(state As Object)
        Try
            For Each r As ReconnectOperator In ReconnectOperatorCollection.GetUsers()
                ReconnectOperatorCollection.Remove(r.ServerUserId.ToString())
                Dim chat As New DeskChatModule()
                chat.Connect(PLUGIN_SERVICE_HOST.GetCompanyID(), r.ServerUserId, Nothing)
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        If ReconnectOperatorCollection.GetUsers().Length > 0 Then
            _seconds = Math.Min(_seconds * 2, 300)
            _timer?.Change(_seconds * 1000, Threading.Timeout.Infinite)
        End If
    End Sub
End Class

''' <summary>Runs a task once after its number of seconds (Actions: previous messages, invites, delayed sends).</summary>
Public Class ToDoIntervalTask
    Private Shared ReadOnly _tasks As New Dictionary(Of String, Threading.Timer)

    Public Shared Sub Add(key As String, task As IntervalTaskArgDelegate, seconds As Int16, args As String())
        SyncLock _tasks
            If _tasks.ContainsKey(key) Then _tasks(key).Dispose()
            _tasks(key) = New Threading.Timer(Sub()
                                                  SyncLock _tasks
                                                      If _tasks.ContainsKey(key) Then _tasks(key).Dispose() : _tasks.Remove(key)
                                                  End SyncLock
                                                  Try
                                                      task(args)
                                                  Catch ex As Exception
                                                      DebugLog.Write(ex)
                                                  End Try
                                              End Sub, Nothing, seconds * 1000, Threading.Timeout.Infinite)
        End SyncLock
    End Sub
End Class

''' <summary>LogData as TraceLog and WinClientSocket call it (on the agent side it is 008's Func.LogData).</summary>
Public Module ServerLog
    Public Sub LogData(ex As Exception)
        DebugLog.Write(ex)
    End Sub

    Public Sub LogData(s As String, fileName As String)
        Try
            File.AppendAllText(Path.Combine(DB.Config.Folder(), fileName), String.Format("{0} {1}{2}", Now, s, vbCrLf))
        Catch
        End Try
    End Sub

    ''' <summary>The operator passwords' one-argument form (026's modSettingEnc takes the key; 028's copy has these
    ''' overloads with the same placeholder key).</summary>
    Public Function EncryptStr(s As String) As String
        Return modSettingEnc.EncryptStr(s, "ENCRYPTION_KEY_PLACEHOLDER")
    End Function

    Public Function DecryptStr(s As String) As String
        Return modSettingEnc.DecryptStr(s, "ENCRYPTION_KEY_PLACEHOLDER")
    End Function
End Module

''' <summary>The rest of ModCommon (ModCommon.2.vb) that the server half calls: the settings dialogs' address helpers,
''' and the 020 IPluginServiceHost forms of the chat calls.</summary>
Partial Module ModCommon
    ''' <summary>The serverID of the 020 contract's chat calls: this server (the Desk has no partner servers).</summary>
    Public Const SERVER_ID As Long = 0

    ''' <summary>"host:8088" gives "host".</summary>
    Public Function ServerIP(s As String) As String
        Return If(String.IsNullOrEmpty(s), "", s.Split(":"c)(0))
    End Function

    ''' <summary>"host:8088" gives "8088"; no port gives "".</summary>
    Public Function ServerPort(s As String) As String
        Dim parts = If(s, "").Split(":"c)
        Return If(parts.Length > 1, parts(1), "")
    End Function

    ''' <summary>"https://host:8443/x" gives "8443" and protocol "https"; no port gives "".</summary>
    Public Function WebServerPort(url As String, ByRef protocol As String) As String
        Dim u As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, u) Then Return ""
        protocol = u.Scheme
        Return If(u.IsDefaultPort, "", u.Port.ToString())
    End Function

    ''' <summary>Has every client fetch the plug-in list again (IPluginHost names no such member; late bound, as 014, 016 and 023 call it).</summary>
    Public Sub UpdatePluginToAll()
        If PLUGIN_HOST IsNot Nothing Then CObj(PLUGIN_HOST).UpdatePluginToAll(PLUGIN_ID)
    End Sub

    ''' <summary>The ID of a message's chunks (Actions.OperatorMsgToVisitor): 028's server-side Func.</summary>
    Public Function GetUniqueAlphaNumericID() As String
        Return BELREDOR.RemoteServer.DB.Func.GetUniqueAlphaNumericID()
    End Function

    ''' <summary>A text for SendGroupChatMessage (the older contract's SendMessage(pluginID, key, msg[, time, isNotification])):
    ''' the time goes as the "dt" attribute the server reads; a notification is a headline.</summary>
    Public Function ChatMessage(msg As String, Optional time As Date = Nothing, Optional isNotification As Boolean = False) As Packet.protocol.client.Message
        Dim m As New Packet.protocol.client.Message(Nothing, If(isNotification, Packet.protocol.client.MessageType.headline, Packet.protocol.client.MessageType.groupchat), msg)
        If time <> Nothing Then m.SetAttribute("dt", Packet.util.Time.ISO_8601Date(time.ToUniversalTime()))
        Return m
    End Function

    ''' <summary>The visitor is typing (the older contract's SendTypingMessage).</summary>
    Public Function TypingMessage() As Packet.protocol.client.Message
        Return New Packet.protocol.client.Message() With {.Type = Packet.protocol.client.MessageType.groupchat, .Chatstate = Packet.protocol.Extensions.chatstates.Chatstate.composing}
    End Function
End Module
