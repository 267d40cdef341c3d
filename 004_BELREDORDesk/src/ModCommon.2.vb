Imports System.IO
Imports BELREDOR.Plugin
Imports BELREDOR.Desk.DB.SQLite

''' <summary>
''' Process-wide state shared by the whole plugin; every value here is global, not per connection.
''' </summary>
Module ModCommon
    Public PLUGIN_HOST As IPluginHost

    Public PLUGIN_SERVICE_HOST As IPluginServiceHost

    Public DDB As DeskDatabase

    Public PLUGIN_ID As String

    Public TRACE As Boolean = False

    Public APPEAR_OFFLINE As Boolean = False

    ''' <summary>
    ''' Fallback server; AssignServerIp replaces the host only when it is non-empty and the port
    ''' only when it is above zero.
    ''' </summary>
    Public SERVER_IP As String = "cp.chatservice.example"
    Public SERVER_PORT As Long = 8088
    Public DEFAULT_SERVER_IPS() As String = New String() {"cp.chatservice.example", "code.chatservice.example"}

    Public Const SERVER_BUFFER_SEND_SIZE As Integer = 1024
    Public Const SERVER_BUFFER_REC_SIZE As Integer = 1024
    Public Const JSON_SEP As String = "}"
    Public APPEAR_OFFLINE_MINUTES As Int16 = 5
    Public Const DEFAULT_SERVER_IP_PORT As String = "cp.chatservice.example:8088"

    ''' <summary>
    ''' Order matters: defaults are written before the config is read, so on first run "Server" is
    ''' present when AssignServerIp reads it.
    ''' </summary>
    Public Sub Init()
        Try

            ConfigOpt.Initialize(BELREDOR.Desk.DB.Config.GetConfigPath())

            AddDefaultSettings()
            ReadConfig()

            ' Only a first start (or a start after Close) empties the lists: a plug-in reload keeps the signed-in agents.
            If DDB Is Nothing Then
                OperatorCollection.Init()
                VisitorCollection.Init()
                ReconnectOperatorCollection.Init()
            End If

            OpenDBConnection()

            ReadSettings()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes only when the config file does not exist yet; an existing file is left untouched even
    ''' if it lacks these keys.
    ''' </summary>
    Private Sub AddDefaultSettings()
        Try
            If Not File.Exists(BELREDOR.Desk.DB.Config.GetConfigPath()) Then
                ConfigOpt.SetOption("Server", DEFAULT_SERVER_IP_PORT)
                ConfigOpt.SetOption("FileUploadURL", "http://cp.chatservice.example/attachment/upload")

                ConfigOpt.Store()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ReadConfig()
        Try
            ' TryParse sets TRACE to False on a missing or non-boolean value, so tracing is on
            ' only for an explicit true.
            Boolean.TryParse(ConfigOpt.GetOption("Trace", Boolean.FalseString), TRACE)
            AssignServerIp()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ReadSettings()
        Try
            Dim D_SETS As DeskSettings = New DeskSettings()
            APPEAR_OFFLINE = D_SETS.GetSettingValue("appear_offline", False)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub AssignServerIp()
        Try
            Dim DCI_P As String
            Dim IP_P As String()
            Dim IP As String = String.Empty
            Dim Port As Long

            ' Re-reads the file so a later call picks up a changed Server option.
            ConfigOpt.Reload()

            DCI_P = ConfigOpt.GetOption("Server", "")

            If Not String.IsNullOrEmpty(DCI_P) Then

                ' "cp.chatservice.example:8088" gives host and 8088; "host" alone or "host:abc"
                ' leaves Port at 0, so the current port is kept.
                IP_P = DCI_P.Split(":"c)
                IP = IP_P(0)

                If IP_P.Length > 1 Then
                    Long.TryParse(IP_P(1), Port)
                End If
            End If

            If Not String.IsNullOrEmpty(IP) Then
                SERVER_IP = IP
            End If
            If Port > 0 Then
                SERVER_PORT = Port
            End If

            TraceLog.Write(String.Format("Server: {0}, {1}", SERVER_IP, SERVER_PORT))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub OpenDBConnection()

        Try

            DDB = New DeskDatabase(BELREDOR.Desk.DB.Config.GetSQLitePath())

        Catch ex As Exception
            ' Failure is shown to the user instead of logged; DDB keeps its previous value.
            MsgBox("OpenDBConnection: " & ex.Message, MsgBoxStyle.Critical, "Server Manager")
        End Try

    End Sub

    Public Function ToJsonByte(Of T)(ByVal obj As T) As Byte()
        Return Func.StringToBytes(Newtonsoft.Json.JsonConvert.SerializeObject(obj))
    End Function

    Public Function ToClassObject(Of T)(ByVal b As Byte()) As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(Func.BytesToString(b))
    End Function

    Public Function ToClassObject(Of T)(ByVal s As String) As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(s)
    End Function

    ''' <summary>
    ''' Part before the first "/", e.g. "user@host/res" gives "user@host"; null or empty gives "".
    ''' </summary>
    Public Function ToBareKey(ByVal s As String) As String
        Dim BareKey As String

        If String.IsNullOrEmpty(s) Then
            BareKey = ""
        Else
            BareKey = s.Split("/"c)(0)
        End If

        Return BareKey
    End Function

    ''' <summary>
    ''' Second "/" segment only, e.g. "a/b/c" gives "b"; no slash gives "".
    ''' </summary>
    Public Function ToResource(ByVal s As String) As String
        Dim Resource As String
        Dim sArr() As String

        If String.IsNullOrEmpty(s) Then
            Resource = ""
        Else
            sArr = s.Split("/"c)
            If sArr.Length > 1 Then
                Resource = sArr(1)
            Else
                Resource = ""
            End If
        End If

        Return Resource
    End Function

    ''' <summary>
    ''' Strips every occurrence of userID and every underscore, e.g. "abc_42" with "abc" gives "42";
    ''' userID must be non-empty when s is, since String.Replace rejects an empty search value.
    ''' </summary>
    Public Function ToUserID(ByVal s As String, ByVal userID As String) As String
        Dim User As String

        If String.IsNullOrEmpty(s) Then
            User = ""
        Else
            User = s.Replace(userID, "").Replace("_", "")
        End If

        Return User
    End Function

    Public Function GetVal(ByVal s As Object, ByVal k As String) As Object
        Return GetVal(s, k, "")
    End Function

    ''' <summary>
    ''' Late-bound: s must be indexable by k and entries must expose "value". A null value is
    ''' overwritten with d inside s, so the default is written back.
    ''' </summary>
    Public Function GetVal(ByVal s As Object, ByVal k As String, ByVal d As Object) As Object
        Dim v As Object

        If s Is Nothing OrElse s(k) Is Nothing Then
            v = d
        Else
            If s(k).value Is Nothing Then
                s(k).value = d
            End If
            v = s(k).value
        End If

        Return v
    End Function

    ''' <summary>
    ''' Returns the entry itself, not its value; Nothing when s or the key is missing.
    ''' </summary>
    Public Function GetVals(ByVal s As Object, ByVal k As String) As Object
        Dim v As Object = Nothing

        If s Is Nothing OrElse s(k) Is Nothing Then
            v = Nothing
        Else
            v = s(k)
        End If

        Return v
    End Function

    ''' <summary>
    ''' Never adds entries; a missing key leaves s unchanged.
    ''' </summary>
    Public Sub SetVal(ByVal s As Object, ByVal k As String, ByVal d As Object)
        If Not s Is Nothing AndAlso Not s(k) Is Nothing Then
            s(k).value = d
        End If
    End Sub

End Module
