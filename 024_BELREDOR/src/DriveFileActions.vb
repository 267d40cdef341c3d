Imports System.IO
Imports Newtonsoft.Json
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' The drive requests of the client (023) and the drive download (DriveController). Files are stored under
''' gDRIVEPATH\companyID\[file_path]; a deleted file goes to gDRIVEPATH\companyID\Trash\owner\yyyy-MM\[folder]\key\name
''' (the month and folder the client sends back to restore or remove it) and is removed for good after TrashDays.
''' Answers carry the request's attributes back with a JSON body ({"DriveFiles":[...]} for lists).
''' </summary>
Public Class DriveFileActions
    Public Const PermissionMessage As String = "You do not have permission to access this file"
    Private Const TrashDays As Integer = 30

    Private Shared ReadOnly Property DriveRoot As String
        Get
            Return Path.Combine(gDRIVEPATH, CStr(gLS.GetFirstCompanyID()))
        End Get
    End Property

    Private Shared Function TrashRoot(ownerKey As String) As String
        Return Path.Combine(DriveRoot, "Trash", ownerKey)
    End Function

    ''' <summary>The drive the request is about: a room when it is addressed to a conference, else the sender's own.</summary>
    Private Shared Sub Target(u As User, e As Message, ByRef userID As Long, ByRef roomKey As String)
        userID = u.User_Id
        roomKey = String.Empty
        If e.To IsNot Nothing AndAlso e.To.Server IsNot Nothing AndAlso e.To.Server.StartsWith("conference.") Then roomKey = e.To.Bare
    End Sub

    Private Shared Sub Reply(u As User, c As XmppConnection, e As Message, body As Object)
        e.Body = If(TypeOf body Is String, CStr(body), JsonConvert.SerializeObject(body))
        e.Swap()
        If c IsNot Nothing Then c.Send(e) Else u.Send(e)
    End Sub

    ''' <summary>The rows as the client reads them: a folder (a row without a stored file) with no name and its own path as its folder.</summary>
    Private Shared Function AsList(files As IEnumerable(Of DTO.DriveFiles)) As Object
        Return New With {.DriveFiles = files.Select(Function(f) New DTO.ExportDriveFiles With {.UserID = f.UserID, .RoomKey = f.RoomKey, .FileKey = f.FileKey,
            .FileName = If(String.IsNullOrEmpty(f.FilePath), "", f.FileName), .ModifiedBy = f.ModifiedBy, .ModifiedDate = f.ModifiedDate, .CreatedBy = f.CreatedBy, .FileSize = f.FileSize,
            .SubFolder = If(String.IsNullOrEmpty(f.FilePath), f.FileKey, f.SubFolder), .Role = f.Role, .IsSharedAll = f.IsSharedAll, .VersionKey = f.VersionKey, .CreatedName = gLS.GetUserDisplayName(f.CreatedBy), .ModifiedName = gLS.GetUserDisplayName(f.ModifiedBy)}).ToList()}
    End Function

    ''' <summary>One page (tmsg, after the file key mid) of a folder, filtered by name (sval), ordered by orderby/ordertype.</summary>
    Public Shared Sub ProcessDriveFiles(u As User, c As XmppConnection, e As Message)
        Try
            Dim userID As Long, roomKey As String = Nothing
            Target(u, e, userID, roomKey)
            ' The shared-with-me view asks as the user -1.
            Dim files = If(e.To IsNot Nothing AndAlso e.To.User = "-1", gLS.GetDriveSharedFiles(userID), gLS.GetDriveFiles(userID, roomKey, e.GetAttribute("folder"))).AsEnumerable()
            Dim search = e.GetAttribute("sval")
            If Not String.IsNullOrEmpty(search) Then files = files.Where(Function(f) f.FileName.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0)
            files = If(e.GetAttribute("orderby") = "name", files.OrderBy(Function(f) f.FileName), files.OrderByDescending(Function(f) f.ModifiedDate))
            If e.GetAttribute("ordertype") = "asc" Xor e.GetAttribute("orderby") = "name" Then files = files.Reverse()
            Dim lastKey = e.GetAttribute("mid")
            If Not String.IsNullOrEmpty(lastKey) Then files = files.SkipWhile(Function(f) f.FileKey <> lastKey).Skip(1)
            Dim count As Integer
            If Integer.TryParse(e.GetAttribute("tmsg"), count) AndAlso count > 0 Then files = files.Take(count)
            Reply(u, c, e, AsList(files.ToList()))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>The sub-folders of a folder (a move's destinations), one page after the folder name mid.</summary>
    Public Shared Sub ProcessDriveFilesMove(u As User, c As XmppConnection, e As Message)
        Try
            Dim userID As Long, roomKey As String = Nothing
            Target(u, e, userID, roomKey)
            Dim folders = gLS.GetDriveFiles(userID, roomKey, e.GetAttribute("folder")).Where(Function(f) String.IsNullOrEmpty(f.FilePath)).OrderBy(Function(f) f.FileName).AsEnumerable()
            Dim lastName = e.GetAttribute("mid")
            If Not String.IsNullOrEmpty(lastName) Then folders = folders.SkipWhile(Function(f) f.FileName <> lastName).Skip(1)
            Dim count As Integer
            If Integer.TryParse(e.GetAttribute("tmsg"), count) AndAlso count > 0 Then folders = folders.Take(count)
            Reply(u, c, e, AsList(folders.ToList()))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>The versions of the file (body: its key), as the client reads them: "path&lt;&lt;date&lt;&lt;modifier's id&lt;&lt;size" joined by "||", with fname and hash.</summary>
    Public Shared Sub ProcessDriveFileVersions(u As User, c As XmppConnection, e As Message)
        Try
            Dim versions = gLS.GetDriveFileVersions(e.Body)
            e.SetAttribute("hash", e.Body)
            If versions.Count > 0 Then e.SetAttribute("fname", versions(0).FileName)
            Reply(u, c, e, String.Join("||", versions.Select(Function(f) String.Join("<<", f.FilePath, f.ModifiedDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture),
                                                                                     f.ModifiedBy, f.FileSize))))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub ProcessDriveFileVersionKey(u As User, c As XmppConnection, e As Message)
        Try
            Dim f = gLS.GetDriveFile(e.Id)
            Reply(u, c, e, If(f Is Nothing, String.Empty, f.VersionKey))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>Only the owner may let everybody share the file (body "1") or stop it.</summary>
    Public Shared Sub ProcessDriveFileAllowShare(u As User, c As XmppConnection, e As Message)
        Try
            Dim f = gLS.GetDriveFile(e.Id)
            If f Is Nothing OrElse f.CreatedBy <> u.User_Id Then
                e.SetAttribute("err", PermissionMessage)
            Else
                gLS.UpdateDriveFileSharedAll(f.FileKey, e.Body = "1")
            End If
            Reply(u, c, e, e.Body)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The file changes of the drive: "createfolder" keeps the folder in the body (its path) as a row without a stored
    ''' file; "renamefolder" renames the folder (folder) to the body; "movefile" puts the file (Id) into the folder in the
    ''' body; "renamefile" renames it to the body; "sharedusers" answers who shares it and "addsharedusers" sets who
    ''' does (body: the share window's JSON list of users and groups with their roles).
    ''' </summary>
    Public Shared Sub ProcessDriveFileAction(u As User, c As XmppConnection, e As Message)
        Try
            Dim userID As Long, roomKey As String = Nothing
            Target(u, e, userID, roomKey)
            Select Case e.GetAttribute("dtype")
                Case "restore"
                    RestoreDriveFile(u, e)
                    Reply(u, c, e, e.Body)
                    Return
                Case "createfolder"
                    Dim parent = If(e.Body.Contains("\"), e.Body.Substring(0, e.Body.LastIndexOf("\"c)), "")
                    gLS.AddDriveFile(New DTO.DriveFiles With {.UserID = If(roomKey = "", userID, 0), .RoomKey = roomKey, .FileKey = e.Body, .FileName = LastPart(e.Body), .FilePath = "",
                        .SubFolder = parent, .FolderLevel = If(parent = "", 0, parent.Split("\"c).Length), .ModifiedBy = userID, .ModifiedDate = Now, .CreatedBy = userID, .IsSharedAll = False, .VersionKey = ""})
                    Reply(u, c, e, e.Body)
                    Return
                Case "renamefolder"
                    gLS.RenameDriveFolder(userID, roomKey, e.GetAttribute("folder"), e.Body)
                    Reply(u, c, e, e.Body)
                    Return
            End Select
            Dim f = gLS.GetDriveFile(If(e.Id, e.GetAttribute("hash")))
            If f Is Nothing Then
                e.SetAttribute("err", "File does not exists")
            ElseIf f.CreatedBy <> u.User_Id AndAlso f.UserID <> u.User_Id AndAlso String.IsNullOrEmpty(f.RoomKey) Then
                e.SetAttribute("err", PermissionMessage)
            Else
                Select Case e.GetAttribute("dtype")
                    Case "movefile"
                        gLS.MoveDriveFile(f.FileKey, e.Body)
                    Case "renamefile"
                        For Each p In gLS.RenameDriveFile(f.FileKey, e.Body)
                            If File.Exists(Path.Combine(DriveRoot, p.Key)) Then File.Move(Path.Combine(DriveRoot, p.Key), Path.Combine(DriveRoot, p.Value))
                        Next
                    Case "sharedusers"
                        Reply(u, c, e, gLS.GetDriveSharedUsers(f.FileKey))
                        Return
                    Case "addsharedusers"
                        Dim users = JsonConvert.DeserializeObject(Of DTO.DriveSharedUsers())(e.Body)
                        gLS.AddDriveSharedUsers(f.FileKey, users, f.UserID, f.RoomKey)
                        Reply(u, c, e, New With {.SharedUserCount = users.Length, .Role = f.Role})
                        Return
                    Case "versionrestore"
                        ' The version named fname becomes the newest one again.
                        Dim v = gLS.GetDriveFileVersions(f.FileKey).FirstOrDefault(Function(x) LastPart(x.FilePath) = e.GetAttribute("fname"))
                        If v Is Nothing Then
                            e.SetAttribute("err", "File does not exists")
                        Else
                            v.ModifiedDate = Now
                            v.ModifiedBy = u.User_Id
                            gLS.AddDriveFile(v)
                        End If
                End Select
            End If
            Reply(u, c, e, e.Body)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the file (body: its key) to the trash; with "trash" set, removes the trashed file (yearmonth, folder,
    ''' fname) for good.
    ''' </summary>
    Public Shared Sub DeleteDriveFile(u As User, c As XmppConnection, e As Message)
        Try
            If e.HasAttribute("trash") Then
                Dim trashed = TrashedPath(u, e.GetAttribute("yearmonth"), e.GetAttribute("folder"), e.Body, e.GetAttribute("fname"))
                If File.Exists(trashed) Then Directory.Delete(Path.GetDirectoryName(trashed), True)
            Else
                Dim f = gLS.GetDriveFile(e.Body)
                If f Is Nothing Then
                    e.SetAttribute("err", "File does not exists")
                ElseIf f.CreatedBy <> u.User_Id AndAlso f.UserID <> u.User_Id AndAlso String.IsNullOrEmpty(f.RoomKey) Then
                    e.SetAttribute("err", PermissionMessage)
                Else
                    Dim stored = Path.Combine(DriveRoot, If(f.FilePath, ""))
                    If File.Exists(stored) Then
                        Dim target = Path.Combine(TrashRoot(CStr(f.CreatedBy)), Now.ToString("yyyy-MM"), If(f.SubFolder, ""), f.FileKey)
                        Directory.CreateDirectory(target)
                        File.Move(stored, Path.Combine(target, f.FileName))
                        File.SetLastWriteTime(Path.Combine(target, f.FileName), Now)
                    End If
                    gLS.DeleteDriveFile(f.FileKey)
                End If
            End If
            Reply(u, c, e, e.Body)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>The user's trashed files (Trash\owner\yyyy-MM\folder\key\name), newest first, one page of tmsg after the key mid.</summary>
    Public Shared Sub ProcessDriveTrashFiles(u As User, c As XmppConnection, e As Message)
        Try
            Dim root = TrashRoot(CStr(u.User_Id))
            Dim files = If(Directory.Exists(root), New DirectoryInfo(root).GetFiles("*", SearchOption.AllDirectories), {}).
                OrderByDescending(Function(f) f.LastWriteTime).Select(Function(f) New DTO.DriveFiles With {.FileKey = f.Directory.Name, .FileName = f.Name, .FilePath = f.FullName,
                    .SubFolder = String.Join("\", f.Directory.Parent.FullName.Substring(root.Length + 1).Split(Path.DirectorySeparatorChar).Skip(1)), .ModifiedDate = f.LastWriteTime,
                    .FileSize = f.Length, .CreatedBy = u.User_Id, .ModifiedBy = u.User_Id, .IsSharedAll = False})
            Dim lastKey = e.GetAttribute("mid")
            If Not String.IsNullOrEmpty(lastKey) Then files = files.SkipWhile(Function(f) f.FileKey <> lastKey).Skip(1)
            Dim count As Integer
            If Integer.TryParse(e.GetAttribute("tmsg"), count) AndAlso count > 0 Then files = files.Take(count)
            Reply(u, c, e, AsList(files.ToList()))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>The last part of a path the client writes with backslashes.</summary>
    Private Shared Function LastPart(p As String) As String
        Return If(p, "").Split("\"c).Last()
    End Function

    Private Shared Function TrashedPath(u As User, yearMonth As String, folder As String, fileKey As String, fileName As String) As String
        Return Path.Combine({TrashRoot(CStr(u.User_Id)), yearMonth}.Concat(If(folder, "").Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)).Concat({fileKey, fileName}).ToArray())
    End Function

    ''' <summary>
    ''' Puts a trashed file (body: owner\key\name as the list shows it; yearmonth, folder) back into its folder of the
    ''' user's drive, as the newest version of its key.
    ''' </summary>
    Private Shared Sub RestoreDriveFile(u As User, e As Message)
        Dim parts = If(e.Body, "").Split("\"c)
        Dim key = If(parts.Length > 1, parts(parts.Length - 2), ""), name = parts.Last()
        Dim trashed = TrashedPath(u, e.GetAttribute("yearmonth"), e.GetAttribute("folder"), key, name)
        If Not File.Exists(trashed) Then
            e.SetAttribute("err", "File does not exists")
            Return
        End If
        Dim filePath = String.Join("\", u.User_Id, key, name)
        Dim stored = Path.Combine(DriveRoot, CStr(u.User_Id), key, name)
        Directory.CreateDirectory(Path.GetDirectoryName(stored))
        File.Move(trashed, stored)
        Directory.Delete(Path.GetDirectoryName(trashed), True)
        gLS.AddDriveFile(New DTO.DriveFiles With {.UserID = u.User_Id, .RoomKey = "", .FileKey = key, .FileName = name, .FilePath = filePath, .SubFolder = e.GetAttribute("folder"),
            .ModifiedBy = u.User_Id, .ModifiedDate = Now, .CreatedBy = u.User_Id, .FileSize = New FileInfo(stored).Length, .VersionKey = Now.ToString("yyyyMMddHHmmssfff"), .IsSharedAll = False})
    End Sub

    ''' <summary>
    ''' A drive file's download request (DOWNLOAD_FILE with drivefile; the file key as its id): the server offers the
    ''' stored file to the user, silent as the server's other downloads (the client takes it at once), marked as a drive download of that key.
    ''' </summary>
    Public Shared Sub SendDriveFile(e As Message)
        Try
            Dim f = gLS.GetDriveFile(e.Id)
            If f Is Nothing Then Return
            Dim stored = String.Empty, err = String.Empty
            CheckDriveFileExists(f.FilePath, stored, err)
            If Not String.IsNullOrEmpty(err) Then Return
            SSActions.SendSiIq(Nothing, New OfflineFileSIInfo With {.FromJid = e.To, .ToJid = e.From, .FullPath = stored, .Filename = f.FileName, .FileLength = New FileInfo(stored).Length,
                .CompanyID = CInt(gCOMPANYID), .OrginalHash = f.FileKey, .PluginID = e.GetAttribute("pluginid"), .IsDriveFile = True, .IsDownloadFile = True, .DriveVersionKey = f.VersionKey, .SilentMode = True})
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>A drive file the server takes from a user: where it is written and the row it becomes.</summary>
    Private Class DriveUpload
        Public Sid As String
        Public File As DTO.DriveFiles
    End Class

    Private Shared ReadOnly _uploads As New Dictionary(Of String, DriveUpload)

    ''' <summary>
    ''' A drive file's offer (SI with drivefile, to the user's own drive or a room's) is taken by the server: the
    ''' accept it returns picks the bytestream method; the file (a new key, or a new version of orghash with
    ''' drivemodifyfile) comes on the switching-server connection that brings the offer's hash.
    ''' </summary>
    Public Shared Function AcceptDriveFile(iq As IQ, si As advanced.SI) As IQ
        Dim userID = CLng(iq.From.User)
        Dim roomKey = If(iq.To IsNot Nothing AndAlso iq.To.Server.StartsWith("conference."), iq.To.Bare, "")
        Dim key = If(iq.HasAttribute("drivemodifyfile"), iq.GetAttribute("orghash"), iq.GetAttribute("hash"))
        Dim current = gLS.GetDriveFile(key)
        Dim versionKey = Now.ToString("yyyyMMddHHmmssfff")
        Dim subFolder = If(current IsNot Nothing, current.SubFolder, If(iq.GetAttribute("folder"), ""))
        Dim file As New DTO.DriveFiles With {.UserID = If(roomKey = "", userID, 0), .RoomKey = roomKey, .FileKey = key, .FileName = si.File.Name,
            .FilePath = String.Join("\", If(roomKey = "", CStr(userID), roomKey), key, versionKey & "_" & si.File.Name), .SubFolder = subFolder,
            .FolderLevel = If(subFolder = "", 0, subFolder.Split("\"c).Length), .ModifiedBy = userID, .CreatedBy = If(current IsNot Nothing, current.CreatedBy, userID),
            .FileSize = si.File.Size, .VersionKey = versionKey, .IsSharedAll = current IsNot Nothing AndAlso current.IsSharedAll}
        SyncLock _uploads
            _uploads(iq.GetAttribute("hash")) = New DriveUpload With {.Sid = si.Id, .File = file}
        End SyncLock
        Dim accept As New advanced.SIIq(IqType.result) With {.Id = iq.Id, .From = iq.To, .To = iq.From}
        accept.SI.Id = si.Id
        Dim method As New x.Field With {.Var = "stream-method"}
        method.AddValue("http://jabber.org/protocol/bytestreams")
        Dim data As New x.Data With {.Type = x.XDataFormType.submit}
        data.AddField(method)
        accept.SI.FeatureNeg = New advanced.FeatureNeg With {.Data = data}
        Return accept
    End Function

    ''' <summary>The sender's stream hosts for a drive file the server takes: the server's own relay is the one used.</summary>
    Public Shared Function AnswerDriveFileStreamHosts(iq As IQ) As IQ
        Dim bs = TryCast(iq.Query, advanced.ByteStream)
        If bs Is Nothing Then Return Nothing
        SyncLock _uploads
            If Not _uploads.Values.Any(Function(u) u.Sid = bs.Sid) Then Return Nothing
        End SyncLock
        Dim relay = bs.GetStreamHosts().FirstOrDefault(Function(h) h.Jid IsNot Nothing AndAlso h.Jid.Bare.ToLower() = ServiceDiscoItems.Streamer)
        If relay Is Nothing Then Return Nothing
        Dim used As New advanced.ByteStreamIq(IqType.result) With {.Id = iq.Id, .From = iq.To, .To = iq.From}
        used.Query.Sid = bs.Sid
        used.Query.StreamHostUsed = New advanced.StreamHostUsed(relay.Jid)
        Return used
    End Function

    ''' <summary>
    ''' The connection that brings a drive upload's hash: its bytes are written to the drive; once the offered size
    ''' has come the file is kept as the newest version of its key.
    ''' </summary>
    Public Shared Function TakeDriveFile(c As OMConnection, hash As String) As Boolean
        Dim up As DriveUpload = Nothing
        SyncLock _uploads
            If Not _uploads.TryGetValue(hash, up) Then Return False
            _uploads.Remove(hash)
        End SyncLock
        Dim stored = Path.Combine({DriveRoot}.Concat(up.File.FilePath.Split("\"c)).ToArray())
        SSActions.ReceiveUpload(c, stored, up.File.FileSize, Sub()
                                                             up.File.ModifiedDate = Now
                                                             gLS.AddDriveFile(up.File)
                                                         End Sub)
        Return True
    End Function

    ''' <summary>Removes trashed files older than TrashDays (daily timer).</summary>
    Public Shared Sub DeleteExpiredDriveTrashFiles()
        Try
            Dim root = Path.Combine(DriveRoot, "Trash")
            If Not Directory.Exists(root) Then Return
            For Each f In New DirectoryInfo(root).GetFiles("*", SearchOption.AllDirectories).Where(Function(x) x.LastWriteTime < Now.AddDays(-TrashDays))
                f.Delete()
            Next
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>The drive file with this key or stored path (DriveController's download); owner gets its owner's user id.</summary>
    Public Shared Function GetDriveFile(fileKeyOrPath As String, ByRef owner As String, isVersion As Boolean) As DTO.DriveFiles
        Dim f = gLS.GetDriveFile(fileKeyOrPath)
        If f IsNot Nothing Then owner = CStr(f.UserID)
        Return f
    End Function

    ''' <summary>physicalPath is the stored file's place on disk; err tells when it is missing.</summary>
    Public Shared Sub CheckDriveFileExists(filePath As String, ByRef physicalPath As String, ByRef err As String)
        physicalPath = Path.Combine(DriveRoot, If(filePath, ""))
        If Not File.Exists(physicalPath) Then
            err = "File does not exists"
            physicalPath = String.Empty
        End If
    End Sub
End Class
