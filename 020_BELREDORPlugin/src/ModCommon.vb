Imports System.IO
Imports System.ServiceProcess

Namespace BELREDOR.Plugin
Public Module ModCommon
    ''' <summary>
    ''' Three members in declaration order, so their underlying values are 0, 1 and 2, matching the
    ''' three rows of VCREDIST.
    ''' </summary>
    Enum VCVersion
        VC2008
        VC2010
        VC2012
    End Enum

    ''' <summary>
    ''' These members also take the values 0 to 2, matching the three entries in each VCREDIST row:
    ''' a download link, a braced product code and installer arguments, in that order.
    ''' </summary>
    Enum VCVersionDetails
        URL
        ProductCode
        Arguments
    End Enum

    ''' <summary>
    ''' These are public fields rather than constants, so any code can change these port defaults at
    ''' run time.
    ''' </summary>
    Public WEB_API_PORT As Long = 14125
    Public WALL_PORT As Long = 14126

    Public OUTPUT_MESSENGER_APACHE_URI As String = "http://files.vendor.example/files/OutputPlugins/OutputMessengerApache.zip"
    Public OUTPUT_MESSENGER_MYSQL_URI As String = "http://files.vendor.example/files/OutputPlugins/OutputMessengerMysql.zip"
    ''' <summary>
    ''' GetPluginVersions falls back to this address when the OutputUpdatePluginUri app setting is
    ''' missing or empty.
    ''' </summary>
    Public OUTPUT_MESSENGER_PLUGIN_UPDATE_URI As String = "http://files.vendor.example/files/OutputPlugins/output.html"
    Public APPLE_CERTIFICATE_URI As String = "http://files.vendor.example/files/AppleCertificate/appleclient.p12"
    Public APPLE_VOICE_CERTIFICATE_URI As String = "http://files.vendor.example/files/AppleCertificate/appleclient_v.p12"

    ''' <summary>
    ''' Row order follows VCVersion and column order follows VCVersionDetails. The rows differ in
    ''' their arguments: q alone, then q with norestart, then passive with norestart.
    ''' </summary>
    Public VCREDIST As String(,) = New String(,) {
                                                   {"http://download.microsoft.com/download/9/7/7/977B481A-7BA6-4E30-AC40-ED51EB2028F2/vcredist_x86.exe", _
                                                    "{1F1C2DFC-2D24-3E06-BCB8-725134ADF989}", _
                                                    "/q"},
                                                   {"http://download.microsoft.com/download/5/B/C/5BC5DBB3-652D-4DCE-B14A-475AB85EEF6E/vcredist_x86.exe", _
                                                    "{196BB40D-1578-3D01-B289-BEFC77A11A1E}", _
                                                    "/q /norestart"},
                                                   {"http://download.microsoft.com/download/1/6/B/16B06F60-3B20-4FF2-B699-5E9B7962F9AE/VSU_4/vcredist_x86.exe", _
                                                    "{BD95A8CD-1D9F-35AD-981A-3E7925026EBB}", _
                                                    "/passive /norestart"}
                                                 }

    ''' <summary>
    ''' On any failure the error is logged and the function falls off its end, so the caller gets
    ''' Nothing rather than an exception.
    ''' </summary>
    Public Function ReadFile(ByVal file As String) As String
        Try
            Return IO.File.ReadAllText(file)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the whole file, creating it if needed; failures are only logged, so the caller
    ''' cannot tell whether the write happened.
    ''' </summary>
    Public Sub WriteFile(ByVal file As String, ByVal content As String)
        Try
            IO.File.WriteAllText(file, content)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>Writes a MySQL option file with the password (\ and " escaped), which the MySQL tools read when named by
    ''' --defaults-extra-file, so no shell reads the password.</summary>
    Public Sub WriteMySqlOptionFile(ByVal file As String, ByVal password As String)
        ' Backslashes are doubled before quotes are escaped; in the other order the backslash
        ' added before each quote would be doubled as well. For a"b\c the written line is
        ' password="a\"b\\c".
        WriteFile(file, "[client]" & vbCrLf & "password=""" & password.Replace("\", "\\").Replace("""", "\""") & """" & vbCrLf)
    End Sub

    ''' <summary>
    ''' AppendText creates a missing file, and WriteLine adds a line break after the content, so
    ''' each call appends exactly one line.
    ''' </summary>
    Public Sub AppendFile(ByVal file As String, ByVal content As String)
        Try
            Using sw As StreamWriter = IO.File.AppendText(file)
                sw.WriteLine(content)
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Null and empty both come back as an empty string; otherwise every backslash becomes a
    ''' forward slash, so C:\a\b turns into C:/a/b.
    ''' </summary>
    Public Function ConvertPath(ByVal path As String) As String
        Try
            If String.IsNullOrEmpty(path) Then
                path = String.Empty
            Else
                path = path.Replace("\", "/")
            End If

            Return path
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the same OutputApache.ini under Plugins\Output that OnlinePluginVersion.GetRootPath
    ''' points to.
    ''' </summary>
    Public Function GetApachePort() As Long
        Try
            Dim apacheIni As New IniFile(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Plugins\Output\OutputApache.ini"))
            Dim apachePort As Long
            ' If the value is empty or not a whole number, TryParse leaves apachePort at 0, and an
            ' exception also ends with 0, so callers should read 0 as no port known.
            Long.TryParse(apacheIni.Read("WebPort", "SETTINGS", ""), apachePort)
            Return apachePort
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
End Module
End Namespace
