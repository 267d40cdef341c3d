Imports System.IO
Imports System.Drawing.Imaging
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Stores, replaces and bundles user profile photos as JPEG files under
''' gPROFILEPATH\Photos\&lt;company&gt;, with 38x38 copies in a Small subfolder. Photo records in
''' gLS are kept in step, and user info is broadcast after changes.
''' </summary>
Public Class UserProfileHelper

    ''' <summary>
    ''' Removes only the full-size and small image files of the user's current photo record. The
    ''' record itself stays, and nothing happens if the user has no record.
    ''' </summary>
    Public Shared Sub DeleteUserProfile(ByVal companyID As Long, ByVal userID As Long)
        Try
            Dim photoFolder As String = Path.Combine(gPROFILEPATH, String.Format("Photos\{0}", companyID))
            Dim photo As BELREDOR.CALTANIA.DTO.Photo = gLS.GetPhoto(userID)
            If photo Is Nothing Then
                Exit Sub
            End If
            Dim photoFile As String = Path.Combine(photoFolder, String.Format("{0}.jpg", photo.PhotoKey))
            If File.Exists(photoFile) Then
                File.Delete(photoFile)
            End If
            Dim smallFile As String = Path.Combine(photoFolder, "Small", String.Format("{0}.jpg", photo.PhotoKey))
            If File.Exists(smallFile) Then
                File.Delete(smallFile)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Function CheckUserProfileExists(ByVal companyID As Long, ByVal userID As Long, ByVal photoKey As String) As Boolean
        Try
            ' Checks the full-size file only. On an exception the result keeps its default, False.
            CheckUserProfileExists = File.Exists(Path.Combine(gPROFILEPATH, String.Format("Photos\{0}", companyID), String.Format("{0}.jpg", photoKey)))
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Public Shared Sub ProcessDownloadProfile(ByVal fleRouter As BELREDOR.OMUser.FileRouter, ByVal companyID As Short, ByVal [from] As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)
        Try
            ' Detaching first means this handler runs once per subscription, even if a later step
            ' throws.
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf ProcessDownloadProfile
            If Not File.Exists(filename) Then
                Exit Sub
            End If
            Dim photoKey As String = Split(Path.GetFileNameWithoutExtension(filename), "@D@")(1)
            Dim photoFolder As String = Path.Combine(gPROFILEPATH, String.Format("Photos\{0}", companyID))
            Dim photoFile As String = Path.Combine(photoFolder, String.Format("{0}.jpg", photoKey))
            Dim senderID As Long = modCommon.UserID([from])
            Dim photo As BELREDOR.CALTANIA.DTO.Photo
            Dim jpegFormat As ImageFormat = ImageFormat.Jpeg
            ' Called before AddPhoto, so its lookup runs against the record stored before this
            ' upload and removes those older files.
            DeleteUserProfile(companyID, senderID)
            photo = New BELREDOR.CALTANIA.DTO.Photo
            photo.UserID = senderID
            photo.PhotoFormat = jpegFormat.ToString()
            photo.PhotoKey = photoKey
            gLS.AddPhoto(photo)
            ' File.Copy without overwrite throws if a file with this key already exists. The
            ' incoming file is removed only after the copy succeeds.
            File.Copy(filename, photoFile)
            File.Delete(filename)
            Dim smallFile As String = Path.Combine(photoFolder, "Small", String.Format("{0}.jpg", photoKey))
            BELREDOR.ValvaTec.Func.DeleteFile(smallFile)
            ' The thumbnail is rebuilt from the stored copy; any stale small file was deleted just
            ' before.
            ImageHandler.Resize(photoFile, 38, 38, smallFile)
            Dim dbUser As BELREDOR.CALTANIA.DTO.User = gLS.GetUser(senderID)
            If dbUser IsNot Nothing Then
                ' The broadcast uses the caret-separated layout
                ' DisplayName^JID^GroupName^PhotoKey, the same one
                ' ProcessRemoteServerUserProfileFile sends.
                Dim userInfo As String = dbUser.DisplayName & "^" & [from] & "^" & dbUser.GroupName & "^" & photoKey
                CSActions.UpdateUserToAll(Nothing, userInfo, False)
            End If
            SendProfileToRemoteServerInternalMessage(senderID)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only users linked to a plugin are sent anything. The body holds the path from MakeZipFile,
    ''' with the user ID as both name part and user list, so the zip carries just this user's photo,
    ''' or is empty when no photo file exists.
    ''' </summary>
    Public Shared Sub SendProfileToRemoteServerInternalMessage(ByVal userID As Long)
        Try
            If Not PluginAction.IsUserLinkedToPlugin(userID) Then Exit Sub

            Dim msg As New BELREDOR.Packet.protocol.client.Message
            msg.Id = CStr(userID)
            msg.Type = BELREDOR.Packet.protocol.client.MessageType.PluginMST
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 258)
            msg.SetAttribute("rscmd", 16)
            msg.Body = MakeZipFile(gCOMPANYID, CStr(userID), CStr(userID))

            PluginAction.SendInternalMessage(msg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub ProcessDownloadRemoteServerProfiles(ByVal fleRouter As BELREDOR.OMUser.FileRouter, ByVal companyID As Short, ByVal [from] As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)
        Try
            ' Uses the same one-shot detach as ProcessDownloadProfile. The sender JID's user part
            ' names the remote server, and unknown senders are ignored.
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf ProcessDownloadRemoteServerProfiles
            Dim rs As RemoteServer = RSCollection.GetRemoteServer(CreateJID([from]).User)
            If rs Is Nothing Then
                Exit Sub
            End If
            ProcessRemoteServerUserProfileFile(rs.RemoteServerID, filename)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks a remote server's photo zip and matches each image to a local user of that server.
    ''' It stores the images, records all photos in one batch and broadcasts the updated users.
    ''' </summary>
    Public Shared Sub ProcessRemoteServerUserProfileFile(ByVal remoteServerID As Long, ByVal filename As String)
        Dim extractPath As String
        Dim users As BELREDOR.CALTANIA.DTO.User()
        Dim user As BELREDOR.CALTANIA.DTO.User
        Dim parts As String()
        Dim photos As List(Of BELREDOR.CALTANIA.DTO.Photo)
        Dim photo As BELREDOR.CALTANIA.DTO.Photo
        Dim jpegFormat As ImageFormat
        Dim photoFolder As String, destFile As String
        Dim updatedUsers As List(Of BELREDOR.CALTANIA.DTO.User)
        Dim sourceFile As String
        Try
            Dim remoteUserID As Long
            If Not File.Exists(filename) Then
                Exit Sub
            End If
            Dim zip As New FastZip
            ' Extracts beside the zip into a folder named after it, so "C:\t\P1.zip" goes to
            ' "C:\t\P1", always overwriting existing files.
            extractPath = Path.Combine(Path.GetDirectoryName(filename), Path.GetFileNameWithoutExtension(filename))
            zip.ExtractZip(filename, extractPath, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)
            If Not Directory.Exists(extractPath) Then
                Exit Sub
            End If
            Dim files As String() = Directory.GetFiles(extractPath)
            users = gLS.GetUserListByRemoteServerID(remoteServerID)
            photos = New List(Of BELREDOR.CALTANIA.DTO.Photo)
            jpegFormat = ImageFormat.Jpeg
            photoFolder = Path.Combine(gPROFILEPATH, String.Format("Photos\{0}", gCOMPANYID))
            updatedUsers = New List(Of BELREDOR.CALTANIA.DTO.User)
            For Each sourceFile In files
                ' Entry names follow CopyFile's "<userID>_<photoKey>.jpg" pattern, so "42_K9.jpg"
                ' gives remote user 42 and key "K9". A non-numeric prefix parses to 0 and the file
                ' is skipped. A name with no underscore makes parts(1) throw, which ends the whole
                ' run in the handler.
                parts = Split(Path.GetFileNameWithoutExtension(sourceFile), "_")
                Long.TryParse(parts(0), remoteUserID)
                If remoteUserID <> 0 Then
                    user = users.Where(Function(ru) ru.RemoteServerID = remoteServerID AndAlso ru.RemoteUserID = remoteUserID).FirstOrDefault()
                    If user IsNot Nothing Then
                        user.Photo = parts(1)
                        updatedUsers.Add(user)
                        destFile = Path.Combine(photoFolder, String.Format("{0}.jpg", user.Photo))
                        ' Runs per user before AddPhotos, so old image files are found through the
                        ' record that existed before this batch.
                        DeleteUserProfile(gCOMPANYID, user.UserID)
                        photo = New BELREDOR.CALTANIA.DTO.Photo
                        photo.UserID = user.UserID
                        photo.PhotoFormat = jpegFormat.ToString()
                        photo.PhotoKey = user.Photo
                        photos.Add(photo)
                        File.Copy(sourceFile, destFile)
                    End If
                End If
            Next
            ' Records and broadcasts happen only when at least one image matched; matching image
            ' files were already copied inside the loop.
            If photos.Count > 0 Then
                gLS.AddPhotos(photos)
                For Each user In updatedUsers
                    If String.IsNullOrEmpty(user.UserKey) Then
                        ' Users without a key get "<UserID>@ " so the broadcast string still has a
                        ' value in its second field.
                        user.UserKey = String.Format("{0}@ ", user.UserID)
                    End If
                    Dim userInfo As String = user.DisplayName & "^" & user.UserKey & "^" & user.GroupName & "^" & user.Photo
                    CSActions.UpdateUserToAll(Nothing, userInfo, False)
                Next
            End If
            ' Cleanup of the zip and extraction folder is reached only when every earlier step
            ' succeeded.
            File.Delete(filename)
            Directory.Delete(extractPath, True)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers a photo request. Body lists comma-separated user IDs or "-1" for all, "cid"
    ''' optionally picks the company, and "sid" names the zip, defaulting to the sender's user name.
    ''' The reply goes back with an empty body, then the zip follows as a silent file transfer.
    ''' </summary>
    Public Shared Sub RequestDownloadUserProfile(ByVal cUser As BELREDOR.OMUser.User, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Dim fromUser As String
        Dim companyID As Long = gCOMPANYID
        Try
            fromUser = m.From.User
            Dim zipFile As String = String.Empty
            Dim sessionID As String = m.GetAttribute("sid")
            If m.HasAttribute("cid") Then
                ' A "cid" that fails to parse leaves companyID at 0, not gCOMPANYID.
                Long.TryParse(m.GetAttribute("cid"), companyID)
            End If
            If String.IsNullOrEmpty(sessionID) Then
                sessionID = fromUser
            End If
            zipFile = MakeZipFile(companyID, sessionID, m.Body)
            If Not String.IsNullOrEmpty(zipFile) Then
                m.Body = Path.GetFileName(zipFile)
            End If
            ' After Swap the original sender is m.To, so both JIDs of the transfer below point at
            ' the requester.
            m.Swap()
            m.Body = String.Empty
            cUser.Send(m)
            ' An empty zipFile (no photo files found, or an error) fails this check, so only the
            ' empty reply is sent.
            If Not File.Exists(zipFile) Then
                Exit Sub
            End If
            ' The stream is opened only to report the file length to the transfer.
            Using fs As FileStream = File.OpenRead(zipFile)
                SSActions.SendSiIq(cUser, New OfflineFileSIInfo With {.FromJid = m.To, .ToJid = m.To, .SilentMode = True, .Filename = Path.GetFileName(zipFile), .FullPath = zipFile, .OfflineEvent = False, .FileLength = fs.Length, .IsDownloadProfile = True, .CustomFolder = "Temp\DownloadProfile", .SessionID = sessionID}, Nothing)
            End Using
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an existing profile zip between the given JIDs as a silent transfer, without a custom
    ''' folder or session. Missing files are ignored.
    ''' </summary>
    Public Shared Sub SendRemoteServerUserProfile(ByVal cUser As BELREDOR.OMUser.User, ByVal fromJID As BELREDOR.Packet.Jid, ByVal toJID As BELREDOR.Packet.Jid, ByVal profilePath As String)
        Try
            If Not File.Exists(profilePath) Then
                Exit Sub
            End If
            Using fs As FileStream = File.OpenRead(profilePath)
                SSActions.SendSiIq(cUser, New OfflineFileSIInfo With {.FromJid = fromJID, .ToJid = toJID, .SilentMode = True, .Filename = Path.GetFileName(profilePath), .FullPath = profilePath, .OfflineEvent = False, .FileLength = fs.Length, .IsDownloadProfile = True}, Nothing)
            End Using
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the requested photos into a uniquely named temp folder and zips it. Returns the zip
    ''' path, or an empty string when no photo file was found or an error occurred.
    ''' </summary>
    Public Shared Function MakeZipFile(ByVal companyID As Long, ByVal fromUser As String, ByVal users As String) As String
        Dim zipFile As String = String.Empty
        Dim photoFolder As String, tempName As String, tempPath As String
        Dim fileCount As Short
        Try
            photoFolder = Path.Combine(Path.Combine(gPROFILEPATH, "Photos"), CStr(companyID))
            ' For example, fromUser "alice" at 14:05:09.123 gives "Palice140509123".
            ' Path.GetFileName keeps only the last path segment of fromUser.
            tempName = "P" & Path.GetFileName(fromUser) & Now.ToString("HHmmssfff")
            tempPath = Path.Combine(gTEMPPATH, tempName)
            Dim userList As String() = Split(users, ",")
            Dim photos As BELREDOR.CALTANIA.DTO.Photo()
            Dim photoFile As String
            Dim missingUsers As New List(Of Long)
            ' "-1" selects every stored photo; otherwise "5,7" is split into {"5","7"} for
            ' GetPhotos.
            If users = "-1" Then
                photos = gLS.GetAllPhotos()
            Else
                photos = gLS.GetPhotos(userList)
            End If
            zipFile = Path.Combine(gTEMPPATH, String.Format("{0}.zip", tempName))
            DeleteDir(tempPath)
            CreateDir(tempPath)
            For Each photo As BELREDOR.CALTANIA.DTO.Photo In photos
                photoFile = Path.Combine(photoFolder, String.Format("{0}.jpg", photo.PhotoKey))
                If File.Exists(photoFile) Then
                    fileCount += 1S
                    CopyFile(photoFile, tempPath, photo.UserID)
                Else
                    ' Records whose image file is gone are collected, and their photo entries are
                    ' removed below.
                    missingUsers.Add(photo.UserID)
                End If
            Next
            If missingUsers.Count > 0 Then
                gLS.DeleteUsersPhoto(missingUsers.ToArray())
            End If
            If fileCount > 0 Then
                ' Zips only the top level of the temp folder, with no file or directory filter.
                Call New FastZip().CreateZip(zipFile, tempPath, False, String.Empty, String.Empty)
            Else
                zipFile = String.Empty
            End If
            DeleteDir(tempPath)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
            zipFile = String.Empty
        End Try
        Return zipFile
    End Function

    Private Shared Sub CopyFile(ByVal sourceFullPath As String, ByVal tempPath As String, ByVal userId As Long)
        Try
            ' Prefixes the user ID so the receiver can map the file back: user 42 with "K9.jpg"
            ' becomes "42_K9.jpg".
            Dim destFile As String = Path.Combine(tempPath, String.Format("{0}_{1}", userId, Path.GetFileName(sourceFullPath)))
            File.Copy(sourceFullPath, destFile)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

End Class
