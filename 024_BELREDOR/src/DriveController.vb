Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA
Imports System.Web.Http.Description
Imports System.Net.Http
Imports System.Net
Imports BELREDOR.CALTANIA.DTO
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

<Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class DriveController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Download file by ID (is used by Call Direct Link action by Workspace only)
    ''' </summary>
    <System.Web.Http.HttpGet()>
    Public Function GetFileByID(id As String) As HttpResponseMessage
        ' An empty token skips token validation, so access depends only on the permission check in
        ' GetFile.
        Return GetFile(id, "")
    End Function

    ''' <summary>
    ''' Download file (is used by Windows/Mac/Linux OS only)
    ''' </summary>
    <System.Web.Http.HttpGet()>
    Public Function GetFile(fp As String, Optional accessToken As String = "") As HttpResponseMessage

        Dim response As WebApiResponse = New WebApiResponse()
        Dim err As String = String.Empty

        ' True by default: validation runs only when a token is supplied.
        Dim tokenValid As Boolean = True
        Dim df As BELREDOR.CALTANIA.DTO.DriveFiles = Nothing
        Dim u As String = String.Empty

        Try

            If Not String.IsNullOrEmpty(accessToken) Then
                tokenValid = WebAPIHelper.IsValidToken(accessToken, err)
            End If
            If tokenValid Then
                ' fp is passed through Func.Base64String before the lookup, and the download file
                ' name is taken from this converted value.
                fp = Func.Base64String(fp)
                df = DriveFileActions.GetDriveFile(fp, u, False)
                If df Is Nothing Then
                    err = "File does not exists"
                Else
                    ' Access is denied when the file has a RoomKey and no token was given.
                    ' Otherwise it is allowed when UserID <= 0, and for any other owner it is
                    ' denied unless IsSharedAll. For example, with no RoomKey, UserID 5 and
                    ' IsSharedAll False, chkrk is True and the permission message is returned.
                    Dim chkrk As Nullable(Of Boolean) = If(Not String.IsNullOrEmpty(df.RoomKey) AndAlso String.IsNullOrEmpty(accessToken), True, If(df.UserID <= 0, False, (Not df.IsSharedAll)))
                    If chkrk = True Then
                        err = DriveFileActions.PermissionMessage
                    End If
                End If

            End If
            If String.IsNullOrEmpty(err) Then
                Dim fpath As String = df.FilePath
                Dim p As String = String.Empty
                ' Resolves the physical path into p and may set err itself; that message is kept
                ' when p is missing.
                DriveFileActions.CheckDriveFileExists(fpath, p, err)
                Dim fn As String = IO.Path.GetFileName(fp)
                If Not String.IsNullOrEmpty(p) AndAlso System.IO.File.Exists(p) Then
                    ' The whole file is loaded into memory before it is streamed back.
                    Dim data() As Byte = System.IO.File.ReadAllBytes(p)
                    Dim ms As New MemoryStream(data)
                    Dim result As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.OK)
                    result.Content = New StreamContent(ms)
                    ' The attachment disposition with an octet-stream type makes clients download
                    ' the file rather than render it.
                    result.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                    result.Content.Headers.ContentDisposition.FileName = fn
                    result.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
                    Return result
                Else
                    If String.IsNullOrEmpty(err) Then
                        err = "File does not exists"
                    End If
                End If
            End If
        Catch ex As Exception
            err = ex.Message
        End Try
        If Not String.IsNullOrEmpty(err) Then
            response.message = err
        End If

        ' Every failure path ends here with a WebApiResponse whose message holds the error.
        Return WebAPIHelper.ResponseResult(response)


    End Function

End Class
