Imports System.IO
Imports BELREDOR.OMLS
Imports BELREDOR.OMUser

Public Class CalendarFiles
    ''' <summary>
    ''' Calendar attachments live in one folder per key under this root. The path is built from the
    ''' process's current directory each time it is read, so changing that directory at runtime
    ''' moves the root.
    ''' </summary>
    Private Shared ReadOnly Property RootPath As String
        Get
            Return System.IO.Path.Combine(Environment.CurrentDirectory, "CalendarFiles")
        End Get
    End Property

    Private Shared Function IsUnderRoot(ByVal fullPath As String) As Boolean
        ' The root is given exactly one trailing separator before the prefix test. A sibling such
        ' as "CalendarFilesX" therefore fails, and so does the root itself, which has no trailing
        ' separator. GetFullPath resolves ".." first, so "..\x" fails as well, and case is
        ' ignored.
        Dim root As String = Path.GetFullPath(RootPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(fullPath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The gkey attribute picks the folder under the root and the body names the file. The
    ''' requester always gets the swapped message back, and a silent file transfer starts only when
    ''' the file exists.
    ''' </summary>
    Public Shared Sub RequestDownloadFile(ByVal cUser As BELREDOR.OMUser.User, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim sessionid As String = m.GetAttribute("sid")
            Dim msgID As String = m.GetAttribute("gkey")
            Dim orgFileName As String = m.Body
            ' If orgFileName is rooted, Path.Combine returns it unchanged; the IsUnderRoot check
            ' below then blanks it.
            Dim fullPath As String = Path.Combine(RootPath, msgID, orgFileName)
            If Not File.Exists(fullPath) Then
                ' Stored names may be shortened, so two shorter forms are tried. The first keeps
                ' 50 base characters plus the extension: a 70-character base plus ".pdf" becomes
                ' its first 50 characters plus ".pdf".
                If Path.GetFileNameWithoutExtension(orgFileName).Length > 50 Then
                    orgFileName = String.Format("{0}{1}", Left(Path.GetFileNameWithoutExtension(orgFileName), 50), Path.GetExtension(orgFileName))
                    fullPath = Path.Combine(RootPath, msgID, orgFileName) 'Group chat key
                    If Not File.Exists(fullPath) Then
                        ' The second form applies only when the first is still missing and longer
                        ' than 60 characters, which needs an extension over ten characters (50 +
                        ' 11 = 61). It takes the first 60 characters, then "...", then the
                        ' extension again.
                        If orgFileName.Length > 60 Then
                            orgFileName = String.Format("{0}...{1}", Left(orgFileName, 60), Path.GetExtension(orgFileName))
                            fullPath = Path.Combine(RootPath, msgID, orgFileName) 'Group chat key
                        End If
                    End If
                End If
            End If
            ' A blank path makes both File.Exists checks below return False, so an outside file is
            ' reported as missing and never sent.
            If Not IsUnderRoot(fullPath) Then fullPath = String.Empty
            ' From must be set before Swap so the reply has an address on both sides.
            If m.From Is Nothing Then m.From = m.To
            ' A missing file is reported by moving the requested name into the fname attribute and
            ' sending an empty body.
            If Not File.Exists(fullPath) Then
                m.SetAttribute("fname", m.Body)
                m.Body = String.Empty
            End If
            m.Swap()
            cUser.Send(m)

            If Not File.Exists(fullPath) Then Exit Sub

            ' The stream is opened only to read the length, and it stays open until SendSiIq
            ' returns. Both FromJid and ToJid take the post-swap To.
            Using fs As FileStream = File.OpenRead(fullPath)
                Dim soiFO As New OfflineFileSIInfo With {.FromJid = m.To, .ToJid = m.To, .SilentMode = True, .Filename = Path.GetFileName(fullPath), .FullPath = fullPath, .OfflineEvent = False,
                    .FileLength = fs.Length, .IsDownloadCalendarFile = True, .CustomFolder = "Temp\CalendarFiles", .SessionID = sessionid, .PluginID = m.GetAttribute("pluginid"), .MessageID = msgID, .IsLogFile = True}
                SSActions.SendSiIq(cUser, soiFO, Nothing)
            End Using
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub DownloadFile(ByVal fleRouter As FileRouter, ByVal companyID As Short, ByVal from As String, ByVal [to] As String, ByVal filename As String, ByVal orgFilename As String)
        Try
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf DownloadFile
            If Not File.Exists(filename) Then Exit Sub
            Dim sarr As String() = Split(Path.GetFileName(filename), "@D@")
            Dim savename = sarr(1)
            If Not String.IsNullOrEmpty(orgFilename) AndAlso orgFilename.IndexOf("@D@") = -1 Then
                savename = orgFilename
            End If
            ' The target folder is the router's FileDescription under the root. An existing target
            ' is deleted first, and the source is removed only after the copy succeeds.
            Dim savePath As String = Path.Combine(RootPath, fleRouter.FileDescription)
            Dim savefilename As String = Path.Combine(savePath, savename)
            If Not IsUnderRoot(savefilename) Then Exit Sub
            modCommon.CreateDir(savePath)
            If File.Exists(savefilename) Then File.Delete(savefilename)

            File.Copy(filename, savefilename)
            File.Delete(filename)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Duplicate group chat
    ''' </summary>
    Public Shared Sub CopyDuplicateAttachments(ByVal tInfo As BELREDOR.plugin.TaskInfo)
        Try
            ' Both keys are required; the source folder is the duplicated event's and the target
            ' is the new event's.
            If tInfo Is Nothing OrElse String.IsNullOrEmpty(tInfo.GroupChatKey) OrElse String.IsNullOrEmpty(tInfo.DuplicateGroupChatKey) Then
                Exit Sub
            End If
            Dim pathCopy As String = Path.Combine(RootPath, tInfo.DuplicateGroupChatKey)
            Dim pathPaste As String = Path.Combine(RootPath, tInfo.GroupChatKey)
            If Not String.IsNullOrEmpty(tInfo.AttachmentFiles) Then
                Dim arrTemp As String() = tInfo.AttachmentFiles.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                'CREATE FOLDER AFTER DUPLICATE EVENT
                modCommon.CreateDir(pathPaste)
                Dim filePath As String
                For Each temp In arrTemp
                    filePath = Path.Combine(pathCopy, temp)
                    ' A name is skipped unless both its source and target resolve under the root.
                    If Not IsUnderRoot(filePath) OrElse Not IsUnderRoot(Path.Combine(pathPaste, temp)) Then Continue For
                    If (File.Exists(filePath)) Then
                        ' File.Copy does not overwrite, so an existing target throws. The Catch
                        ' then logs it and stops copying the remaining names.
                        File.Copy(filePath, Path.Combine(pathPaste, temp))
                    End If
                Next
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removing temp files that no used anymore
    ''' </summary>
    ''' <param name="tInfo"></param>
    Public Shared Sub DeleteAttchments(ByVal tInfo As BELREDOR.plugin.TaskInfo)
        Try
            ' Only Nothing is rejected here. An empty key makes folderPath the root itself, which
            ' IsUnderRoot rejects, so the root is never deleted.
            If tInfo Is Nothing OrElse tInfo.GroupChatKey Is Nothing Then Exit Sub
            Dim folderPath As String = Path.Combine(RootPath, tInfo.GroupChatKey)
            Dim filePath As String
            If Not String.IsNullOrEmpty(tInfo.TempFile) Then
                ' TempFile holds ";"-separated names; empty entries are dropped.
                Dim arrTemp As String() = tInfo.TempFile.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each item In arrTemp
                    filePath = Path.Combine(folderPath, item)
                    If File.Exists(filePath) AndAlso IsUnderRoot(filePath) Then
                        File.Delete(filePath)
                    End If
                Next
            End If
            'DELETE THE FOLDER IF THERE IS NO ATTACHMENT IN THE EVENT
            If String.IsNullOrEmpty(tInfo.AttachmentFiles) AndAlso IsUnderRoot(folderPath) Then
                modCommon.DeleteDir(folderPath)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deleting attachment floder
    ''' </summary>
    ''' <param name="groupchatKey"></param>
    Public Shared Sub DeleteAttchmentFolder(ByVal groupchatKey As String)
        Try
            ' IsUnderRoot keeps a key such as ".." from deleting the root or anything outside it.
            If String.IsNullOrEmpty(groupchatKey) Then Exit Sub
            Dim folderPath As String = Path.Combine(RootPath, groupchatKey)
            If IsUnderRoot(folderPath) Then modCommon.DeleteDir(folderPath)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub DeleteFinishedEventFolders(ByVal aGroupChatKeys As String())
        Try
            ' Each key is handled by DeleteAttchmentFolder, which logs its own failures, so one
            ' bad key does not stop the rest.
            If aGroupChatKeys Is Nothing OrElse aGroupChatKeys.Count = 0 Then Exit Sub
            For Each groupchatKey As String In aGroupChatKeys
                DeleteAttchmentFolder(groupchatKey)
            Next
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

End Class
