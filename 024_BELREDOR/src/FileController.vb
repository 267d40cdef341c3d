Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports System.Net.Http.Headers
Imports System.IO
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.CALTANIA

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class FileController
    Inherits System.Web.Http.ApiController


    Public Property ApplicationData
    Public Property CreationCollisionOption

    <AllowAnonymous>
    <HttpPost>
    Public Function UploadFile() As HttpResponseMessage
        ' The relative "Temp" folder is where MultipartFormDataStreamProvider writes each uploaded
        ' part under a generated name; the Finally block later deletes those files.
        Dim uploadPath As String = "Temp"
        Dim erorr As String = String.Empty
        Dim streamProvider As MultipartFormDataStreamProvider = Nothing
        Try



            streamProvider = New MultipartFormDataStreamProvider(uploadPath)
            ' Wait() blocks until every part has been written to disk, so the FormData and
            ' FileData loops below see the complete request.
            Request.Content.ReadAsMultipartAsync(streamProvider).Wait()
            Dim userID As Long
            Dim accessToken As String = String.Empty
            Dim room As Boolean
            Dim roomKey As String = String.Empty
            Dim roomID As Long

            ' Every value of every key is visited in order, so when a field repeats, the last
            ' value wins. UserID stays 0 when it does not parse, and unknown keys are ignored.
            For Each key As String In streamProvider.FormData.AllKeys
                For Each val As String In streamProvider.FormData.GetValues(key)
                    Select Case key
                        Case "UserID"
                            Long.TryParse(val, userID)
                        Case "ToKey"
                            roomKey = val
                        Case "AccessToken"
                            accessToken = val
                        Case "ChatRoom"
                            room = val.Equals("1")
                    End Select
                Next
            Next

            ' IsValidToken reports a failure only through erorr. An empty erorr is the sole gate
            ' for sending anything.
            WebAPIHelper.IsValidToken(accessToken, erorr)
            If String.IsNullOrEmpty(erorr) Then
                ' The fifth element of the decrypted token is passed on as the message type for
                ' every file in this request.
                Dim messageType As String = WebAPIHelper.DecryptAccessToken(accessToken)(4)
                Dim toKey As String = String.Empty
                ' A ToKey containing "conference." or "groupfile." is passed through as a key and
                ' roomID stays 0. Any other value is read as a numeric room ID, and toKey stays
                ' empty; a non-numeric value also leaves roomID at 0.
                If roomKey.Contains("conference.") OrElse roomKey.Contains("groupfile.") Then
                    toKey = roomKey
                Else
                    Long.TryParse(roomKey, roomID)
                End If

                For Each file As MultipartFileData In streamProvider.FileData
                    ' The saved upload is sent under the name the client gave it, from a folder of its own.
                    Dim sendPath As String = file.LocalFileName
                    ' Quotes are trimmed and backslashes become slashes before GetFileName, so
                    ' only the last segment survives. For example, "C:\docs\report.pdf" or
                    ' "../report.pdf" both give "report.pdf".
                    Dim givenName As String = Path.GetFileName(If(file.Headers.ContentDisposition.FileName, String.Empty).Trim(""""c).Replace("\"c, "/"c))
                    If Not String.IsNullOrEmpty(givenName) Then
                        ' Each file gets its own folder named after its temp file plus "_". Two
                        ' uploads with the same client name therefore cannot overwrite each other.
                        sendPath = Path.Combine(file.LocalFileName & "_", givenName)
                        CreateDir(Path.GetDirectoryName(sendPath))
                        System.IO.File.Move(file.LocalFileName, sendPath)
                    End If
                    ' The same erorr variable goes to every send, so the final response carries
                    ' whatever the last call left in it.
                    APIActions.SendFileToUserOrRoom(userID, sendPath, roomID, toKey, messageType, True, "", erorr, "")
                    'Delete File
                    DeleteFile(sendPath)
                Next
            End If

        Catch ex As Exception
            ' Any exception becomes the response message instead of propagating, so the caller
            ' always receives a WebApiResponse.
            erorr = ex.Message
        Finally
            ' The cleanup runs whether sending succeeded or threw. Failures are swallowed so that
            ' one stuck file does not stop removal of the others.
            If streamProvider IsNot Nothing Then
                For Each tempFile As MultipartFileData In streamProvider.FileData
                    Try
                        If File.Exists(tempFile.LocalFileName) Then File.Delete(tempFile.LocalFileName)
                        ' This removes the per-file "_" folder that a renamed upload was moved
                        ' into.
                        DeleteDir(tempFile.LocalFileName & "_")
                    Catch
                    End Try
                Next
            End If
        End Try

        Dim webapiResponse As New WebApiResponse()
        If Not String.IsNullOrEmpty(erorr) Then webapiResponse.message = erorr
        Return WebAPIHelper.ResponseResult(webapiResponse)
    End Function

    Private Function GetTrimFileName(ByVal filename As String, Optional postAppend As String = "") As String

        Try
            ' Only stems longer than 50 characters change. For example, a 70-character stem with
            ' postAppend "2" and ".txt" becomes its first 50 characters, then "(2)", then ".txt".
            If Path.GetFileNameWithoutExtension(filename).Length > 50 Then
                If Not String.IsNullOrEmpty(postAppend) Then postAppend = String.Format("({0})", postAppend)
                filename = String.Format("{0}{1}{2}", Left(Path.GetFileNameWithoutExtension(filename), 50), postAppend, Path.GetExtension(filename))
            End If
        Catch ex As Exception
            ' On an exception the error is appended through AppendFile and the name is returned as
            ' it was at that point.
            AppendFile(ex)
        End Try

        Return filename
    End Function

    <HttpGet>
    Public Function Process(ByVal accessToken As String, ByVal type As String, ByVal userID As Long, ByVal key As String, ByVal messageID As String, ByVal fileName As String, ByVal fileDate As String) As HttpResponseMessage
        Dim response As New WebApiResponse
        Dim buffer As String = String.Empty
        Dim err As String = String.Empty
        Dim output As HttpResponseMessage
        Try
            If String.IsNullOrEmpty(accessToken) Then err = "AccessToken is required!"
            ' pl is filled from the token even when err is already set. An empty token therefore
            ' still returns "AccessToken is required!" unless decrypting throws first.
            Dim pl() As String = WebAPIHelper.DecryptAccessToken(accessToken)
            If pl.Length < 5 Then err = "Invalid AccessToken!"

            If String.IsNullOrEmpty(err) Then
                ' The type is matched case-insensitively. FILECALENDAR and FILE return the
                ' plugin's HttpResponseMessage directly, while the existence checks only set a
                ' message and fall through to the common response at the end.
                Select Case type.ToUpper
                    Case "CALENDARFILEEXISTS"
                        If Not CBool(CheckCalendarFileExists(accessToken, type, userID, key, messageID, fileName, fileDate)) Then response.message = "File does not exists!"
                    Case "FILEEXISTS"
                        If Not PluginAction.CheckFileExists(userID, key, messageID, fileName, fileDate) Then response.message = "File does not exists!"
                    Case "FILECALENDAR"
                        Dim isCalendar As Boolean = CBool(CheckCalendarFileExists(accessToken, type, userID, key, messageID, fileName, fileDate))
                        output = PluginAction.SendCalendarFile(userID, key, messageID, fileName, fileDate, isCalendar)
                        Return output
                    Case "FILE"
                        output = PluginAction.SendFile(userID, key, messageID, fileName, fileDate)
                        Return output
                    Case Else

                End Select
            Else
                response.message = err
                Exit Try
            End If

            If Not String.IsNullOrEmpty(buffer) Then
                output = WebAPIHelper.ResponseResult(WebAPIHelper.DeserializeStringToObject(buffer))
                Return output
            End If

        Catch ex As Exception
            response.message = ex.Message
        End Try

        ' An empty message means success, so the client receives a WebApiSuccessResponse rather
        ' than an empty WebApiResponse.
        If String.IsNullOrEmpty(response.message) Then
            output = WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        Else
            output = WebAPIHelper.ResponseResult(response)
        End If

        Return output
    End Function

    ''' <summary>
    ''' The lookup tries up to three names in turn. First it tries the name as given. Next it tries
    ''' the stem cut to 50 characters plus the extension. Finally it tries the first 60 characters
    ''' of that name, then "...", then the extension, which only happens when the cut name is still
    ''' over 60 characters (for example, a 50-character stem with a 12-character extension gives
    ''' 62). An exception falls through without a Return, yielding Nothing, which CBool in Process
    ''' reads as False.
    ''' </summary>
    Public Function CheckCalendarFileExists(ByVal accessToken As String, ByVal type As String, ByVal userID As Long, ByVal key As String, ByVal messageID As String, ByVal fileNamee As String, ByVal fileDate As String)
        Try
            Dim roomKey = key
            Dim filename = fileNamee
            ' The folder is resolved against the process's current directory, not the web
            ' application's root.
            Dim dir = System.IO.Path.Combine(System.Environment.CurrentDirectory, "CalendarFiles")
            Dim exists = CalendarFileExistsInDirectory(dir, roomKey, filename)
            If Not exists Then
                If System.IO.Path.GetFileNameWithoutExtension(filename).Length > 50 Then
                    filename = String.Format("{0}{1}", Left(System.IO.Path.GetFileNameWithoutExtension(filename), 50), System.IO.Path.GetExtension(filename))
                    exists = CalendarFileExistsInDirectory(dir, roomKey, filename)
                    If Not exists Then
                        If filename.Length > 60 Then
                            filename = String.Format("{0}...{1}", Left(filename, 60), System.IO.Path.GetExtension(filename))
                            exists = CalendarFileExistsInDirectory(dir, roomKey, filename)
                        End If
                    End If
                End If
            End If
            Return exists
        Catch ex As Exception

        End Try
    End Function

    Private Shared Function CalendarFileExistsInDirectory(ByVal dir As String, ByVal roomKey As String, ByVal filename As String) As Boolean
        ' The trailing separator keeps a sibling such as "CalendarFiles2" from passing the prefix
        ' test meant for "CalendarFiles".
        Dim baseDir As String = System.IO.Path.GetFullPath(dir).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(dir, roomKey, filename))
        ' Any roomKey or filename that resolves outside the base folder, for example one
        ' containing "..", is reported as not existing. The comparison ignores case.
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return False
        Return System.IO.File.Exists(fullPath)
    End Function

    <HttpGet>
    Public Function GetFile(ByVal accesstoken As String, ByVal roomKey As String, ByVal createdDate As String, ByVal hash As String, ByVal fileName As String) As HttpResponseMessage
        Dim response As New WebApiResponse
        Dim err As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(accesstoken) Then
                Dim api As DTO.API = gLS.GetAPIByKey(accesstoken)
                If api IsNot Nothing Then
                    ' Permissions are stored as a comma-separated list, with empty entries dropped
                    ' before matching. Only a key whose list holds the chat-room log permission
                    ' may download.
                    If api.Permissions.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries).Contains(DTO.APIPermissionType.GetChatRoomLogMessage) Then
                        Dim fileNameDowl As String = String.Empty
                        ' fileNameDowl starts empty and is read afterwards as the path on disk to
                        ' return.
                        If SSActions.CheckDownloadFileExists(gCOMPANYID, roomKey, ConvertDateString(createdDate), hash, fileName, String.Empty, fileNameDowl) Then
                            ' The whole file is read into memory before streaming, so large files
                            ' are held entirely in the server's memory for the request.
                            Dim bytes As Byte() = File.ReadAllBytes(fileNameDowl)
                            Dim stream As New MemoryStream(bytes)
                            Dim message = Request.CreateResponse(HttpStatusCode.OK)
                            message.Content = New StreamContent(stream)
                            message.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment")
                            ' Only the last segment of the requested name is offered to the client
                            ' as the download name.
                            message.Content.Headers.ContentDisposition.FileName = Path.GetFileName(fileName)
                            message.Content.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
                            Return message
                        Else 'Exists
                            err = "File does not exists."
                        End If
                    Else 'Have permission
                        err = "No permissoin to access."
                    End If
                Else
                    err = "Invalid indentity or client machine."
                End If
            Else
                err = "Invalid token."
            End If
        Catch ex As Exception
            err = ex.Message
        End Try
        If Not String.IsNullOrEmpty(err) Then
            response.message = err
        End If
        ' Every failure branch ends here, with the reason placed in the message of a
        ' WebApiResponse.
        Return WebAPIHelper.ResponseResult(response)
    End Function
End Class
