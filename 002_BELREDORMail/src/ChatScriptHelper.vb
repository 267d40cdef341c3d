Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

'Provides script the following facilities within the chatcontrol
<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ChatScriptHelper
    Private _addmail As Object

    Public Sub New(ByVal cMaster As BELREDOR.Plugin.Details)
        _addmail = cMaster
    End Sub

    ''' <summary>
    ''' Launches url with the system's default handler only if it parses as an absolute URI with an
    ''' http, https or mailto scheme; otherwise it returns silently.
    ''' </summary>
    Public Sub OpenURL(url As String)
        Dim parsed As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, parsed) Then
            Return
        End If
        If parsed.Scheme <> Uri.UriSchemeHttp AndAlso parsed.Scheme <> Uri.UriSchemeHttps AndAlso parsed.Scheme <> Uri.UriSchemeMailto Then
            Return
        End If
        System.Diagnostics.Process.Start(parsed.AbsoluteUri)
    End Sub

    Public Sub OpenPath(url As String)
        Try
            ' The page's links hand over a file URI ("file:///C:/a/b.txt"); the checks below take a local path.
            url = Common.UNCHelper.GetUNCPath(Common.Func.ConvertFileUriToLocalPath(url))
            ' A folder opens in Explorer, and a file opens in its folder with the file selected. A
            ' path that matches neither does nothing, and any exception is logged rather than
            ' rethrown.
            If Directory.Exists(url) Then
                Process.Start("explorer.exe", url)
            ElseIf IO.File.Exists(url) Then
                Process.Start("explorer.exe", "/select, " + url)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OpenFile(filename As String, Optional showFolder As Boolean = False)
        ' This decoding runs outside the Try, so an exception thrown here reaches the caller.
        Dim decoded_filename As String = Common.Func.ConvertFileUriToLocalPath(filename)
        Try
            If IO.File.Exists(decoded_filename) Then
                If showFolder = True Then
                    Process.Start("explorer.exe", "/select, " + decoded_filename)
                Else
                    ' Without showFolder, the file opens in its associated application.
                    Process.Start(decoded_filename)
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole text of RECENTEMOJIPATH, or "" when the file is missing or reading fails;
    ''' read failures are logged.
    ''' </summary>
    Public Function getStorge() As String
        Try
            If IO.File.Exists(RECENTEMOJIPATH) = True Then
                Using streamReader As StreamReader = New StreamReader(RECENTEMOJIPATH)
                    Return streamReader.ReadToEnd()
                End Using
            End If
            Return ""
        Catch ex As Exception
            Common.Func.LogData(ex)
            Return ""
        End Try
    End Function

    Public Sub setStorge(str As String)
        ' Replaces the file's contents, so the next getStorge returns exactly str. Write errors
        ' are not caught here.
        IO.File.WriteAllText(RECENTEMOJIPATH, str)
    End Sub
End Class
