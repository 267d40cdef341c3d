Imports System.Net
Imports Newtonsoft.Json
Imports System.Text
Imports System.IO
Imports System.Configuration

Namespace BELREDOR.Plugin
''' <summary>
''' Shared helpers that fetch the online plugin list, read installed plugin versions from ini files
''' beside the executable and compare the two.
''' </summary>
Public Class OnlinePluginVersion

    ''' <summary>
    ''' Any network or JSON failure is shown in a message box, logged, and leaves the function
    ''' returning Nothing, so callers must check for Nothing before passing the result to
    ''' IsApacheLatestVersion or IsMySQLLatestVersion.
    ''' </summary>
    Public Shared Function GetPluginVersions(ByVal companyName As String, ByVal lsKey As String) As PluginVersionResponse
        Try
            Dim text As String = ToBase64String(String.Format("oum=plugin&company={0}&licensekey={1}", companyName, lsKey))
            Dim replace As String = String.Format("https://www.product.example?q={0}", text)
            ' The address actually requested comes from the OutputUpdatePluginUri app setting, or
            ' the module default when that setting is missing or empty.
            replace = System.Configuration.ConfigurationManager.AppSettings("OutputUpdatePluginUri")
            If String.IsNullOrEmpty(replace) Then
                replace = OUTPUT_MESSENGER_PLUGIN_UPDATE_URI
            End If
            Dim response As String = OnlinePluginVersion.GetWebResponse(replace)
            Dim obj As PluginVersionResponse
            OnlinePluginVersion.ToClassObject(Of PluginVersionResponse)(response)
            obj = OnlinePluginVersion.ToClassObject(Of PluginVersionResponse)(response)
            Return obj
        Catch ex As Exception
            MsgBox(ex.Message)
            DebugLog.Write("GetPluginVersions", ex)
        End Try
    End Function

    Public Shared Function IsApacheLatestVersion(ByVal pluginVersions As PluginVersionResponse, ByRef onlineVersion As Version, ByRef downloadPath As String) As Boolean
        Try
            ' Matches the first entry whose PluginName is exactly "Output Apache"; with no match
            ' the function returns False and leaves both ByRef arguments as they were.
            Dim pluginDetail As PluginResponse = pluginVersions.Plugins.Where(Function(p) p.PluginName = "Output Apache").FirstOrDefault

            If pluginDetail IsNot Nothing Then
                Dim apacheVersion As Version = OnlinePluginVersion.GetApacheVersion()
                ' A malformed version string makes the Version constructor throw, which the Catch
                ' turns into False; downloadPath is set only after the version parses.
                onlineVersion = New Version(pluginDetail.PluginDetails.Version)
                downloadPath = pluginDetail.PluginDetails.DownloadPath
                Dim mySqlpath As String = String.Empty
                Return IsLatestVersion(onlineVersion, apacheVersion)
            End If
        Catch ex As Exception
            DebugLog.Write("IsApacheLatestVersion", ex)
        End Try
    End Function
    ''' <summary>
    ''' Same steps as IsApacheLatestVersion, but for the "Output MySQL" entry and the
    ''' OutputMysql.ini file.
    ''' </summary>
    Public Shared Function IsMySQLLatestVersion(ByVal pluginVersions As PluginVersionResponse, ByRef onlineVersion As Version, ByRef downloadPath As String) As Boolean
        Try
            Dim pluginDetail As PluginResponse = pluginVersions.Plugins.Where(Function(p) p.PluginName = "Output MySQL").FirstOrDefault

            If pluginDetail IsNot Nothing Then
                Dim mysqlVersion As Version = OnlinePluginVersion.GetMySQLVersion()
                onlineVersion = New Version(pluginDetail.PluginDetails.Version)
                downloadPath = pluginDetail.PluginDetails.DownloadPath
                Dim mySqlpath As String = String.Empty
                Return IsLatestVersion(onlineVersion, mysqlVersion)
            End If
        Catch ex As Exception
            DebugLog.Write("IsApacheLatestVersion", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when newVersion is strictly greater. Parts compare as numbers, so 1.10.0
    ''' against 1.9.0 gives True, and equal versions give False. A missing part counts lower, so
    ''' 1.2.0 beats 1.2. A Nothing curVersion, which the ini readers return on failure, compares
    ''' lower and gives True, while a Nothing newVersion throws and ends as False.
    ''' </summary>
    Public Shared Function IsLatestVersion(ByVal newVersion As Version, ByVal curVersion As Version) As Boolean
        Try
            If newVersion.CompareTo(curVersion) > 0 Then
                Return True
            End If

            Return False
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Private Shared Function GetWebResponse(ByVal url As String) As String
        ' The local time is appended as a t query value so each request's address differs from the
        ' last. Nothing here catches errors; they reach the caller's Catch.
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(String.Format("{0}?t={1}", url, Now.ToLocalTime().ToString())), HttpWebRequest)
        request.Method = "GET"
        Dim responseBody As String = String.Empty
        Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim responseStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(responseStream)
            responseBody = sr.ReadToEnd()
            sr.Close()
            responseStream.Close()
        End Using
        Return responseBody
    End Function

    ''' <summary>
    ''' Returns Nothing on any ini or parse failure; IsLatestVersion then treats the online version
    ''' as newer.
    ''' </summary>
    Private Shared Function GetApacheVersion() As Version
        Try
            Dim versionIni As IniFile = New IniFile(Path.Combine(OnlinePluginVersion.GetRootPath(), "OutputApache.ini"))
            Dim versionText As String = versionIni.Read("Version", "SETTINGS", "1.0.0")
            Return New Version(versionText)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    Private Shared Function GetMySQLVersion() As Version
        Try
            Dim versionIni As IniFile = New IniFile(Path.Combine(OnlinePluginVersion.GetRootPath(), "OutputMysql.ini"))
            Dim versionText As String = versionIni.Read("Version", "SETTINGS", "1.0.0")
            Return New Version(versionText)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses Json.NET deserialization; any parse error propagates to the caller.
    ''' </summary>
    Private Shared Function ToClassObject(Of T)(ByVal s As String) As T
        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function

    Public Shared Function StringToBytes(ByVal s As String) As Byte()
        Return Encoding.UTF8.GetBytes(s)
    End Function

    ''' <summary>
    ''' Converts to UTF-8 bytes, then Base64, so "ab" gives bytes 61 62 and then "YWI=".
    ''' </summary>
    Private Shared Function ToBase64String(ByVal val As String) As String
        Return Convert.ToBase64String(OnlinePluginVersion.StringToBytes(val))
    End Function

    ''' <summary>
    ''' Returns the Plugins\Output folder beside the running executable, where both version ini
    ''' files are read.
    ''' </summary>
    Public Shared Function GetRootPath() As String
        Return Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Plugins\Output")
    End Function
End Class
End Namespace
