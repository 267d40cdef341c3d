' Exposes drive actions as COM-visible methods that take plain strings, so page script can control
' the file list and the upload notification. An instance wraps either a DriveFilesList or a
' DriveFileNotification, depending on which constructor is used, and the other field stays
' Nothing. Most methods forward to the list, to Actions or to ModCommon. Others build a data-type
' drive Message addressed to a room or to the current user and send it through UserServices. Every
' member except DebugPrint catches and logs its own exceptions, so callers never receive an error.
Imports System.Security.Permissions

Namespace BELREDOR.Drive
''' <summary>
''' The FullTrust demand requires full trust from every caller up the stack, and ComVisible(True)
''' exposes the public members to COM clients.
''' </summary>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust"), _
    System.Runtime.InteropServices.ComVisible(True)> _
Public NotInheritable Class DriveFileScriptHelper

    ''' <summary>
    ''' Set only by the list constructor and read by the list-driven methods.
    ''' </summary>
    Private _fileList As DriveFilesList
    ''' <summary>
    ''' Set only by the notification constructor and used only by CloseMe, UploadFile and
    ''' AdjustHeight.
    ''' </summary>
    Private _fileNotification As DriveFileNotification


    Public Sub New(ByVal fList As DriveFilesList)
        _fileList = fList
    End Sub

    Public Sub New(ByVal fNotification As DriveFileNotification)
        _fileNotification = fNotification
    End Sub

    Public Sub LoadMoreFiles()
        Try
            ' Move mode is checked first, so a list with both the move and trash flags set loads
            ' move targets; with neither flag set, the regular listing is fetched.
            If _fileList.IsMoveFile Then
                _fileList.GetDriveFilesForMoveFromServer()
            ElseIf _fileList.IsTrashFiles Then
                _fileList.GetDriveTrashFilesFromServer()
            Else
                _fileList.GetDriveFilesFromServer()
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeRoom(ByVal mode As String, ByVal key As String)
        Try
            _fileList.ChangeRoom(mode, key)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SearchFile(ByVal searchVal As String, ByVal type As String)
        Try
            _fileList.SearchFile(searchVal, type)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SearchFileWithoutType(ByVal searchVal As String)
        Try
            _fileList.SearchFile(searchVal, "")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SelectSearchMessage(type As String, svalue As String)
        Try
            _fileList.SelectSearchMessage(type, svalue)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ClearSearchMessage()
        Try
            _fileList.ClearSearchMessage()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SearchMessage(searchVal As String)
        Try
            _fileList.CreateAndAssignSearchMenu(searchVal)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RefreshFile()
        Try
            _fileList.RefreshFile()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenSubFolder(ByVal subFolder As String, uid As String, rkey As String)
        Try
            ' Only a search across all files needs a mode reset before opening. The menu switches
            ' to the personal drive (mode D, key M), or to chat-room mode C with rkey when rkey is
            ' given. ClearValues runs first, then the page selects that menu, then the list
            ' records the same mode and key.
            If _fileList.IsSearchFiles AndAlso _fileList.IsAllFiles Then
                Dim mode As String = DriveFileModes.DEFAULT
                Dim key As String = DriveFileTypes.My
                If Not String.IsNullOrEmpty(rkey) Then
                    mode = DriveFileModes.CHATROOM
                    key = rkey
                End If
                _fileList.ClearValues()
                DirectCast(_fileList.webDrive, WebBrowser).Document.InvokeScript("selectmenuonly", (New String() {mode, key}))
                _fileList.AssignModeKey(mode, key)
            End If
            _fileList.OpenSubFolder(subFolder)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddFiles()
        Try
            _fileList.AddFiles()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddDirectory()
        Try
            Dim toJID As Packet.Jid
            Using openFileDialog As New FolderBrowserDialog
                ' Uploads go to the current room when one is set, and otherwise to the current
                ' user's own address.
                If Not String.IsNullOrEmpty(_fileList.RoomKey) Then
                    toJID = New Packet.Jid(_fileList.RoomKey)
                Else
                    toJID = BELREDOR.User.UserServices.GetCurrentUser.JKey
                End If

                If openFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim path As String = openFileDialog.SelectedPath
                    ' GetFiles returns only the files directly inside the chosen folder, not those
                    ' in its subfolders.
                    Dim files As String() = IO.Directory.GetFiles(path)
                    Dim folder As String = IO.Path.GetFileName(path)
                    ' The remote folder is the chosen folder's last name placed under the current
                    ' subfolder, e.g. SubFolder Docs and selection C:\Work\Photos give
                    ' Docs\Photos.
                    folder = IO.Path.Combine(_fileList.SubFolder, folder)
                    Dim worker As New FileWorker(_fileList)
                    Dim isFileDefault As Boolean = True
                    ' isFileDefault is False only while the all-files view is active.
                    If _fileList.IsAllFiles Then
                        isFileDefault = False
                    End If
                    worker.UploadAllFiles(toJID, files, folder, isFileDefault, _fileList.RemoteServerID)
                End If
            End Using
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisableControl()
        Try
            _fileList.DisableDragControls(False)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    'Form duplicate file option
    Public Sub ActionExistingfile(ByVal hash As String, ByVal orgHash As String,
                               ByVal type As String, ByVal filename As String,
                               ByVal from As String, ByVal rsid As String)
        Try
            ' For a replace, the transfer form registered under hash is told to save under
            ' orgHash.
            If type = "replace" AndAlso File.Util.FileForms.ContainsKey(hash) Then
                Dim frm As File.FileTransfer = File.Util.FileForms(hash)
                frm.SetSaveHash(orgHash)
            End If

            ' An empty hash falls back to orgHash, so Actions still receives a key.
            If String.IsNullOrEmpty(hash) AndAlso Not String.IsNullOrEmpty(orgHash) Then
                hash = orgHash
            End If

            Dim rs As Long
            ' A missing or non-numeric rsid leaves rs at 0.
            Long.TryParse(rsid, rs)
            Actions.ActionExistingfile(type, filename, hash, orgHash, from, False, "", "", "", rs)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub CreateFolder(folderName As String)
        Try
            Dim toJID As Packet.Jid
            If Not String.IsNullOrEmpty(_fileList.RoomKey) Then
                toJID = New Packet.Jid(_fileList.RoomKey)
            Else
                toJID = BELREDOR.User.UserServices.GetCurrentUser.JKey
            End If

            'Response
            Dim msg As New Packet.protocol.client.Message
            msg.To = toJID
            msg.Type = Packet.protocol.client.MessageType.data
            msg.SetAttribute("mt", Common.Messages.Drive)
            msg.SetAttribute("cmd", Common.Commands.CreateFolder)
            msg.SetAttribute("dtype", "createfolder")
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            ' rsid is attached only for a positive remote server ID, here and in the rename and
            ' move requests.
            If _fileList.RemoteServerID > 0 Then
                msg.SetAttribute("rsid", _fileList.RemoteServerID)
            End If
            ' The folder name is made relative to the current subfolder, e.g. SubFolder Docs and
            ' name New give the body Docs\New; with no subfolder the name is sent as typed.
            If Not String.IsNullOrEmpty(_fileList.SubFolder) Then
                folderName = IO.Path.Combine(_fileList.SubFolder, folderName)
            End If
            msg.Body = folderName
            ' The request is sent first, and the local entry below is added without waiting for
            ' any reply.
            BELREDOR.User.UserServices.SendMessage(msg)

            'Create folder locally
            Actions.AddFileToList(_fileList, "", "", folderName, 0, True)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RenameFile(fileKey As String, newFileName As String, isFolder As String, subFolder As String)
        Try
            ' The recipient comes from the list's lookup for this file key, not from the current
            ' room.
            Dim toId As Packet.Jid = _fileList.GetUserAndRoomJKey(fileKey)

            'Response
            Dim msg As New Packet.protocol.client.Message
            msg.Id = fileKey
            msg.To = toId
            msg.Type = Packet.protocol.client.MessageType.data
            msg.SetAttribute("mt", Common.Messages.Drive)
            ' Rename and move reuse the CreateFolder command, so only dtype tells these requests
            ' apart.
            msg.SetAttribute("cmd", Common.Commands.CreateFolder)
            ' Only the exact string "1" means a folder; any other value renames a file. For a
            ' folder, the message ID becomes the folder-key form of fileKey and the parent folder
            ' goes in the folder attribute.
            If isFolder.Equals("1") Then
                msg.SetAttribute("dtype", "renamefolder")
                msg.SetAttribute("folder", subFolder)
                msg.Id = ModCommon.ConvertToFolderKey(fileKey)
            Else
                msg.SetAttribute("dtype", "renamefile")
            End If

            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            If _fileList.RemoteServerID > 0 Then
                msg.SetAttribute("rsid", _fileList.RemoteServerID)
            End If
            msg.Body = newFileName
            BELREDOR.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub MoveFile()
        Try
            'Send move request to server
            Dim msg As New Packet.protocol.client.Message
            ' MovingFileKey and ToJID must already be set on the list, and the current SubFolder
            ' is sent as the destination.
            msg.Id = _fileList.MovingFileKey
            msg.To = _fileList.ToJID
            msg.Type = Packet.protocol.client.MessageType.data
            msg.SetAttribute("mt", Common.Messages.Drive)
            msg.SetAttribute("cmd", Common.Commands.CreateFolder)
            msg.SetAttribute("dtype", "movefile")
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            If _fileList.RemoteServerID > 0 Then
                msg.SetAttribute("rsid", _fileList.RemoteServerID)
            End If
            msg.Body = _fileList.SubFolder
            BELREDOR.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    'ChangeToOrgFileName("FilePath Format = chatroomname\hash.xxx\filename")
    Public Function ChangeToOrgFileName(orgHash As String, filePath As String) As String
        Try
            ' Only the second backslash segment is replaced, e.g. orgHash H2.xxx turns
            ' Room\H1.xxx\a.pdf into Room\H2.xxx\a.pdf. With fewer than two segments the index
            ' fails, the error is logged and Nothing is returned.
            Dim arr() As String = Split(filePath, "\")
            arr(1) = orgHash
            Return String.Join("\", arr)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function ConvertToHtmlPath(filePath As String) As String
        Try
            ' The path is converted first, and the result then has its single quotes escaped.
            Return BELREDOR.Common.Func.EscapeSingleQuotes(ModCommon.ConvertToHtmlPath(filePath))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    'ChangeToNewFileName("FilePath Format = chatroomname\hash.xxx\filename")
    Public Function ChangeToNewFileName(newFileName As String, filePath As String) As String
        Try
            ' Only the third segment is replaced, e.g. b.pdf turns Room\H1.xxx\a.pdf into
            ' Room\H1.xxx\b.pdf. With fewer than three segments the method logs the error and
            ' returns Nothing.
            Dim arr() As String = Split(filePath, "\")
            arr(2) = newFileName
            Return String.Join("\", arr)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Public Sub DownloadFile(fPath As String, versionKey As String)
        Try
            ' Trash items are fetched by path. Other items are turned into a file key and
            ' recipient, and then a version key is requested.
            If _fileList.IsTrashFiles Then
                _fileList.DownloadTrashFile(fPath)
            Else
                Dim fileKey As String = ModCommon.ConvertToFileKey(fPath)
                Dim jid As Packet.Jid = _fileList.GetUserAndRoomJKey(fileKey)
                Actions.RequestDriveFileVersionKey(fileKey, jid, fPath, versionKey, False, False, _fileList.RemoteServerID)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub TrashFiles()
        Try
            Dim roomkey As String = _fileList.RoomKey

            Dim rname As String
            ' The title is the room name, or the localized My text, followed by " - " and the
            ' localized Trash Files text, e.g. My - Trash Files.
            If Not String.IsNullOrEmpty(roomkey) Then
                rname = User.UserServices.GetChatRoomName(roomkey)
            Else
                rname = ModCommon.ChangeLanguageForText("My")
            End If

            rname = String.Format("{0} - {1}", rname, ModCommon.ChangeLanguageForText("Trash Files"))

            ' State is reset and IsTrashFiles is set before fetching, so later LoadMoreFiles calls
            ' keep loading trash unless move mode is on.
            _fileList.ClearMessageIDsOnly(False)
            _fileList.SetToJid()
            _fileList.IsTrashFiles = True
            ' If the page has no document yet, the script call is skipped but the fetch still
            ' runs.
            DirectCast(_fileList.webDrive, WebBrowser).Document?.InvokeScript("showtrashfiles", (New String() {rname}))
            _fileList.GetDriveTrashFilesFromServer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowShareableAlert(fileName As String)
        Try
            ' This message is never sent; it only carries the name and error text into the list's
            ' existing alert handling.
            Dim msg As New Packet.protocol.client.Message
            msg.Body = fileName
            msg.SetAttribute("err", "This file is not shareable")
            _fileList.ProcessFileAlreadyExists(msg, Common.Commands.UnShareableFile)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        Try
            _fileNotification.CloseForm()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub UploadFile(fileKey As String)
        Try
            Dim dto As BELREDOR.OMDB.DTO.DriveFiles = ModCommon.OMDB.GetDriveFile(fileKey)
            ' An unknown file key ends the call without any upload.
            If dto Is Nothing Then Return

            Dim server As String = User.UserServices.GetCurrentUser().JKey.Server
            Dim toJid As Packet.Jid
            ' The recipient is the room if one is set. Otherwise a UserID of -1 means the
            ' creator's ID is used, e.g. CreatedBy 42 gives 42@ followed by the current user's
            ' server.
            If Not String.IsNullOrEmpty(dto.RoomKey) Then
                toJid = New Packet.Jid(dto.RoomKey)
            ElseIf dto.UserID = -1 Then
                toJid = New Packet.Jid(String.Format("{0}@{1}", dto.CreatedBy, server))
            Else
                toJid = New Packet.Jid(String.Format("{0}@{1}", dto.UserID, server))
            End If

            ' The upload source is the temp copy named key_name, e.g. key K1 and name a.txt give
            ' K1_a.txt in the temp drive folder.
            Dim path As String = IO.Path.Combine(ModCommon.APP_TEMP_DRIVE_PATH, String.Format("{0}_{1}", fileKey, dto.FileName))
            Dim worker As New NotificationFileWorker(_fileNotification)
            worker.UploadFile(toJid, path, fileKey, dto.FileName, dto.VersionKey, dto.RemoteServerID)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AdjustHeight()
        Try
            _fileNotification.AdjustHeight()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdateVersionKey(ByVal fileKey As String)
        Try
            Actions.UpdateVersionKey(fileKey)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other members, this is not wrapped in Try; it writes the content to the console
    ''' with a "*** " prefix.
    ''' </summary>
    Public Sub DebugPrint(ByVal content As String)
        Console.WriteLine("*** " & content)
    End Sub

End Class
End Namespace
