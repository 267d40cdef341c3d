Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip

Namespace BELREDOR.Plugin
''' <summary>
''' Downloads a file in the background to a Temp folder under ProgramData and, unless it is an .exe,
''' unzips it into a subfolder of Plugins\Output beside the executable. DownloadAndExtractFile
''' stores the destination paths and the two caller arguments in fields, then the WebClient handlers
''' pass on progress percentages and, on completion, extract and raise DownloadCompleted with the
''' resulting path and those arguments. Because the state lives in instance fields, starting another
''' download on the same instance before the first completes overwrites them.
''' </summary>
Public Class DownloadHelper
    Private _rootPath As String
    Private _destPath As String
    Private _subFolder As String
    Private _arg1 As String
    Private _arg2 As String
    Public Event DownloadProgress(progress As Integer)
    Public Event DownloadCompleted(dHelper As DownloadHelper, downloadedPath As String, arg1 As String, arg2 As String)

    Public Sub DownloadAndExtractFile(downloadPath As String, Optional subFolder As String = "", Optional queryString As String = "", Optional arg1 As String = "", Optional arg2 As String = "")
        Dim exeDirPath = Path.GetDirectoryName(Application.ExecutablePath)
        Dim commonAppData = KnownFolders.GetPath(KnownFolder.ProgramData)
        Dim pluginsPath = Path.Combine(exeDirPath, "Plugins\Output")
        Dim url = downloadPath
        Dim downloadFolderPath = Path.Combine(Path.Combine(commonAppData, "Output Messenger Server"), "Temp")
        If Not Directory.Exists(downloadFolderPath) Then
            Directory.CreateDirectory(downloadFolderPath)
        End If
        ' The temp file name comes from the last segment of the URL before the query string is
        ' added, and any leftover file with that name is deleted first.
        Dim destinationFilePath = Path.Combine(downloadFolderPath, Path.GetFileName(url))
        If File.Exists(destinationFilePath) Then File.Delete(destinationFilePath)

        _rootPath = pluginsPath
        _destPath = destinationFilePath
        _subFolder = subFolder
        _arg1 = arg1
        _arg2 = arg2

        Dim webClient As New WebClient
        AddHandler webClient.DownloadProgressChanged, AddressOf OnDownloadProgressChanged
        AddHandler webClient.DownloadFileCompleted, AddressOf OnAsyncCompleted
        ' The query string is appended as given, so "a.zip" with "?v=2" requests "a.zip?v=2". The
        ' call returns at once, and results arrive through the two handlers.
        webClient.DownloadFileAsync(New Uri($"{url}{queryString}"), destinationFilePath)
    End Sub

    Private Sub OnDownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        Console.WriteLine(e.ProgressPercentage)
        RaiseEvent DownloadProgress(e.ProgressPercentage)
    End Sub

    Private Sub OnAsyncCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Console.WriteLine("Completed")
        Dim finalPath = String.Empty
        ' A cancelled or failed download still raises DownloadCompleted, but with an empty path.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            RaiseEvent DownloadCompleted(Me, finalPath, _arg1, _arg2)
            Return
        End If
        ' The extension check is an exact, case-sensitive match. When the file is missing, the
        ' path falls back to the downloaded file.
        If Path.GetExtension(_destPath) <> ".exe" AndAlso
            File.Exists(_destPath) Then
            finalPath = Path.Combine(_rootPath, _subFolder)
            If Not Directory.Exists(finalPath) Then
                Directory.CreateDirectory(finalPath)
            End If
            Dim fz = New FastZip()
            ' The arguments overwrite existing files, apply no confirmation or filters, and
            ' restore entry timestamps. The zip itself is left in Temp.
            fz.ExtractZip(_destPath, finalPath, FastZip.Overwrite.Always,
                          Nothing, String.Empty, String.Empty, True)
        Else
            finalPath = _destPath
        End If
        RaiseEvent DownloadCompleted(Me, finalPath, _arg1, _arg2)
    End Sub
End Class
End Namespace
