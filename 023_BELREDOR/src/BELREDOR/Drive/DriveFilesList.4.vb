Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports BELREDOR.Common
Imports BELREDOR.Common.Commands
Imports BELREDOR.File
Imports BELREDOR.File.Util
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.User
Imports Newtonsoft.Json

Namespace BELREDOR.Drive
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List
#Region "Feilds"
#End Region

#Region "Data Base Methods"
    ''' <summary>
    ''' Both values are saved in a single SaveSettings call, as the "DriveMode" and "DriveKey" rows.
    ''' A failure is only logged, so the caller gets no sign that nothing was stored.
    ''' </summary>
    Private Sub SaveModeAndKeySettings(mode As String, key As String)
        Try
            Dim objLst As New List(Of OMDB.DTO.Settings)

            objLst.Add(New OMDB.DTO.Settings With {.Type = "DriveMode", .Value = mode})
            objLst.Add(New OMDB.DTO.Settings With {.Type = "DriveKey", .Value = key})

            ModCommon.OMDB.SaveSettings(objLst)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Thread Safe Methods"
    Private Sub OnThreadMessageReceived(msg As client.Message)
        Try
            ' BeginInvoke needs a window handle, so a message that arrives before the handle
            ' exists or after it is destroyed is dropped.
            If Not Created Then Return
            ' The handler is queued without waiting, so the network thread is not held up while
            ' the page is updated.
            BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(msg)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThreadIQReceived(iq As IQ)
        Try
            If Not Created Then Return
            ' A download's offer comes before 018 accepts it (FileTransfer.Init): taken at once, its worker joins the
            ' transfer before a short file can have ended it.
            Dim received As New MethodInvoker(Sub() OnIQReceived(iq))
            If iq.HasAttribute("downloadfile") Then Invoke(received) Else BeginInvoke(received)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThreadUpdateModifiedFile(fileKey As String, fileLength As String)
        Try
            If Not Created Then Return
            ' The key and the length are captured by the lambda, and the page is changed only on
            ' the UI thread.
            BeginInvoke(New MethodInvoker(Sub() OnUpdateModifiedFile(fileKey, fileLength)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnDownloadFileToLocal(filePath As String)
        Try
            If Not Created Then Return
            ' The path is captured and RequestDownloadFileToLocal runs later on the UI thread.
            BeginInvoke(New MethodInvoker(Sub() RequestDownloadFileToLocal(filePath)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Process Response"
    Private Sub OnUpdateModifiedFile(fileKey As String, fileLength As String)
        Try
            ' The row with fileKey is rewritten with the current local time and the new length.
            ' The length is passed as text, just as it was received.
            webDrive.Document.InvokeScript("overwritefile", New String() {fileKey, ToShortDateTimeFormat(Now), fileLength})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnMessageReceived(msg As client.Message)
        ' If the message has no "cmd" attribute, cmd keeps the enum's default value of zero and is
        ' still matched by the Select Case.
        Dim cmd As CAD
        Try
            If msg.HasAttribute("cmd") Then
                ' The attribute is parsed as an integer. A non-numeric value throws, and the whole
                ' message is then only logged.
                cmd = CType(CInt(msg.GetAttribute("cmd")), CAD)
            End If

            Select Case cmd
                Case CAD.drive_files_list, CAD.drive_file_folder_list
                    ProcessDriveFiles(msg)
                Case CAD.drive_file_delete
                    ProcessDeleteDriveFile(msg, cmd)
                Case CAD.filealreadyexists
                    ProcessFileAlreadyExists(msg, cmd)
                ' Raw code 67 is treated as a file-exists reply only when the message carries
                ' "drivefile". Otherwise it does nothing here.
                Case 67
                    If msg.HasAttribute("drivefile") Then ProcessFileAlreadyExists(msg, cmd)
                Case CAD.drive_file_versions_list
                    ProcessDriveFileVersions(msg)
                Case CAD.drive_file_latest_version_key
                    ProcessDriveFileVersionKey(msg)
                Case CAD.drive_trash_files
                    ProcessDriveTrashFiles(msg)
                Case Else
                    ' Any other command is acted on only when it asks for a menu to be selected
                    ' automatically.
                    If msg.HasAttribute("selectmenu") Then ProcessSelectMenuAutomatically(msg)
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnIQReceived(iq As IQ)
        Try
            ' Only download offers for drive files go any further.
            If iq.HasAttribute("downloadfile") AndAlso iq.HasAttribute("drivefile") Then
                If iq.HasAttribute("exargs") Then
                    ' exargs is a "||"-separated list. If its first item is "obo", the handler
                    ' returns without starting a worker.
                    Dim cmd = Split(iq.GetAttribute("exargs"), "||")
                    If (cmd(0) = "obo") Then
                        Return
                    End If
                End If

                Dim hash = iq.GetAttribute("hash")
                Dim orghash = iq.GetAttribute("orghash")
                ' filekey keeps the original hash, because orghash may be replaced next. The task
                ' lookup below always uses the original id.
                Dim filekey = orghash
                If (_isVersionFiles) Then
                    ' In version view, the page's active file id replaces orghash, so the row
                    ' check, the j key and the version key all refer to the parent file.
                    orghash = CStr(webDrive.Document.InvokeScript("getactivefileid"))
                End If
                ' A page with no engine (Mono) has no document to ask: the download goes on without its row.
                If webDrive.Document Is Nothing OrElse webDrive.Document.InvokeScript("isfileexists", {orghash}) = "1" Then
                    Dim j = GetUserAndRoomJKey(orghash)
                    Dim versionKey = CStr(webDrive.Document?.InvokeScript("getversionkey", {orghash}))

                    ' No worker is created unless a FileTransfer is registered under this transfer
                    ' hash.
                    If FileForms.ContainsKey(hash) Then
                        Dim ft = CType(FileForms(hash), FileTransfer)

                        ' In version view, the download is saved under the parent file's id
                        ' instead of the version's id.
                        If _isVersionFiles Then ft.SetSaveHash(orghash)

                        Dim taskKey = "DRIVEFILEDOWNLOAD_" + filekey
                        ' The task is added by ProcessDriveFileVersionKey under the same prefix.
                        ' It is removed here, so one reply starts at most one worker.
                        Dim task = ToDoTask.GetTask(taskKey)

                        Dim action = String.Empty
                        Dim isObo = False
                        If (task IsNot Nothing) Then
                            ToDoTask.Remove(taskKey)
                            action = task.Arg1

                            If (Not String.IsNullOrEmpty(task.Arg2)) Then
                                ' Only the exact text "1" sets isObo. For example, "0" or "true"
                                ' both leave it False.
                                isObo = task.Arg2.Equals("1")
                            End If
                        End If
                        ' If there was no task, the worker gets an empty action and isObo set to
                        ' False.
                        Dim fw = New FileWorker(Me, ft, versionKey, j, action, isObo)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessDriveFiles(msg As client.Message)
        Try
            Dim str As New StringBuilder
            Dim objResp As New DriveFilesResponse
            Dim lastFileKey = String.Empty
            Dim messageId = msg.GetAttribute("mid")

            ' While a manual selection is pending, listings from any other sender are ignored. A
            ' matching listing clears the selection below.
            If Not String.IsNullOrEmpty(_manualSelectKey) AndAlso _manualSelectKey <> msg.From.Bare Then Return

            Dim requestId As Long
            If msg.HasAttribute("rsid") Then
                ' rsid is optional. If it is missing or not a number, requestId stays 0.
                Long.TryParse(msg.GetAttribute("rsid"), requestId)
            End If

            _manualSelectKey = String.Empty

            ' A reply without "mid" is a first page, so the list is cleared. A reply with "mid" is
            ' a load-more page and is appended.
            If String.IsNullOrEmpty(messageId) Then webDrive.Document.InvokeScript("clearfiles")
            objResp = JsonConvert.DeserializeObject(Of DriveFilesResponse)(msg.Body)
            Dim count As Short = 0

            For Each drivefile As DriveFile In objResp.DriveFiles
                count += 1
                Dim html = GetDriveFileHtml(drivefile, lastFileKey, count, requestId)
                ' The existence check reads lastFileKey after GetDriveFileHtml has run. Rows the
                ' page already holds are skipped, so overlapping pages do not add duplicates.
                If webDrive.Document.InvokeScript("isfileexists", {lastFileKey}) <> "1" Then str.Append(html)
            Next

            If str.Length > 0 Then
                ' The paging cursor comes from the last file in the reply, even when that file's
                ' row was skipped.
                _lastMessageID = objResp.DriveFiles(objResp.DriveFiles.Count - 1).FileKey
                _lastMessageDate = objResp.DriveFiles(objResp.DriveFiles.Count - 1).ModifiedDate
                webDrive.Document.InvokeScript("appendfiles", {str.ToString()})
            End If

            ' A full page means more rows may exist. For example, with _noOfRows at 20, a reply of
            ' 20 files shows "load more" and a reply of 12 hides it.
            webDrive.Document.InvokeScript("showloadmore", {CStr(Func.CBit(objResp.DriveFiles.Count() >= _noOfRows))})
            webDrive.Document.InvokeScript("toggleloading", {"0"})
            webDrive.Document.InvokeScript("setbreadcrumbhtml", {GetBreadCrumbHtml()})

            If (_isMoveFile) Then
                ' The move button is disabled (0) while the user is browsing the folder that
                ' already holds the file being moved.
                webDrive.Document.InvokeScript("enablemovebutton", {IIf(_subFolderOfMoveFile = _subFolder, 0, 1).ToString(), ModCommon.ChangeLanguageForText("There are no folders to move")})
            End If

            If IsSearchFiles() Then
                ' This status is sent for every search reply, whether or not any files came back.
                webDrive.Document.InvokeScript("updatestatus", {ModCommon.ChangeLanguageForText("No Result Found")})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessDeleteDriveFile(msg As client.Message, cmd As CAD)
        Try
            ' An error reply goes through the file-exists handler, with the delete command passed
            ' on.
            If msg.HasAttribute("err") Then
                ProcessFileAlreadyExists(msg, cmd)
                Return
            Else
                ' A folder delete from trash is handled by the file branch.
                If msg.HasAttribute("folder") AndAlso Not msg.HasAttribute("trash") Then
                    webDrive.Document.InvokeScript("removedrivefolder", {msg.Body})
                Else
                    Dim fileKey = msg.Body
                    ' The name is read before the row is removed, because the page can no longer
                    ' supply it afterwards.
                    Dim fileName = CStr(webDrive.Document.InvokeScript("getfileanme", {fileKey}))

                    webDrive.Document.InvokeScript("removedrivefile", {fileKey})

                    ' The cached copy is named "<key>_<name>". For example, key k1 and name a.txt
                    ' give k1_a.txt inside the temp drive folder.
                    Dim tempFile = Path.Combine(APP_TEMP_DRIVE_PATH, String.Format("{0}_{1}", fileKey, fileName))
                    If IsInsideFolder(APP_TEMP_DRIVE_PATH, tempFile) AndAlso System.IO.File.Exists(tempFile) Then System.IO.File.Delete(tempFile)

                    ' The local record is removed last, after the page and the cache.
                    ModCommon.OMDB.DeleteDriveFile(fileKey)
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessDriveFileVersions(msg As client.Message)
        Try
            ' The body is a list of entries separated by "||". Each entry has the form
            ' "path<<date<<modifiedBy<<size", and empty entries are skipped.
            Dim fileList = Split(msg.Body, "||") ' To get total no of version

            Dim fileName = msg.GetAttribute("fname")

            Dim fileKey = msg.GetAttribute("hash")

            Dim str As New StringBuilder
            Dim lastFileKey = String.Empty
            Dim html = String.Empty
            Dim version As Short = 0
            Dim fileRoomKey As String = String.Empty
            Dim userId As Short

            ' Only non-empty entries are counted, so the version labels match the number of rows
            ' actually built.
            Dim noOfVersion As Short = fileList.Count(Function(v) Not String.IsNullOrEmpty(v))
            ' A sender whose bare address contains "conference" is treated as a room. Any other
            ' sender is treated as a user.
            If msg.From.Bare.Contains("conference") Then
                fileRoomKey = msg.From.Bare
            Else
                ' The user part is converted to Short. A non-numeric value throws, and the reply
                ' is only logged.
                userId = msg.From.User
            End If

            For Each fileVersion As String In fileList

                If Not String.IsNullOrEmpty(fileVersion) Then
                    version += 1
                    Dim vFileInfo = Split(fileVersion, "<<")

                    If vFileInfo.Length > 1 Then
                        Dim vFileName = Path.GetFileName(vFileInfo(0))
                        Dim file As DriveFile = New DriveFile
                        ' Labels count down while keys count up. With 3 entries, the first becomes
                        ' "Version 3" with key <hash>_1, and the last becomes "Version 1" with key
                        ' <hash>_3.
                        file.FileName = String.Format("Version {0} - {1}", noOfVersion - version + 1, fileName)
                        file.FileKey = String.Format("{0}_{1}", fileKey, version)
                        file.UserID = userId
                        file.RoomKey = fileRoomKey
                        ' A user id greater than 0 picks the user folder. Otherwise the room key
                        ' is used, followed by the file key and the version's file name.
                        file.FilePath = Path.Combine(IIf((userId > 0), userId, fileRoomKey), fileKey, vFileName)
                        file.ModifiedDate = ConvertDateString(vFileInfo(1))
                        file.ModifiedBy = If(vFileInfo.Length > 2, vFileInfo(2), String.Empty)
                        ' The size is optional, and a missing or unparseable size leaves FileSize
                        ' at 0.
                        If vFileInfo.Length > 3 AndAlso Not String.IsNullOrEmpty(vFileInfo(3)) Then Long.TryParse(vFileInfo(3), file.FileSize)
                        html = GetDriveFileHtml(file, lastFileKey, 0, 0)
                        str.Append(html)
                    End If

                End If
            Next

            If str.Length > 0 Then
                webDrive.Document.InvokeScript("appendfiles", {str.ToString()})
            End If

            webDrive.Document.InvokeScript("toggleloading", {"0"})
            ' A version list is not a folder, so the breadcrumb is cleared.
            webDrive.Document.InvokeScript("setbreadcrumbhtml", {""})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessDriveTrashFiles(msg As client.Message)
        Try
            Dim lastFileKey = String.Empty
            Dim objDriveResponse As New DriveFilesResponse
            Dim str As New StringBuilder
            Dim fileRoomKey As String = String.Empty
            Dim userId As Short

            ' yearmonth is kept as the cursor for the next trash page.
            _lastYearMonth = msg.GetAttribute("yearmonth")

            If msg.From.Bare.Contains("conference") Then
                fileRoomKey = msg.From.Bare
            Else
                userId = msg.From.User
            End If

            objDriveResponse = JsonConvert.DeserializeObject(Of DriveFilesResponse)(msg.Body)

            For Each drivefile As DriveFile In objDriveResponse.DriveFiles
                ' Trash entries are stamped with the sender as owner, so the path built for each
                ' row has its owner.
                drivefile.UserID = userId
                drivefile.RoomKey = fileRoomKey

                Dim html = GetDriveFileHtml(drivefile, lastFileKey, 0, 0)
                str.Append(html)
            Next

            If str.Length > 0 Then
                ' The last file's key becomes the cursor for the next page.
                _lastMessageID = objDriveResponse.DriveFiles(objDriveResponse.DriveFiles.Count - 1).FileKey
                webDrive.Document.InvokeScript("appendfiles", {str.ToString()})
            End If

            webDrive.Document.InvokeScript("showloadmore", {CStr(Func.CBit(objDriveResponse.DriveFiles.Count() >= _noOfRows))})
            webDrive.Document.InvokeScript("toggleloading", {"0"})
            webDrive.Document.InvokeScript("setbreadcrumbhtml", {""})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessDriveFileVersionKey(msg As client.Message)
        Try
            Dim fileName = msg.GetAttribute("fname")
            Dim oldKey = msg.GetAttribute("vkey")
            Dim newKey = msg.Body
            Dim msgId = msg.Id
            Dim updateOnly = msg.HasAttribute("updateonly")
            Dim role = msg.GetAttribute("role")
            Dim download = msg.GetAttribute("download")
            ' A changed key means a new version exists. Unless the reply is updateonly, the stale
            ' cached copy "<id>_<name>" is deleted before the page and the database are updated.
            If oldKey <> newKey Then
                If Not updateOnly Then
                    Dim tempFile = Path.Combine(APP_TEMP_DRIVE_PATH, String.Format("{0}_{1}", msg.Id, Path.GetFileName(fileName)))
                    If IsInsideFolder(APP_TEMP_DRIVE_PATH, tempFile) AndAlso System.IO.File.Exists(tempFile) Then System.IO.File.Delete(tempFile)
                End If
                ' The null-conditional call lets this work on a page that has no document.
                webDrive.Document?.InvokeScript("setversionkey", {msgId, newKey})
                'Update in database online new key 
                ModCommon.OMDB.UpdateDriveFileVersionKey(msgId, newKey, role)
            Else
                ' When the key is unchanged, only the role is stored, and only when both the key
                ' and the role are present.
                If Not String.IsNullOrEmpty(oldKey) AndAlso Not String.IsNullOrEmpty(role) Then
                    ModCommon.OMDB.UpdateDriveFileRole(msgId, role)
                End If
            End If

            ' An updateonly reply refreshes the key and does not start a download.
            If updateOnly Then Return


            Dim taskKey = "DRIVEFILEDOWNLOAD_" + msgId
            ' The role and the download flag wait here until OnIQReceived reads them under the
            ' same prefix.
            ToDoTask.Add(taskKey, role, download, Nothing)

            Dim requestId As Long
            If msg.HasAttribute("rsid") Then
                Long.TryParse(msg.GetAttribute("rsid"), requestId)
            End If

            RequestDownloadFile(fileName, "", "", requestId)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both paths are resolved to full form before they are compared. An empty base folder is
    ''' treated as the current directory.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseFolder As String, candidate As String) As Boolean
        Dim root = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        ' A trailing separator is added so that a sibling folder such as "drive2" cannot match the
        ' root "drive" by prefix.
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
        Dim full = Path.GetFullPath(candidate)
        ' The comparison ignores case. GetFullPath throws on invalid characters, and the caller's
        ' Try block then logs the error.
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

End Class
End Namespace
