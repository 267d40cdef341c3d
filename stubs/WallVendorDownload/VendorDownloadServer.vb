' Stand-in for the vendor's download server (the OutputMessengerApache.zip, OutputMessengerMysql.zip and
' OutputMessengerWall.zip that 016's DownloadModule fetches through 020's DownloadHelper). It answers
' http://127.0.0.1:<port>/<name>.zip with a zip of the folder packages/<name> beside this assembly; those folders
' hold small stand-ins of the packages' files (each says what it stands in for).
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip

Public Class VendorDownloadServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener

    Public Sub New(port As Integer)
        _listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        _listener.Start()
        _listener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Private Sub OnRequest(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = _listener.EndGetContext(ar)
            _listener.BeginGetContext(AddressOf OnRequest, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim folder = Path.Combine(Path.GetDirectoryName(GetType(VendorDownloadServer).Assembly.Location), "packages", Path.GetFileNameWithoutExtension(ctx.Request.Url.AbsolutePath))
        If Directory.Exists(folder) Then
            Dim zipFile = Path.GetTempFileName()
            Call New FastZip().CreateZip(zipFile, folder, True, Nothing)
            Dim data = File.ReadAllBytes(zipFile)
            File.Delete(zipFile)
            ctx.Response.ContentLength64 = data.Length
            ctx.Response.OutputStream.Write(data, 0, data.Length)
        Else
            ctx.Response.StatusCode = 404
        End If
        ctx.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
