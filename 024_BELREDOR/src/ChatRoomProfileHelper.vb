Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports BELREDOR.Packet
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMUser

''' <summary>
''' Photos for one company's chat rooms live in one folder, with a copy of each under a Small
''' subfolder. All files share the same photo key as their file name.
''' </summary>
Public Class ChatRoomProfileHelper

    ''' <summary>
    ''' Builds Photos\&lt;companyID&gt;\ChatRoom under gPROFILEPATH and calls CreateDir on it before
    ''' returning it, so every caller that deletes, copies or zips photos gets the folder already
    ''' created.
    ''' </summary>
    Private Shared Function GetProfilePath(companyID As Long)
        Dim cmnPath As String
        cmnPath = Path.Combine(gPROFILEPATH, $"Photos\{companyID}\ChatRoom")
        CreateDir(cmnPath)
        Return cmnPath
    End Function

    ''' <summary>
    ''' Reads the photo key stored for the room and passes it to the three-argument overload. Any
    ''' exception is logged through AppendFile and is not rethrown.
    ''' </summary>
    Public Shared Sub DeleteUserProfile(companyID As Long, roomKey As String)
        Try
            Dim photoKey As String = gLS.GetChatRoomPhotoKey(roomKey)
            DeleteUserProfile(companyID, roomKey, photoKey)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub DeleteUserProfile(companyID As Long, roomKey As String, photoKey As String)
        Try
            ' A null or empty key means the room has no recorded photo, so there is nothing to
            ' delete.
            If String.IsNullOrEmpty(photoKey) Then
                Return
            End If
            Dim photoPath As String = GetProfilePath(companyID)

            ' Each file is deleted only if it exists, so a room with only one of the two copies is
            ' still handled without an exception.
            Dim bigFilePath As String = Path.Combine(photoPath, photoKey)
            If File.Exists(bigFilePath) Then
                File.Delete(bigFilePath)
            End If

            Dim smallFilePath As String = Path.Combine(photoPath, "Small", photoKey)
            If File.Exists(smallFilePath) Then
                File.Delete(smallFilePath)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Its signature lets it be attached to FileRouter.OfflineFileWritten. It moves a received room
    ''' photo into the company folder under a new key, records that key and announces it with a
    ''' PHOTO message.
    ''' </summary>
    Public Shared Sub ProcessDownloadProfile(fleRouter As FileRouter, companyID As Short, from As String, [to] As String, filename As String, orgFilename As String)
        Try

            If gTrace Then
                TraceLog.Write("ProcessDownloadProfile: " & from & "," & [to])
            End If

            ' Detaches itself from the router's event, so each subscription handles at most one
            ' written file.
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf ProcessDownloadProfile

            If Not File.Exists(filename) Then
                Return
            End If
            Dim newPhotoKey As String = Split(Path.GetFileName(filename), "@D@")(1)
            Dim photoPath As String = GetProfilePath(companyID)
            Dim newFilePath As String = Path.Combine(photoPath, newPhotoKey)
            ' The old files are deleted before the stored key is replaced. The delete looks the
            ' key up by room, so reversing the order would look up the new key and leave the old
            ' photo behind.
            DeleteUserProfile(companyID, [to])
            gLS.UpdateChatRoomPhotoKey([to], newPhotoKey)
            ' File.Copy does not overwrite, so an existing file with the new key makes the copy
            ' throw after the key has already been stored.
            File.Copy(filename, newFilePath)
            File.Delete(filename)
            ' The announcement carries mt=3, the profile-picture command and the new key as its
            ' body. It is addressed to the room JID, with a From built from the room and the
            ' sender.
            Dim m As New protocol.client.Message With {
                .Type = protocol.client.MessageType.PHOTO
            }
            m.SetAttribute("mt", 3)
            m.SetAttribute("cmd", CommandValue.cvPROFILE_PICTURE)
            m.Body = newPhotoKey
            m.[To] = CreateJID([to])
            m.From = CreateJID([to], from)
            gCSCon.Send(m)

        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub RequestDownloadRoomProfile(cUser As BELREDOR.OMUser.User, m As protocol.client.Message)

        Try

            If gTrace Then
                TraceLog.Write("RequestDownloadRoomProfile: " & m.ToString)
            End If

            ' The requester's user name is the default session id, and the session id is also the
            ' base of the zip name.
            Dim toJID As String = m.From.User
            Dim companyID As Long = gCOMPANYID
            Dim rooms As String = String.Empty
            Dim sessionId As String = m.GetAttribute("sid")

            ' A cid attribute overrides gCOMPANYID. Long.TryParse writes 0 on failure, so a
            ' malformed cid selects company 0, not the default.
            If m.HasAttribute("cid") Then
                Long.TryParse(m.GetAttribute("cid"), companyID)
            End If

            If String.IsNullOrEmpty(sessionId) Then
                sessionId = toJID
            End If

            ' The incoming body is the comma-separated list of room keys to pack.
            Dim zipResult As String = MakeZipFile(companyID, sessionId, m.Body)

            If Not String.IsNullOrEmpty(zipResult) Then
                m.Body = Path.GetFileName(zipResult)
            End If

            m.Swap()
            m.Body = String.Empty
            cUser.Send(m)

            ' When no zip was made, zipResult is empty and File.Exists returns False, so only the
            ' reply is sent and no file is offered.
            If Not File.Exists(zipResult) Then
                Return
            End If

            ' The file is opened only to read its length for the transfer offer. The stream is
            ' disposed once the offer has been sent.
            Using ff = File.OpenRead(zipResult)
                Dim si As OfflineFileSIInfo = New OfflineFileSIInfo() With {
                    .FromJid = m.To,
                    .ToJid = m.To,
                    .SilentMode = True,
                    .Filename = Path.GetFileName(zipResult),
                    .FullPath = zipResult,
                    .OfflineEvent = False,
                    .FileLength = ff.Length,
                    .IsDownloadRoomProfile = True,
                    .CustomFolder = "Temp\DownloadRoomProfile",
                    .SessionID = sessionId
                }

                SSActions.SendSiIq(cUser, si, Nothing)
            End Using
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the existing photo of each listed room into a temporary folder, zips that folder and
    ''' returns the zip path. It returns an empty string when no photo was found or an error
    ''' occurred.
    ''' </summary>
    Public Shared Function MakeZipFile(companyID As Long, fromUser As String, rooms As String) As String
        Dim result As String = String.Empty
        Try
            Dim chatRoomPath As String = GetProfilePath(companyID)
            ' For example, fromUser "alice" at 14:05:09 gives "Palice140509". Two requests for the
            ' same user in the same second share the folder and zip name.
            Dim downloadFileName As String = "P" & Path.GetFileName(fromUser) & Now.ToString("HHmmss")
            Dim tempPath As String = Path.Combine(gTempPath, downloadFileName)
            Dim availableRooms = Split(rooms, ",")

            Dim photoFile As String
            Dim photoCount As Short = 0
            Dim allRooms() As BELREDOR.CALTANIA.DTO.ChatRoom = gLS.GetChatRoomList(CInt(companyID), availableRooms)
            Dim noPhotoKeys As New List(Of String)

            'create the result path which will be returned
            result = Path.Combine(gTempPath, $"{downloadFileName}.zip")

            ' Removes any leftover folder with the same name so that File.Copy, which does not
            ' overwrite, starts on an empty folder.
            DeleteDir(tempPath)
            CreateDir(tempPath)

            For Each room In allRooms
                If Not String.IsNullOrEmpty(room.PhotoKey) Then
                    photoFile = Path.Combine(chatRoomPath, room.PhotoKey)
                    If File.Exists(photoFile) = True Then
                        ' The count is taken before CopyFile runs, and CopyFile only logs its own
                        ' failures. A failed copy therefore still counts toward creating the zip.
                        photoCount += 1
                        CopyFile(photoFile, tempPath, room.RoomKey)
                    Else
                        ' A room whose key points to a missing file gets its stored key cleared,
                        ' so later requests stop looking for that file.
                        noPhotoKeys.Add(room.RoomKey)
                    End If
                End If
            Next

            If noPhotoKeys.Count > 0 Then
                gLS.ClearChatRoomPhotoKey(noPhotoKeys.ToArray)
            End If

            If photoCount > 0 Then
                Dim fz As New FastZip
                ' The tag tells fastzip the sub folder exists
                fz.CreateZip(result, tempPath, False, String.Empty, String.Empty)
            Else
                result = String.Empty
            End If

            DeleteDir(tempPath)

        Catch ex As Exception
            AppendFile(ex)
            result = String.Empty
        End Try
        Return result
    End Function

    Private Shared Sub CopyFile(sourceFullPath As String, tempPath As String, roomKey As String)
        Try
            ' Names the copy "<roomKey>@D@<photo file name>", using the same marker that
            ' ProcessDownloadProfile splits on.
            Dim targetPath As String = Path.Combine(tempPath, $"{roomKey}@D@{Path.GetFileName(sourceFullPath)}")
            File.Copy(sourceFullPath, targetPath)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

End Class
