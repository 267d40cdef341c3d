' Handles the context-menu, keyboard and drag-and-drop actions of a drive file list whose rows
' live in an embedded browser page, webDrive. Most handlers read the selected row from the shared
' fields _filePath, _fileKey and _fileFolder, ask the page for extra row data through
' InvokeScript, and then send a request through Actions or open a form. GetUserAndRoomKey is the
' common step that decides which user or room owns a file, and the trash helpers turn page data
' into the folder, year-month and creator-prefixed name that delete and restore requests need.
' Uploads from a dialog or a drop go through FileWorker to the current room or user. Every handler
' logs exceptions through LogData instead of raising them.
Imports System.IO
Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol
Imports BELREDOR.User
Imports BELREDOR.Packet
Imports System.Linq
Imports BELREDOR.Common.Func
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB


Namespace BELREDOR.Drive
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' One-letter codes that name which field a search looks in: file name, folder name or creator.
    ''' </summary>
    Public Class SearchType
        Public Const Filename As String = "F"
        Public Const Foldername As String = "L"
        Public Const Createdby As String = "C"
    End Class

    ''' <summary>
    ''' Hides every item-specific menu entry and clears the share check and _rowID, so the next menu
    ''' shown for a row only displays what that row enables.
    ''' </summary>
    Private Sub ResetMenu()
        Try
            mnuOpen.Visible = False
            mnuDownload.Visible = False
            mnuDeleteFile.Visible = False
            mnuDeleteFolder.Visible = False
            mnuVersions.Visible = False

            mnuRenameFile.Visible = False
            mnuRenameFolder.Visible = False
            mnuAllowShare.Visible = False
            mnuAllowShare.Checked = False
            mnuSharedUsers.Visible = False

            mnuQuote.Visible = False
            mnuMoveFile.Visible = False
            mnuOboDocChat.Visible = False
            tssDelete.Visible = False
            tssQuote.Visible = False

            _rowID = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears all sort-field checks so that exactly one can be checked afterwards.
    ''' </summary>
    Private Sub ResetOrderByMenu()
        Try
            mnuSortByDate.Checked = False
            mnuSortByName.Checked = False
            mnuSortBySize.Checked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ResetOrderTypeMenu()
        Try
            mnuAscending.Checked = False
            mnuDecending.Checked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the page's togglesearchfile script with "r"; a failure, for example when no document is
    ''' loaded, is only logged.
    ''' </summary>
    Private Sub RefreshFiles()
        Try
            webDrive.Document.InvokeScript("togglesearchfile", {"r"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region " Delete "

    ''' <summary>
    ''' Permanently deletes the selected trash file after a Yes/No confirmation; an empty file key
    ''' stops before the dialog is shown.
    ''' </summary>
    Private Sub mnuTrashDelete_Click(sender As Object, e As EventArgs) Handles mnuTrashDelete.Click
        Try
            Dim filePath As String = _filePath.ToString()
            Dim fileKey As String = ConvertToFileKey(filePath)

            If String.IsNullOrEmpty(fileKey) Then
                Return
            End If

            If MsgBox(ChangeLanguageForText("Are you sure to delete the selected file?"), MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.No Then
                Return
            End If

            Dim fromUserKey As String = String.Empty
            Dim fromRoomKey As String = String.Empty

            Dim fileFolder As String = GetTrashFileSubFolder(fileKey)
            Dim yymm As String = GetTrashYearMonth(fileKey)

            Dim fileName As String = Path.GetFileName(filePath)

            ' A bare JID containing "conference" marks a room, so the room key is sent and the
            ' user key stays empty; otherwise the reverse holds.
            If _toJID.Bare.Contains("conference") Then
                fromRoomKey = _toJID.Bare

                ' Room trash files are stored under a creator-prefixed name, so both the path and
                ' the name sent to the server must carry that prefix when a creator ID is known.
                Dim createdBy As Long = GetTrashCreatedByUser(fileKey)
                If createdBy > 0 Then
                    filePath = ConvertToRoomTrashFileByCreatedUser(filePath, createdBy)
                    fileName = Path.GetFileName(filePath)
                End If
            Else
                fromUserKey = _toJID.Bare
            End If

            Actions.SendDeleteDriveFileRequest(fileKey, fromUserKey, fromRoomKey, False, True, fileFolder, yymm, fileName, _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the selected trash file using the same folder, year-month and creator-prefix rules
    ''' as delete, without a confirmation and without checking for an empty key.
    ''' </summary>
    Private Sub mnuTrashRestore_Click(sender As Object, e As EventArgs) Handles mnuTrashRestore.Click
        Try
            Dim filePath As String = _filePath.ToString()
            Dim fileKey As String = ConvertToFileKey(filePath)
            Dim fileFolder As String = GetTrashFileSubFolder(fileKey)
            Dim yymm As String = GetTrashYearMonth(fileKey)
            Dim createdBy As Long = GetTrashCreatedByUser(fileKey)

            ' As in delete, only room trash files take the creator ID prefix.
            If createdBy > 0 AndAlso _toJID.Bare.Contains("conference") Then
                filePath = ConvertToRoomTrashFileByCreatedUser(filePath, createdBy)
            End If

            Actions.ActionExistingfile("restore", filePath, "", "", "", True, yymm, fileFolder, "", _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuVersionRestore_Click(sender As Object, e As EventArgs) Handles mnuVersionRestore.Click
        Try
            Dim fileKey As String = ConvertToFileKey(_filePath.ToString())
            ' The version chosen in the page's version list gives the file name to restore.
            Dim versionFile As String = webDrive.Document.InvokeScript("getversionfilename")
            Actions.ActionExistingfile("versionrestore", _filePath, fileKey, "", "", False, "", "", versionFile, _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuVersions_Click(sender As Object, e As EventArgs) Handles mnuVersions.Click
        Try
            ' Marks the list as showing versions before the page switches panels and the request
            ' is sent.
            _isVersionFiles = True

            Dim fromUserKey = String.Empty
            Dim fromRoomKey = String.Empty
            Dim fileKey = _fileKey


            Me.GetUserAndRoomKey(fileKey, fromUserKey, fromRoomKey)

            webDrive.Document?.InvokeScript("toggleversions", {1})
            Actions.SendDriveFileVersionsRequest(fileKey, fromUserKey, fromRoomKey, _remoteServerID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the page's rename box for a file: key, base name and extension are passed separately,
    ''' and the type flag 0 marks a file.
    ''' </summary>
    Private Sub mnuRename_Click(sender As Object, e As EventArgs) Handles mnuRenameFile.Click
        Try
            Dim filePath As String = _filePath
            webDrive.Document.InvokeScript("showrenamebox", {ConvertToFileKey(filePath), Path.GetFileNameWithoutExtension(filePath), Path.GetExtension(filePath), 0, ""})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuRenameFolder_Click(sender As Object, e As EventArgs) Handles mnuRenameFolder.Click
        Try
            Dim filePath As String = _fileFolder
            ' Folder rename passes the folder key, its last path segment as the name, no
            ' extension, type flag 1 and the full folder path.
            webDrive.Document.InvokeScript("showrenamebox", {ConvertToFolderKey(filePath), Path.GetFileName(filePath), "", 1, filePath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#Region " Moving "

    Private Sub mnuMoveFile_Click(sender As Object, e As EventArgs) Handles mnuMoveFile.Click
        Try
            ' _isMoveFile must be set before GetUserAndRoomJKey, because GetUserAndRoomKey only
            ' records the source subfolder into _subFolderOfMoveFile while this flag is on.
            _isMoveFile = True
            _toJID = Me.GetUserAndRoomJKey(_fileKey)

            webDrive.Document?.InvokeScript("showmovefiles", {ChangeLanguageForText("Move")})
            Me.GetDriveFilesForMoveFromServer()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuAllowShare_Click(sender As Object, e As EventArgs) Handles mnuAllowShare.Click
        Try
            Dim fromUserKey As String = String.Empty
            Dim fromRoomKey As String = String.Empty
            Dim fileKey As String = _fileKey
            Me.GetUserAndRoomKey(fileKey, fromUserKey, fromRoomKey)

            ' The check is flipped first, so both the page update and the server request carry the
            ' new state.
            mnuAllowShare.Checked = Not mnuAllowShare.Checked
            webDrive.Document?.InvokeScript("setsharedallfile", {fileKey, CBit(mnuAllowShare.Checked)})
            Actions.SendDriveFileAllowToShare(fromUserKey, fileKey, mnuAllowShare.Checked, _remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSharedUsers_Click(sender As Object, e As EventArgs) Handles mnuSharedUsers.Click
        Try
            Dim fromUserKey As String = String.Empty
            Dim fromRoomKey As String = String.Empty
            Dim fileKey As String = _fileKey
            Me.GetUserAndRoomKey(fileKey, fromUserKey, fromRoomKey)

            ' The shared-users dialog is modal and is disposed when it closes.
            Using sharedUsersForm As New DriveSharedUsers(_fileID, _fileKey, fromUserKey, fromRoomKey, _createdBy, _remoteServerID)
                sharedUsersForm.ShowDialog()
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Quoting only applies to room files; when no room key resolves, the handler returns silently.
    ''' </summary>
    Private Sub mnuQuote_Click(sender As Object, e As EventArgs) Handles mnuQuote.Click
        Try
            Dim fromUserKey As String = String.Empty
            Dim fromRoomKey As String = String.Empty
            Dim filePath As String = _filePath
            Dim fileKey As String = ConvertToFileKey(filePath)

            Dim modifiedDate As DateTime

            ' modifiedDate is filled from the row only in the all-files and shared-with-me views;
            ' in other views it keeps the DateTime default.
            Me.GetUserAndRoomKey(fileKey, fromUserKey, fromRoomKey, modifiedDate)

            If String.IsNullOrEmpty(fromRoomKey) Then
                Return
            End If
            PLUGIN_HOST.OpenChatForm(fromRoomKey, filePath, False, ChatType.QUOTE, Path.GetFileName(filePath), modifiedDate)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#Region " GetUserAndRoomKey "

    ''' <summary>
    ''' Resolves the owning user key (uKey) and room key (rKey) for fileKey. Both start from the
    ''' list's own _userKey and _roomKey. In the all-files and shared-with-me views, rows from many
    ''' owners are mixed, so the row element with id fileKey supplies them instead: its uid
    ''' attribute plus the current user's server forms uKey, and rkey gives rKey. If the element is
    ''' missing, the defaults stay. In move mode, the source subfolder is also recorded in
    ''' _subFolderOfMoveFile.
    ''' </summary>
    Public Sub GetUserAndRoomKey(fileKey As String, ByRef uKey As String, ByRef rKey As String, Optional ByRef modifiedDate As DateTime = #1/1/1900#)
        Try
            uKey = _userKey
            rKey = _roomKey

            If (_isMoveFile) Then
                _subFolderOfMoveFile = _subFolder
            End If

            If _isAllFiles OrElse _isSharedMeFiles Then
                If Not String.IsNullOrEmpty(fileKey) Then
                    Dim fileElement As HtmlElement = webDrive.Document.GetElementById(fileKey)
                    If (fileElement IsNot Nothing) Then
                        uKey = String.Format("{0}@{1}", fileElement.GetAttribute("uid").ToString(), UserServices.GetCurrentUser().JKey.Server)
                        rKey = fileElement.GetAttribute("rkey").ToString()
                        ' A row belonging to a room clears the user key, so callers can treat a
                        ' non-empty rKey as "room-owned".
                        If Not String.IsNullOrEmpty(rKey) Then
                            uKey = String.Empty
                        End If

                        modifiedDate = ConvertDateString(fileElement.GetAttribute("dt").ToString())

                        If (_isMoveFile) Then
                            _subFolderOfMoveFile = fileElement.GetAttribute("subfolder").ToString()
                        End If
                    End If
                Else
                    ' With no file key in these views, the current user's key (not the JKey) is
                    ' used.
                    uKey = UserServices.GetCurrentUser().Key
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the resolved owner into a Jid, preferring the room key when one exists, as in the
    ''' room/user choice made by GetUserAndRoomKey.
    ''' </summary>
    Public Function GetUserAndRoomJKey(fileKey As String) As Jid
        Dim currentJID As Jid
        Try
            Dim uKey As String = String.Empty
            Dim rKey As String = String.Empty

            Me.GetUserAndRoomKey(fileKey, uKey, rKey)
            currentJID = New Jid(IIf(Not String.IsNullOrEmpty(rKey), rKey, uKey))

        Catch ex As Exception
            LogData(ex)
        End Try
        Return currentJID
    End Function

#End Region


#Region " Trash "

    ''' <summary>
    ''' Reads the row's subfolder path from the page, where levels are separated by "&gt;", and
    ''' rebuilds it as a backslash path with each level trimmed; for example "Docs &gt; 2024"
    ''' becomes "Docs\2024". An empty result is returned unchanged.
    ''' </summary>
    Private Function GetTrashFileSubFolder(fileKey As String) As String
        Dim fileFolder As String
        Try
            Dim subFolder As String = webDrive.Document.InvokeScript("getsubfolder", {fileKey})
            Dim folders() As String = Split(subFolder, ">")
            If Not String.IsNullOrEmpty(subFolder) Then
                For i As Integer = 0 To folders.Length - 1
                    folders(i) = folders(i).Trim()
                Next
                subFolder = String.Join("\", folders)
            End If
            fileFolder = subFolder

        Catch ex As Exception
            LogData(ex)
        End Try
        Return fileFolder
    End Function

    ''' <summary>
    ''' Returns the year-month value the page holds for the trash row, which the delete and restore
    ''' requests send as-is.
    ''' </summary>
    Private Function GetTrashYearMonth(fileKey As String) As String
        Dim yymm As String
        Try
            yymm = webDrive.Document.InvokeScript("getyearmonth", {fileKey})
        Catch ex As Exception
            LogData(ex)
        End Try
        Return yymm
    End Function

    ''' <summary>
    ''' Returns the row's creator user ID as text; a missing or non-numeric value leaves TryParse at
    ''' 0, which the callers treat as "no prefix".
    ''' </summary>
    Private Function GetTrashCreatedByUser(fileKey As String) As String
        Dim createdBy As String
        Try
            Dim createdByUserID As Long
            Long.TryParse(webDrive.Document.InvokeScript("getcreateduserid", {fileKey}), createdByUserID)
            createdBy = createdByUserID
        Catch ex As Exception
            LogData(ex)
        End Try
        Return createdBy
    End Function

    ''' <summary>
    ''' Prefixes the file name with the creator ID and keeps the directory; for example "C:\T\a.txt"
    ''' with 42 becomes "C:\T\42_a.txt". A creator of 0 or less leaves the name unchanged.
    ''' </summary>
    Private Function ConvertToRoomTrashFileByCreatedUser(filePath As String, createdBy As Long) As String
        Dim newFilePath As String
        Try
            Dim fileName As String = Path.GetFileName(filePath)
            If createdBy > 0 Then
                fileName = String.Format("{0}_{1}", createdBy, fileName)
            End If

            newFilePath = Path.Combine(Path.GetDirectoryName(filePath), fileName)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return newFilePath
    End Function

#End Region

#Region " Drag and drop "

    ''' <summary>
    ''' The drag-control state is switched off while a drag is over the list and switched back on
    ''' when the drag leaves, ends in a drop, or the application is activated again.
    ''' </summary>
    Private Sub DriveFilesList_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        DisableDragControls(False)
    End Sub

    Private Sub DriveFilesList_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        ' Every drag over the list is offered the Move effect, whatever data it carries.
        e.Effect = DragDropEffects.Move
    End Sub

    ''' <summary>
    ''' Dropped files are uploaded into the current subfolder of the room when RoomKey is set,
    ''' otherwise into the current user's drive; data that is not a file drop is ignored, but the
    ''' drag-control state is still restored.
    ''' </summary>
    Private Sub DriveFilesList_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim targetJid As Jid

                If Not String.IsNullOrEmpty(Me.RoomKey) Then
                    targetJid = New Jid(Me.RoomKey)
                Else
                    targetJid = UserServices.GetCurrentUser().JKey
                End If

                Dim filePaths() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
                Dim worker As New FileWorker(Me)
                worker.UploadAllFiles(targetJid, filePaths, Me._subFolder, False, Me._remoteServerID)
            End If
            DisableDragControls(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DriveFilesList_DragLeave(sender As Object, e As System.EventArgs) Handles Me.DragLeave
        DisableDragControls(True)
    End Sub

    Private Sub OnApplicationActivated()
        Try
            DisableDragControls(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnApplicationDeactivated()
        Try
            DisableDragControls(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#Region " Partial functions "
    ''' <summary>
    ''' When the file menu closes, focus returns to the browser so that keys keep reaching the list.
    ''' </summary>
    Private Sub cmsDriveFile_VisibleChanged(sender As Object, e As EventArgs) Handles cmsDriveFile.VisibleChanged, cmsVersionFile.VisibleChanged
        If Not cmsDriveFile.Visible Then
            webDrive.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Alt+U opens the upload dialog. Any plain letter opens the host search box seeded with that
    ''' letter; Keys.A to Keys.Z share the values of uppercase ASCII letters, so ChrW gives "A" to
    ''' "Z".
    ''' </summary>
    Private Sub DriveFilesList_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        Me.AddFiles()
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.A To Keys.Z
                        Dim m_Key As Char = ChrW(e.KeyCode)
                        _host.ShowSearchBox(m_Key)
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick several files and uploads them to the room or to the current user, chosen
    ''' with the same rule as drop uploads, into the current subfolder; Cancel does nothing.
    ''' </summary>
    Public Sub AddFiles()
        Try
            Dim targetJid As Jid

            If Not String.IsNullOrEmpty(RoomKey) Then
                targetJid = New Jid(RoomKey)
            Else
                targetJid = UserServices.GetCurrentUser().JKey
            End If

            Using fileDialog As New OpenFileDialog
                fileDialog.Multiselect = True
                If fileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Dim worker As New FileWorker(Me)
                    worker.UploadAllFiles(targetJid, fileDialog.FileNames, Me.SubFolder, False, _remoteServerID)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The list is in search mode whenever a search value is set.
    ''' </summary>
    Public Function IsSearchFiles() As Boolean
        Return Not String.IsNullOrEmpty(_searchValue)
    End Function

    ''' <summary>
    ''' Sends the selected file, or the folder when no file path is set, to the "Obo" plugin as a
    ''' message whose Id is the file key and whose body is the path, with flags for a separate
    ''' window and file questions.
    ''' </summary>
    Private Sub mnuOboDocChat_Click(sender As Object, e As EventArgs) Handles mnuOboDocChat.Click
        Try

            Dim IQ As New Packet.protocol.client.Message
            IQ.Id = _fileKey
            IQ.Body = IIf(Not String.IsNullOrEmpty(_filePath), _filePath, _fileFolder)
            IQ.SetAttribute("openseparatewindow", 1)
            IQ.SetAttribute("fileqa", 1)

            Dim filePath As String
            If (String.IsNullOrEmpty(_filePath)) Then
                ' Folders use an embedded folder icon; files use the icon for their extension. The
                ' resulting URI is turned into a local file-system path before it is sent as
                ' fpath.
                filePath = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_26, "folder_26.png")
            Else
                filePath = HtmlHelper.GetExtensionImgString(Path.GetFileName(_filePath))
            End If
            filePath = New System.Uri(filePath, True).LocalPath
            IQ.SetAttribute("fpath", filePath)

            PLUGIN_HOST.SendMessageToMyPlugin("Obo", IQ)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
