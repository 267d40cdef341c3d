' Moves an event's attached files between this client and the server, one file at a time. For
' sending, the first constructor splits a semicolon list into a per-instance queue. SendFromQueue
' copies each file into the event's calendar folder and starts a FileTransfer, and OnFileCompleted
' calls SendFromQueue again until the queue is empty, at which point the task is added. For
' receiving, the IQ constructor attaches to the open form whose GroupChatKey matches the message
' id, and a completed PSF transfer moves the file into the calendar folder and takes the next
' entry from a shared download queue. The download queue and _isDownloadAll are Shared, so every
' form's download requests go through one queue, and all form updates are marshalled onto the
' form's thread.
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.Packet
Imports BELREDOR.User

Public Class EventFileWorker
    ''' <summary>
    ''' Set only by the sending constructor; its GroupChatKey names the calendar subfolder, and a
    ''' RemoteServerID above zero marks a remote send.
    ''' </summary>
    Private _pTaskArg As OTProjectTaskArgs
    ''' <summary>
    ''' The one active transfer for this worker; RemoveFileHandlers sets it back to Nothing.
    ''' </summary>
    Private _fTransfer As FileTransfer
    Private _eventForm As AddMeeting
    ''' <summary>
    ''' Paths still waiting to be sent; SendFromQueue sets this to Nothing once the last one is
    ''' done.
    ''' </summary>
    Private _filesQueue As New Queue(Of String)
    ''' <summary>
    ''' Shared, so download requests from every form run one after another through this single
    ''' queue.
    ''' </summary>
    Private Shared _downloadFilesQueue As New Queue(Of String)

    ''' <summary>
    ''' Name without folder of the file being transferred; used as the key for page progress updates
    ''' and matched by DeleteFile.
    ''' </summary>
    Private _fileName As String
    ''' <summary>
    ''' Last progress value pushed to the page, so repeated values are skipped.
    ''' </summary>
    Private _prevProgress As Long

    ' Pre Condition: to send file
    Public Sub New(ByVal eventForm As AddMeeting, ByVal pTaskArg As OTProjectTaskArgs, ByVal files As String)
        Try
            _eventForm = eventForm
            _pTaskArg = pTaskArg

            ' Blank entries are dropped, e.g. "a.doc;;b.pdf;" queues two paths.
            Dim fileList() = files.Split(New Char() {";"c}, System.StringSplitOptions.RemoveEmptyEntries)
            For Each f In fileList
                _filesQueue.Enqueue(f)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Pre Condition: to receive file
    Public Sub New(ByVal iq As packet.protocol.client.IQ)
        Try
            ' Compared against each open form's GroupChatKey; if no form matches, no transfer is
            ' created and this instance stays idle.
            Dim messageID = iq.GetAttribute("messageid")

            ' get the relative event form
            Dim eventForm As AddMeeting
            For Each key In GetMeetingKeys()
                eventForm = GetMeeting(key)
                If eventForm.GroupChatKey = messageID Then
                    _eventForm = eventForm
                    RemoveFileHandlers()
                    _fTransfer = New FileTransfer
                    _fTransfer.Init(iq)
                    _fileName = _fTransfer.FileName
                    AddFileHandlers()
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called once by the owner to start sending, then again from OnFileCompleted after each
    ''' finished transfer; ReminderActions.AddEvent therefore runs only after every queued file has
    ''' been handled.
    ''' </summary>
    Public Sub SendFromQueue()
        Try
            If _filesQueue.Count = 0 Then
                ReminderActions.AddEvent(_pTaskArg)
                _filesQueue = Nothing
                Return
            End If

            ' _fileName is taken from the path before quote decoding, so the page sees the name
            ' exactly as it was queued.
            Dim fPath = _filesQueue.Dequeue

            ' assign current sending file
            _fileName = System.IO.Path.GetFileName(fPath)

            ' decode any single quotes
            fPath = DecodeEscapeSingleQuotes(fPath)

            ' Blank or missing entries are skipped by recursing to the next one; a queue of only
            ' missing files ends in the AddEvent branch.
            If String.IsNullOrEmpty(fPath) OrElse Not System.IO.File.Exists(fPath) Then
                SendFromQueue()
                Return
            End If

            ' reset the prev progress
            _prevProgress = 0
            ' Detaches the previous transfer before replacing it, so its late events cannot reach
            ' this worker.
            RemoveFileHandlers()
            ' Keeps a local copy under CALENDAR_PATH\GroupChatKey, the same folder that
            ' DeleteEventFile later clears.
            CopyEventFile(fPath)
            _fTransfer = New FileTransfer
            ' Only the user key, path, GroupChatKey, the remote flag (RemoteServerID > 0) and the
            ' server id come from this worker; the other positional arguments are fixed literals.
            _fTransfer.Init(userservices.GetCurrentUser.JKey,
                        fPath,
                        "",
                        True,
                        _pTaskArg.GroupChatKey,
                        False, "", "",
                        1, "",
                        True, "",
                        False, "", "", "", "",
                         False, False, False, False, False, False, False, False,
                        #1/1/1900#, "", "", "", False, "", False,
                        (_pTaskArg.RemoteServerID > 0), True, False, False, "", "", False,
                        _pTaskArg.RemoteServerID)
            ' Handlers are attached only after Init, to the new transfer.
            AddFileHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Target is CALENDAR_PATH\MessageID\name-of-OrgFileName; if MessageID or the name climbs out,
    ''' for example "..\..", the move is logged and abandoned and the downloaded file stays where it
    ''' is.
    ''' </summary>
    Private Sub MoveReceivedFile()
        Try
            ' Event movement
            Dim saveDir = System.IO.Path.Combine(CALENDAR_PATH, _fTransfer.MessageID)
            Dim evtFile = System.IO.Path.Combine(saveDir, System.IO.Path.GetFileName(_fTransfer.OrgFileName))
            If Not IsWithinFolder(CALENDAR_PATH, saveDir) OrElse Not IsWithinFolder(saveDir, evtFile) Then
                LogData(New System.IO.IOException("Received file path is outside the calendar folder."))
                Return
            End If
            CreateDir(saveDir)
            ' An earlier copy with the same name is replaced.
            If System.IO.File.Exists(evtFile) = True Then System.IO.File.Delete(evtFile)
            ' Copies from the transfer's own path and then deletes that source, passing the same
            ' fixed date to both lookups.
            System.IO.File.Copy(_fTransfer.GetFullPath(#1/1/1900#), evtFile)
            System.IO.File.Delete(_fTransfer.GetFullPath(#1/1/1900#))

            ' Single downloads open the file at once; download-all runs without opening each one.
            If _isDownloadAll = False Then
                OpenURL(evtFile)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths to absolute form and strips trailing separators, then accepts equality
    ''' or a prefix of base plus separator, ignoring case; with base C:\Cal, target C:\Calendar2\x
    ''' is rejected because it does not start with "C:\Cal\".
    ''' </summary>
    Private Shared Function IsWithinFolder(ByVal baseDir As String, ByVal target As String) As Boolean
        ' An empty base resolves to the current directory.
        If String.IsNullOrEmpty(baseDir) Then baseDir = "."
        Dim basePath = System.IO.Path.GetFullPath(baseDir).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        Dim fullTarget = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(target), ".", target)).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        Return String.Equals(fullTarget, basePath, StringComparison.OrdinalIgnoreCase) OrElse
            fullTarget.StartsWith(basePath & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

#Region "  File  "

    Private Sub AddFileHandlers()
        Try
            AddHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            AddHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            AddHandler _fTransfer.FileStatus, AddressOf OnFileStatusChange
            AddHandler _fTransfer.FileSize, AddressOf OnFileSize
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Also clears _fTransfer, so any code that reads the transfer must run before this.
    ''' </summary>
    Private Sub RemoveFileHandlers()
        Try
            If _fTransfer Is Nothing Then Return

            RemoveHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            RemoveHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler _fTransfer.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _fTransfer.FileSize, AddressOf OnFileSize
            _fTransfer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Delegate Sub InvokeProgressCallback(ByVal val As Short)
    ''' <summary>
    ''' Raised on the transfer's thread; the duplicate check runs before marshalling, so a repeated
    ''' value never costs an Invoke.
    ''' </summary>
    Private Sub OnFileProgress(ByVal val As Short)
        Try
            ' validate previous progress
            If _prevProgress = val Then Return
            If IsValidForm() = False Then Return

            If _eventForm.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _eventForm.Invoke(d, New Object() {val})
            Else
                ' assign last progress value
                _prevProgress = val
                ' The page script receives the file name and percent as a string array.
                _eventForm.webMeeting.Document.InvokeScript("updatefileprogress", New String() {_fileName, val})
            End If
        Catch ex As Exception
            ' A form disposed during Invoke detaches the handlers; any other error here is dropped
            ' without logging.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandlers()
            End If
        End Try
    End Sub

    Delegate Sub InvokeStatusChangeCallback(ByVal status As String)
    ''' <summary>
    ''' Confirms the form is still live, which detaches handlers if it is gone, and re-invokes on
    ''' the form's thread.
    ''' </summary>
    Private Sub OnFileStatusChange(ByVal status As String)
        Try
            If IsValidForm() = False Then Return

            If _eventForm.InvokeRequired Then
                Dim d As New InvokeStatusChangeCallback(AddressOf OnFileStatusChange)
                _eventForm.Invoke(d, New Object() {status})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Delegate Sub InvokeFizeSizeChangeCallback(ByVal size As Long)
    ''' <summary>
    ''' Same form check and thread marshalling as the status handler, carrying the reported size.
    ''' </summary>
    Private Sub OnFileSize(ByVal size As Long)
        Try
            If IsValidForm() = False Then Return

            If _eventForm.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
                _eventForm.Invoke(d, New Object() {size})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Delegate Sub InvokeCompletedCallback()
    ''' <summary>
    ''' PSF transfers take the receive path and every other type takes the send path; on the receive
    ''' path MoveReceivedFile must run before RemoveFileHandlers because it reads _fTransfer, which
    ''' that call clears.
    ''' </summary>
    Private Sub OnFileCompleted()
        Try
            If IsValidForm() = False Then Return

            If _eventForm.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _eventForm.Invoke(d)
            Else
                If _fTransfer.FType = BELREDOR.File.FileType.PSF Then
                    ' Forces the page to 100 percent before the file is moved.
                    _eventForm.webMeeting.Document.InvokeScript("updatefileprogress", New String() {_fileName, 100})

                    'move the event
                    MoveReceivedFile()

                    RemoveFileHandlers()
                    ' The next shared download uses this form's remote server id.
                    DownloadFileFromQueue(_eventForm.RemoteServerID)
                Else
                    RemoveFileHandlers()
                    ' Continues the per-instance send chain with the next queued path.
                    SendFromQueue()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' checks for existing members
    Private Function IsValidForm() As Boolean
        Dim isValid As Boolean = True
        If _eventForm Is Nothing Then isValid = False
        If isValid AndAlso _eventForm.IsDisposed Then isValid = False
        If isValid = False Then RemoveFileHandlers()
        Return isValid
    End Function

#End Region

    ''' <summary>
    ''' Overwrites any existing file of the same name in the event folder.
    ''' </summary>
    Private Sub CopyEventFile(ByVal fPath As String)
        Try
            Dim saveDir = System.IO.Path.Combine(CALENDAR_PATH, _pTaskArg.GroupChatKey)
            CreateDir(saveDir)
            Dim evtFile = System.IO.Path.Combine(saveDir, System.IO.Path.GetFileName(fPath))
            If System.IO.File.Exists(evtFile) = True Then System.IO.File.Delete(evtFile)
            System.IO.File.Copy(fPath, evtFile)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the name part of fileName is used, so a full path and a bare name reach the same file.
    ''' </summary>
    Private Sub DeleteEventFile(ByVal fileName As String)
        Try
            Dim evtFile = System.IO.Path.Combine(System.IO.Path.Combine(CALENDAR_PATH, _pTaskArg.GroupChatKey), System.IO.Path.GetFileName(fileName))
            If System.IO.File.Exists(evtFile) = True Then System.IO.File.Delete(evtFile)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the name is the active transfer, the transfer is closed and its local copy removed;
    ''' otherwise every queued path with that file name, in any folder, is filtered out of the
    ''' pending queue.
    ''' </summary>
    Public Sub DeleteFile(ByVal fileName As String)
        Dim fName = fileName
        Try
            If Me._fileName = fName Then
                ' close and delete file
                _fTransfer.CloseFile(True)
                DeleteEventFile(fName)
            Else
                ' remove files which is not container in queue list
                _filesQueue = New Queue(Of String)(_filesQueue.Where(Function(f) System.IO.Path.GetFileName(f) <> fName))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The null checks cover the state after sending ends, when the queue is Nothing, and the state
    ''' between transfers, when the transfer is.
    ''' </summary>
    Public Sub DeleteAllFiles()
        Try
            ' close and delete file
            If _fTransfer IsNot Nothing Then _fTransfer.CloseFile(True)

            ' clear the list
            If _filesQueue IsNot Nothing Then _filesQueue.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "  Static files  "

    ''' <summary>
    ''' Each semicolon-separated entry is resolved directly under CALENDAR_PATH, so entries carry
    ''' their event subfolder, e.g. key\name.
    ''' </summary>
    Public Shared Sub DeleteEventFiles(ByVal fileName As String)
        Try
            Dim evtFile As String
            Dim fileList() = fileName.Split(New Char() {";"c}, System.StringSplitOptions.RemoveEmptyEntries)
            For Each fName In fileList
                evtFile = System.IO.Path.Combine(CALENDAR_PATH, fName)
                If System.IO.File.Exists(evtFile) = True Then System.IO.File.Delete(evtFile)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the GroupChatKeys for the given task ids and removes each event folder; an empty id
    ''' array returns at once.
    ''' </summary>
    Public Shared Sub DeleteEventAllFiles(ByVal taskIDs() As Long, ByVal source As String)
        Try
            If taskIDs.Count = 0 Then Return
            DeleteEventFolders((New OTProjectTask).GetGroupChatKeyByTaskID(OTDB, taskIDs, source, 0).ToArray)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one folder under CALENDAR_PATH per key.
    ''' </summary>
    Public Shared Sub DeleteEventFolders(ByVal aGroupChatKeys() As String)
        Try
            If aGroupChatKeys Is Nothing OrElse aGroupChatKeys.Count = 0 Then Return

            For Each evtID In aGroupChatKeys
                DeleteDir(System.IO.Path.Combine(CALENDAR_PATH, evtID))
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "  Download all  "

    ''' <summary>
    ''' Overwritten by every SendDownloadFileRequest, so a single request clears download-all mode
    ''' and MoveReceivedFile opens the received file.
    ''' </summary>
    Private Shared _isDownloadAll As Boolean
    Public Shared Sub DownloadAllFiles(ByVal files As String, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim fileList() = files.Split(New Char() {";"c}, System.StringSplitOptions.RemoveEmptyEntries)
            For Each f In fileList
                _downloadFilesQueue.Enqueue(f)
            Next
            DownloadFileFromQueue(remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each entry's parent folder name becomes the group key, e.g. "abc\report.pdf" sends key "abc"
    ''' and file "report.pdf"; when the queue runs dry in download-all mode, every form's
    ''' download-all button is re-enabled.
    ''' </summary>
    Public Shared Sub DownloadFileFromQueue(Optional ByVal remoteServerID As Long = 0)
        Try
            If _downloadFilesQueue.Count = 0 Then
                If _isDownloadAll = True Then
                    ToggleDownloadAllButton(1)
                End If
                Return
            End If

            Dim fPath = _downloadFilesQueue.Dequeue

            SendDownloadFileRequest(System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(fPath)),
                                   System.IO.Path.GetFileName(fPath),
                                   True,
                                   remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a chat message addressed to the current user's own key, carrying the group key in
    ''' "gkey" and the file name in the body; "rsid" is added only when the server id is above zero.
    ''' </summary>
    Public Shared Sub SendDownloadFileRequest(ByVal groupChatKey As String, ByVal fileName As String, Optional ByVal isDownloadAll As Boolean = False, Optional ByVal remoteServerID As Long = 0)
        Try
            ' assign download all request 
            _isDownloadAll = isDownloadAll

            Dim m As New packet.protocol.client.Message
            m.To = userservices.GetCurrentUser.JKey
            m.Type = packet.protocol.client.MessageType.chat
            m.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            m.SetAttribute("cmd", 123)
            m.SetAttribute("gkey", groupChatKey)
            m.SetAttribute("pluginid", PLUGIN_ID)
            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If
            m.Body = fileName
            userservices.SendMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a reply with an empty body is handled, as a missing file: the matching form shows a
    ''' status, and in download-all mode the queue advances so one missing file does not stall the
    ''' rest.
    ''' </summary>
    Public Shared Sub DownloadFileResponse(ByVal m As packet.protocol.client.Message)
        Try
            If String.IsNullOrEmpty(m.Body) = False Then Return

            Dim groupChatKey = m.GetAttribute("gkey")
            Dim eventForm As AddMeeting
            For Each key In GetMeetingKeys()
                eventForm = GetMeeting(key)
                If eventForm.GroupChatKey = groupChatKey Then
                    'not validated file
                    eventForm.UpdateStatus(ChangeLanguageForText("File does not exists!"))

                    If _isDownloadAll = True Then
                        DownloadFileFromQueue(eventForm.RemoteServerID)
                    End If

                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the value to the enabledownloadall page script of every open meeting form.
    ''' </summary>
    Private Shared Sub ToggleDownloadAllButton(ByVal val As Short)
        Try
            For Each key In GetMeetingKeys()
                GetMeeting(key).webMeeting.Document.InvokeScript("enabledownloadall", New String() {val})
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
