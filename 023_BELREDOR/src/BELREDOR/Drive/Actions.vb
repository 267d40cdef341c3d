Imports BELREDOR
Imports BELREDOR.File
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Commands
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.User
Imports BELREDOR.OMDB
Imports System.IO

Namespace BELREDOR.Drive
''' <summary>
''' Shared helpers for a drive file feature: each Send or Request method builds a logical data
''' message with a "cmd" code and the plugin id, then hands it to UserServices.SendMessage. Incoming
''' messages and IQs come in through OnMessageReceived and ProcessIQ, which store version keys or
''' clear the pending download task. Downloaded files are cached locally under the name
''' fileKey_fileName, in APP_TEMP_DRIVE_PATH or, for trash and version files, in
''' APP_TEMP_DRIVE_TEMP_PATH. RequestDownloadFile either opens or saves a cached copy, or asks for a
''' transfer when none exists. Version keys, last access dates and expiry are read and written
''' through ModCommon.OMDB, and the rest of the class covers date formatting and role checks.
''' </summary>
Public Class Actions

    ''' <summary>
    ''' Routes an incoming drive message by its "cmd" attribute. Version key messages go to
    ''' ProcessDriveFileVersionKey. Any other message that carries "opendrivefile" is treated as a
    ''' request to open the drive path held in its body.
    ''' </summary>
    Public Shared Sub OnMessageReceived(ByVal msg As Message)
        Dim c As CAD
        Try
            ' CInt throws on a non-numeric "cmd" value, and the Catch below logs that, so the
            ' message is dropped.
            If msg.HasAttribute("cmd") Then c = CInt(msg.GetAttribute("cmd"))
            Select Case c
                Case CAD.drive_file_latest_version_key : ProcessDriveFileVersionKey(msg)
                Case Else
                    ' The empty positional arguments keep their defaults: not trash, not a
                    ' version, no subfolder and no remote server. The exArgs value "obo" is the
                    ' marker that ProcessIQ looks for as the first part of "exargs".
                    If msg.HasAttribute("opendrivefile") Then RequestDownloadFile(msg.Body, , , , , , "obo")
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a download IQ only when it carries "downloadfile", "drivefile" and "exargs", and the
    ''' first "||"-separated part of exargs is "obo". If a FileTransfer is registered under the IQ's
    ''' hash, the pending task named DRIVEFILEDOWNLOAD_ plus the original hash is removed. This is
    ''' the same name pattern that RequestDownloadFile uses with the file key.
    ''' </summary>
    Public Shared Sub ProcessIQ(ByVal iq As client.IQ)
        Try
            ' AndAlso short-circuits, so Split runs only when exargs exists. A value with no "||"
            ' comes back whole as element 0, so "obo" and "obo||x" both match.
            If iq.HasAttribute("downloadfile") AndAlso iq.HasAttribute("drivefile") AndAlso iq.HasAttribute("exargs") AndAlso Split(iq.GetAttribute("exargs"), "||")(0) = "obo" Then
                Dim hash As String = iq.GetAttribute("hash")
                Dim orgHash As String = iq.GetAttribute("orghash")

                If File.Util.FileForms.ContainsKey(hash) Then
                    Dim ft As FileTransfer = File.Util.FileForms(hash)

                    Dim taskName As String = "DRIVEFILEDOWNLOAD_" & orgHash
                    ' Once the task is gone, a later RequestDownloadFile for the same key finds no
                    ' task and opens the file with Process.Start instead of showing the save
                    ' dialog.
                    If ToDoTask.GetTask(taskName) IsNot Nothing Then ToDoTask.Remove(taskName)
                    Dim workObj As New LightFileWorker(ft)

                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a version key sent back for a file, but only for messages flagged "updateonly". The
    ''' message Id is the file key, which is the same Id layout RequestDriveFileVersionKey uses. The
    ''' body is the new key, and the "role" attribute is saved with it.
    ''' </summary>
    Private Shared Sub ProcessDriveFileVersionKey(ByVal msg As Message)
        Try
            If Not msg.HasAttribute("updateonly") Then Return
            Dim versionKey As String = msg.Body
            Dim fileKey As String = msg.Id

            ' An empty body returns before the database call, so a blank version key never
            ' replaces a stored one.
            If String.IsNullOrEmpty(versionKey) Then Return

            Dim role As String = msg.GetAttribute("role")
            ModCommon.OMDB.UpdateDriveFileVersionKey(fileKey, versionKey, role)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Request Method"
    ''' <summary>
    ''' Requests one page of the drive file list. lastMessageID and lastMessageDate give the paging
    ''' position, and noOfMessages gives the page size, 15 by default. The recipient is userKey if
    ''' given, otherwise roomKey; when both are empty, To stays unset.
    ''' </summary>
    Public Shared Sub SendDriveFileRequest(Optional ByVal lastMessageID As String = "", Optional ByVal lastMessageDate As Date = #1/1/1900#, Optional ByVal noOfMessages As Short = 15, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal searchValue As String = "", Optional ByVal searchType As String = "", Optional ByVal subFolder As String = "", Optional ByVal orderBy As String = "", Optional ByVal orderType As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.From = UserServices.GetCurrentUser().JKey

            If Not String.IsNullOrEmpty(userKey) Then
                msg.To = New BELREDOR.Packet.Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New BELREDOR.Packet.Jid(roomKey)
            End If

            ' "mt", "cmd" and "pluginid" form the common header that every request in this class
            ' sets before its own attributes.
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_files_list))
            msg.SetAttribute("pluginid", PLUGIN_ID)

            ' These five attributes are sent even when empty, including the 1/1/1900 default date
            ' in ISO 8601 form. The attributes after them are added only when they have a value.
            msg.SetAttribute("mid", lastMessageID)
            msg.SetAttribute("dt", UTCFormatDate(lastMessageDate))
            msg.SetAttribute("tmsg", noOfMessages)
            msg.SetAttribute("sval", searchValue)
            msg.SetAttribute("stype", searchType)

            If Not String.IsNullOrEmpty(orderBy) Then msg.SetAttribute("orderby", orderBy)
            If Not String.IsNullOrEmpty(orderType) Then msg.SetAttribute("ordertype", orderType)
            If Not String.IsNullOrEmpty(subFolder) Then msg.SetAttribute("folder", subFolder)
            ' Only a positive server id is sent, so 0 or a negative value leaves "rsid" out and
            ' targets the default server.
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a file or folder to be deleted, with the file key in the body. isFolder adds folder
    ''' "1". For trash items, "trash", "yearmonth" and "fname" are added to identify the stored
    ''' copy, and "folder" is set from subFolder when one is given.
    ''' </summary>
    Public Shared Sub SendDeleteDriveFileRequest(ByVal fileKey As String, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal isFolder As Boolean = False, Optional ByVal isTrashFile As Boolean = False, Optional ByVal subFolder As String = "", Optional ByVal yearMonth As String = "", Optional ByVal fileName As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.From = UserServices.GetCurrentUser().JKey
            If Not String.IsNullOrEmpty(userKey) Then
                msg.To = New BELREDOR.Packet.Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New BELREDOR.Packet.Jid(roomKey)
            End If
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_delete))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            If isFolder Then msg.SetAttribute("folder", "1")
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            If isTrashFile Then
                msg.SetAttribute("trash", 1)
                msg.SetAttribute("yearmonth", yearMonth)
                msg.SetAttribute("fname", fileName)
                If Not String.IsNullOrEmpty(subFolder) Then msg.SetAttribute("folder", subFolder)
            End If
            msg.Body = fileKey

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requests the version history of a file. Unlike the list and delete requests, roomKey is
    ''' checked first here, so a room wins when both keys are supplied.
    ''' </summary>
    Public Shared Sub SendDriveFileVersionsRequest(ByVal fileKey As String, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.From = UserServices.GetCurrentUser().JKey
            If Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New BELREDOR.Packet.Jid(roomKey)
            ElseIf Not String.IsNullOrEmpty(userKey) Then
                msg.To = New BELREDOR.Packet.Jid(userKey)
            End If
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_versions_list))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            msg.Body = fileKey

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requests a page of trash entries for toJid. lastMessageID and lastYearMonth give the
    ''' position of the last item already shown, and noOfMessages gives the page size, 15 by
    ''' default.
    ''' </summary>
    Public Shared Sub SendDriveTrashFileRequest(ByVal toJid As BELREDOR.Packet.Jid, Optional ByVal lastMessageID As String = "", Optional ByVal lastYearMonth As String = "", Optional ByVal noOfMessages As Short = 15, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.From = UserServices.GetCurrentUser().JKey
            msg.To = toJid
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_trash_files))
            msg.SetAttribute("pluginid", PLUGIN_ID)

            msg.SetAttribute("mid", lastMessageID)
            msg.SetAttribute("yearmonth", lastYearMonth)
            msg.SetAttribute("tmsg", noOfMessages)
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requests the folder list used when moving a file. "mid" carries the last folder name as the
    ''' paging cursor, the page size is 20 by default, and "folder" narrows the list to a subfolder
    ''' when given.
    ''' </summary>
    Public Shared Sub SendDriveFileMoveRequest(ByVal toJid As BELREDOR.Packet.Jid, Optional ByVal lastFolderName As String = "", Optional ByVal noOfMessages As Short = 20, Optional ByVal subFolder As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.From = UserServices.GetCurrentUser().JKey
            msg.To = toJid
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_folder_list))
            msg.SetAttribute("pluginid", PLUGIN_ID)

            msg.SetAttribute("mid", lastFolderName)
            msg.SetAttribute("tmsg", noOfMessages)
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            If Not String.IsNullOrEmpty(subFolder) Then msg.SetAttribute("folder", subFolder)

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets whether a file is shared with everyone. The message Id is the file key rather than a
    ''' fresh unique id, and the body is isSharedAll passed through CBit.
    ''' </summary>
    Public Shared Sub SendDriveFileAllowToShare(ByVal userKey As String, ByVal fileKey As String, ByVal isSharedAll As Boolean, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = fileKey
            msg.From = UserServices.GetCurrentUser().JKey
            msg.To = New BELREDOR.Packet.Jid(userKey)
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_allowtoshare))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            msg.Body = CBit(isSharedAll)
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the shared-user list for a file as a drive_file_data message with dtype
    ''' "addsharedusers". The message Id is the file key and the body is the users string exactly as
    ''' the caller supplies it. Recipient choice is the same as above: userKey first, then roomKey.
    ''' </summary>
    Public Shared Sub SendDriveAddSharedUsers(ByVal fileId As Long, ByVal fileKey As String, ByVal users As String, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message

            msg.Id = fileKey
            If Not String.IsNullOrEmpty(userKey) Then
                msg.To = New BELREDOR.Packet.Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New BELREDOR.Packet.Jid(roomKey)
            End If

            msg.Type = client.MessageType.data

            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_data))
            msg.SetAttribute("dtype", "addsharedusers")
            msg.SetAttribute("pluginid", PLUGIN_ID)

            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)

            msg.Body = users

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks for the shared users of a file. It uses the same command as SendDriveAddSharedUsers,
    ''' but with dtype "sharedusers" and no body.
    ''' </summary>
    Public Shared Sub GetDriveAddSharedUsers(ByVal fileKey As String, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message

            msg.Id = fileKey
            If Not String.IsNullOrEmpty(userKey) Then
                msg.To = New BELREDOR.Packet.Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New BELREDOR.Packet.Jid(roomKey)
            End If

            msg.Type = client.MessageType.data

            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_data))
            msg.SetAttribute("dtype", "sharedusers")
            msg.SetAttribute("pluginid", PLUGIN_ID)

            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for, or pushes, a file's latest version key. On a normal request, the locally stored
    ''' key from OMDB replaces the versionKey argument, so the receiver gets what this client
    ''' currently holds. With isUpdateOnly, the caller's key is sent unchanged and "updateonly" is
    ''' set, which is the flag ProcessDriveFileVersionKey requires on the reply path.
    ''' </summary>
    Public Shared Sub RequestDriveFileVersionKey(ByVal fileKey As String, ByVal toJid As BELREDOR.Packet.Jid, Optional ByVal fPath As String = "", Optional ByVal versionKey As String = "", Optional ByVal isUpdateOnly As Boolean = False, Optional ByVal isDownload As Boolean = False, Optional ByVal remoteServerID As Long = 0)
        Try
            If Not isUpdateOnly Then
                versionKey = ModCommon.OMDB.GetDriveFileVersionKey(fileKey)
            End If

            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = fileKey
            msg.From = UserServices.GetCurrentUser().JKey
            msg.To = toJid
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_latest_version_key))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("fname", fPath)
            msg.SetAttribute("vkey", versionKey)
            ' The "updateonly" and "download" flags are added only when true, each with the value
            ' "1".
            If isUpdateOnly Then msg.SetAttribute("updateonly", "1")
            If isDownload Then msg.SetAttribute("download", "1")
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for a timed version check, taking the server id as text. Long.TryParse leaves
    ''' rmSvrID at 0 on failure, so "12" gives 12 while "abc" or "" gives 0 and no "rsid" attribute.
    ''' The call is always update-only, with an empty path and an empty version key.
    ''' </summary>
    Public Shared Sub RequestDriveFileVersionKeyByInterval(ByVal fileKey As String, ByVal toKey As String, ByVal rsID As String)
        Try
            Dim rmSvrID As Long
            Long.TryParse(rsID, rmSvrID)

            RequestDriveFileVersionKey(fileKey, New BELREDOR.Packet.Jid(toKey), String.Empty, String.Empty, True, False, rmSvrID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Download File"
    ''' <summary>
    ''' Requests a file transfer. The message is addressed to the current user's own JKey, its Id is
    ''' the file key, and "filename" is the full drive path. "drivefile" is always set, and "exargs"
    ''' is passed through only when non-empty.
    ''' </summary>
    Public Shared Sub SendDownloadFileRequest(ByVal fileKey As String, ByVal filePath As String, Optional ByVal isVersion As Boolean = False, Optional ByVal isTrash As Boolean = False, Optional ByVal subFolder As String = "", Optional ByVal yearMonth As String = "", Optional ByVal remoteServerID As Long = 0, Optional ByVal exArgs As String = "")
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.Id = fileKey
            msg.To = UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.file_transfer_request))
            msg.SetAttribute("filename", filePath)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("drivefile", 1)
            If isVersion Then msg.SetAttribute("version", 1)
            ' Trash files also need "yearmonth", plus "folder" when a subfolder is given, to
            ' locate the stored copy.
            If isTrash Then
                msg.SetAttribute("trash", 1)
                If Not String.IsNullOrEmpty(subFolder) Then msg.SetAttribute("folder", subFolder)
                msg.SetAttribute("yearmonth", yearMonth)
            End If

            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            If Not String.IsNullOrEmpty(exArgs) Then msg.SetAttribute("exargs", exArgs)
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a drive file from the local cache, or requests it when it is not cached. The cache
    ''' name is the key from ConvertToFileKey, an underscore, then the file name. For example, key K
    ''' and path Docs\a.pdf give APP_TEMP_DRIVE_PATH\K_a.pdf, or the same name under
    ''' APP_TEMP_DRIVE_TEMP_PATH for trash or version files.
    ''' </summary>
    Public Shared Sub RequestDownloadFile(ByVal fPath As String, Optional ByVal isTrashFile As Boolean = False, Optional ByVal isVersionFile As Boolean = False, Optional ByVal subFolder As String = "", Optional ByVal yearMonth As String = "", Optional ByVal remoteServerID As Long = 0, Optional ByVal exArgs As String = "")
        Try
            Dim fKey As String = ConvertToFileKey(fPath)
            Dim filePath As String = Path.Combine(IIf(isTrashFile OrElse isVersionFile, APP_TEMP_DRIVE_TEMP_PATH, APP_TEMP_DRIVE_PATH), String.Format("{0}_{1}", fKey, IO.Path.GetFileName(fPath)))

            Dim FileExists As Boolean = IO.File.Exists(filePath)

            ' A zero-length cached file counts as missing and is deleted, so an empty leftover
            ' triggers a fresh transfer request instead of opening an empty file.
            If FileExists AndAlso New FileInfo(filePath).Length = 0 Then
                FileExists = False
                DeleteFile(filePath)
            End If

            If FileExists Then
                Dim taskName As String = "DRIVEFILEDOWNLOAD_" & fKey
                Dim s As TaskInfo = ToDoTask.GetTask(taskName)

                ' A pending DRIVEFILEDOWNLOAD_ task whose Arg2 is "1" means the user asked to save
                ' a copy, so the save dialog is shown. Otherwise the file is opened with its
                ' associated program.
                If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Arg2) AndAlso s.Arg2.Equals("1") Then
                    DownloadFileToLocal(filePath)
                Else
                    Process.Start(filePath)
                End If

                ' The access date is recorded and the pending task is removed, whether or not a
                ' task existed.
                ModCommon.OMDB.UpdateDriveFileLastAccessDate(fKey)
                ToDoTask.Remove(taskName)
            Else
                ' With no usable cached copy, the same trash, version, subfolder, server and
                ' exArgs values are forwarded in the transfer request.
                SendDownloadFileRequest(fKey, fPath, isVersionFile, isTrashFile, subFolder, yearMonth, remoteServerID, exArgs)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Sends a drive_file_data message whose dtype is the caller's type and whose body is filename.
    ''' "hash", "orghash" and "fname" are added only when non-empty, and "yearmonth" and "folder"
    ''' only for trash items. No Id, From or To is set here.
    ''' </summary>
    Public Shared Sub ActionExistingfile(ByVal type As String, ByVal filename As String, Optional ByVal hash As String = "", Optional ByVal orgHash As String = "", Optional ByVal from As String = "", Optional ByVal isTrash As Boolean = False, Optional ByVal yearMonth As String = "", Optional ByVal subFolder As String = "", Optional ByVal fileNameOnly As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            Dim msg As client.Message = New client.Message
            msg.Type = client.MessageType.data
            msg.SetAttribute("mt", CInt(client.DataPacketType.logical))
            msg.SetAttribute("cmd", CInt(CAD.drive_file_data))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("dtype", type)
            If Not String.IsNullOrEmpty(hash) Then msg.SetAttribute("hash", hash)
            If Not String.IsNullOrEmpty(orgHash) Then msg.SetAttribute("orghash", orgHash)
            If Not String.IsNullOrEmpty(fileNameOnly) Then msg.SetAttribute("fname", fileNameOnly)
            If isTrash Then
                msg.SetAttribute("yearmonth", yearMonth)
                If Not String.IsNullOrEmpty(subFolder) Then msg.SetAttribute("folder", subFolder)
            End If
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            msg.Body = filename

            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DriveFile entry for the current user and inserts it into dFileList. A room list
    ''' stores it under Rooms\roomKey with UserID 0. A personal list stores it under
    ''' Users\currentUserID with UserID set to the user and IsSharedAll True.
    ''' </summary>
    Public Shared Sub AddFileToList(ByVal dFileList As DriveFilesList, ByVal fileName As String, ByVal fileKey As String, ByVal subFolder As String, Optional ByVal fileSize As Long = 0, Optional ByVal isDirectory As Boolean = False)
        Try
            Dim roleFolder As String
            Dim currentUserID As Long = UserServices.GetCurrentUserID()
            Dim dFile As New DriveFile

            If Not String.IsNullOrEmpty(dFileList.RoomKey) Then
                roleFolder = IO.Path.Combine("Rooms", dFileList.RoomKey)

            Else
                roleFolder = IO.Path.Combine("Users", currentUserID)
                dFile.IsSharedAll = True

            End If

            ' Path.Combine throws on a null argument, so a Nothing subfolder is turned into an
            ' empty string, which Combine then skips.
            If subFolder Is Nothing Then subFolder = String.Empty

            dFile.FileKey = fileKey
            dFile.FileName = fileName
            ' FilePath is set only when there is a file name. For example, room R1, subfolder
            ' Docs, key K and name a.txt give Rooms\R1\Docs\K_a.txt.
            If Not String.IsNullOrEmpty(fileName) Then dFile.FilePath = Path.Combine(roleFolder, subFolder, String.Format("{0}_{1}", fileKey, fileName))
            dFile.CreatedBy = currentUserID
            dFile.ModifiedBy = currentUserID
            dFile.ModifiedDate = Now
            dFile.SubFolder = subFolder
            dFile.UserID = IIf(Not String.IsNullOrEmpty(dFileList.RoomKey), 0, currentUserID)
            dFile.RoomKey = dFileList.RoomKey
            dFile.FileSize = fileSize

            dFileList.InsertFile(dFile, isDirectory)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gives a file a new version key built from the local clock as a 17-digit yyyyMMddHHmmssfff
    ''' stamp. Stamps of this fixed width sort as strings in time order. The role is stored as
    ''' empty.
    ''' </summary>
    Public Shared Sub UpdateVersionKey(ByVal fileKey As String)
        Try
            ModCommon.OMDB.UpdateDriveFileVersionKey(fileKey, Now.ToString("yyyyMMddHHmmssfff"), "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All keys in one call get the same stamp, because Now is read once.
    ''' </summary>
    Public Shared Sub UpdateVersionKeys(ByVal fileKeys As String())
        Try
            ModCommon.OMDB.UpdateDriveFileVersionKey(fileKeys, Now.ToString("yyyyMMddHHmmssfff"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Formats a Date as ISO 8601 text. The String overload further down parses the other way
    ''' through the same library call.
    ''' </summary>
    Public Shared Function UTCFormatDate(ByVal dt As Date) As String
        Return BELREDOR.Packet.util.Time.ISO_8601Date(dt)
    End Function

    ''' <summary>
    ''' The "Z" in this pattern is copied literally and no time zone conversion happens, so dt must
    ''' already be UTC for the suffix to be accurate.
    ''' </summary>
    Public Shared Function UTCFormatDate3(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' With InvariantCulture the "/" separator always prints as "/" whatever the user's locale, for
    ''' example "yyyy/MM/dd HH:mm" in 24-hour time.
    ''' </summary>
    Public Shared Function UTCFormatDate4(ByVal dt As Date) As String
        Return dt.ToString("yyyy/MM/dd HH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function UTCFormatDate5(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function UTCFormatDate(ByVal dt As String) As Date
        Return BELREDOR.Packet.util.Time.ISO_8601Date(dt)
    End Function

    ''' <summary>
    ''' Chooses the text from the number of calendar days between dt and today. A difference of 0
    ''' gives only the time, such as "03:05 PM". A difference of 1 gives "Yesterday 03:05 PM". Any
    ''' other difference, including future dates (which give a negative difference), gives the
    ''' culture's short date followed by the time.
    ''' </summary>
    Public Shared Function ToFullDateTimeFormat(ByVal dt As Date) As String
        Dim hm As String = dt.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return hm
            Case 1
                Return String.Format("Yesterday {0}", hm)
            Case Else
                Return String.Format("{0} {1}", dt.ToShortDateString, hm)
        End Select
    End Function

    ''' <summary>
    ''' Uses the same day-difference rule as ToFullDateTimeFormat, but returns only the time for
    ''' today, only "Yesterday" for one day back, and only the short date otherwise.
    ''' </summary>
    Public Shared Function ToShortDateTimeFormat(ByVal dt As Date) As String
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return dt.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)
            Case 1
                Return "Yesterday"
            Case Else
                Return dt.ToShortDateString
        End Select
    End Function

    ''' <summary>
    ''' Moves a received file into the cache folder under its current file name, deleting any file
    ''' already there so the Move does not fail. It returns the new path, or Nothing after logging
    ''' if any step throws.
    ''' </summary>
    Public Shared Function MoveDriveFile(ByVal sourcePath As String, Optional ByVal isTrashFile As Boolean = False, Optional ByVal isVersionFile As Boolean = False) As String
        Try
            Dim tempFilePath As String = Path.Combine(IIf(isTrashFile OrElse isVersionFile, APP_TEMP_DRIVE_TEMP_PATH, APP_TEMP_DRIVE_PATH), IO.Path.GetFileName(sourcePath))
            If IO.File.Exists(tempFilePath) Then IO.File.Delete(tempFilePath)
            IO.File.Move(sourcePath, tempFilePath)
            Return tempFilePath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes expired drive files. Each expired file's cached copy, named key_name under
    ''' APP_TEMP_DRIVE_PATH, is deleted first, and then all their rows are removed in one database
    ''' call by file key. A Nothing or empty list returns before anything is touched.
    ''' </summary>
    Public Shared Sub DeleteExpiredFiles()
        Try
            Dim delFiles As BELREDOR.OMDB.DTO.DriveFiles() = ModCommon.OMDB.GetExpiredDriveFiles
            If delFiles Is Nothing OrElse delFiles.Count = 0 Then Return

            For Each f As BELREDOR.OMDB.DTO.DriveFiles In delFiles
                Func.DeleteFile(Path.Combine(APP_TEMP_DRIVE_PATH, String.Format("{0}_{1}", f.FileKey, f.FileName)))
            Next

            ModCommon.OMDB.DeleteDriveFiles(delFiles.Select(Function(f) f.FileKey).ToArray)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Application admins always pass. With a role code, owner-only actions need "O", "R" is always
    ''' refused, and any other code passes, so "W" is allowed unless isOwnerOnly is set. Without a
    ''' role, the answer is whether the current user is an admin of the room. On an exception, the
    ''' function falls through and returns the Boolean default, False.
    ''' </summary>
    Public Shared Function CheckHavePermission(ByVal roomKey As String, Optional ByVal role As String = "", Optional ByVal isOwnerOnly As Boolean = False) As Boolean
        Try
            If Not PLUGIN_HOST.IsAmAdmin() Then
                If Not String.IsNullOrEmpty(role) Then
                    If isOwnerOnly AndAlso role <> "O" Then Return False
                    If role = "R" Then Return False
                Else
                    If Not UserServices.IsCurrentUserChatroomAdmin(roomKey) Then Return False
                End If
            End If

            Return True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a localised role label. Admins always get an empty string. A role code maps "O", "W"
    ''' and "R" to Owner, Write and Read, and any other code gives empty. Without a code but with a
    ''' room and a creator id above 0, the label is Owner when the current user created the item
    ''' (matched by id or by name) or is the room admin, and Read otherwise. On an exception, the
    ''' result is Nothing.
    ''' </summary>
    Public Shared Function GetRoleDescription(ByVal role As String, Optional ByVal roomKey As String = "", Optional ByVal createdBy As Long = 0, Optional ByVal createdByName As String = "") As String
        Try
            Dim strRole As String = String.Empty

            If Not PLUGIN_HOST.IsAmAdmin() Then
                If Not String.IsNullOrEmpty(role) Then
                    Select Case role
                        Case "O"
                            strRole = ChangeLanguageForText("Owner")
                        Case "W"
                            strRole = ChangeLanguageForText("Write")
                        Case "R"
                            strRole = ChangeLanguageForText("Read")
                    End Select
                ElseIf Not String.IsNullOrEmpty(roomKey) AndAlso createdBy > 0 Then
                    Dim user As UserInfo = UserServices.GetCurrentUser()
                    If createdBy = user.UserId OrElse createdByName = user.Name OrElse UserServices.IsCurrentUserChatroomAdmin(roomKey) Then
                        strRole = ChangeLanguageForText("Owner")
                    Else
                        strRole = ChangeLanguageForText("Read")
                    End If
                End If
            End If
            Return strRole

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lets the user save a copy of a cached file. The dialog suggests the name with everything up
    ''' to the first underscore removed, which drops the key prefix added by the cache naming. %20
    ''' and other escapes are decoded, so "K_my%20file.txt" becomes "my file.txt". The copy
    ''' overwrites the chosen target, and cancelling the dialog does nothing.
    ''' </summary>
    Public Shared Sub DownloadFileToLocal(ByVal filePath As String)
        Try
            Dim afPath As String = ConvertFileUriToLocalPath(filePath)

            If IO.File.Exists(afPath) Then
                Dim fn As String = IO.Path.GetFileName(filePath)
                If fn.IndexOf("_") > -1 Then fn = fn.Substring(fn.IndexOf("_") + 1)

                Dim ext As String = Path.GetExtension(filePath)
                Using sk As System.Windows.Forms.SaveFileDialog = New System.Windows.Forms.SaveFileDialog
                    sk.Filter = "All files (*.*) |*.*"
                    sk.FilterIndex = 2
                    sk.RestoreDirectory = True
                    sk.FileName = Uri.UnescapeDataString(fn.Replace("%20", " "))

                    If sk.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                        IO.File.Copy(afPath, sk.FileName, True)
                    End If
                End Using
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class

End Namespace
