Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.Packet

Namespace BELREDOR.Drive
''' <summary>
''' One instance either uploads a queue of files one at a time through UploadAllFiles, or follows a
''' single transfer passed to the second constructor. Progress is reported to the webDrive page
''' through script calls.
''' </summary>
Public Class FileWorker
    ''' <summary>
    ''' These delegates let transfer callbacks re-enter their method on the DriveFilesList UI thread
    ''' through Invoke.
    ''' </summary>
    Delegate Sub InvokeCompletedCallback()
    Delegate Sub InvokeProgressCallback(ByVal val As Short)
    Delegate Sub InvokeProgressFileName(ByVal text As String)

    Private _fileList As DriveFilesList
    ''' <summary>
    ''' _filesCount counts completed files and drives the "(n/total)" label.
    ''' </summary>
    Private _totalFiles, _filesCount As Short
    Private _isDirectory As Boolean
    ''' <summary>
    ''' Paths are stored as given, possibly escaped. The field is set to Nothing once the queue
    ''' drains.
    ''' </summary>
    Private _filesQueue As New Queue(Of String)
    Private _fileName As String
    ''' <summary>
    ''' The last percent sent to the page, used to drop repeated values.
    ''' </summary>
    Private _prevProgress As Long
    Private _fTransfer As FileTransfer
    Private _toJid As Jid
    Private _subFolder As String
    Private _dirKey As String
    Private _versionKey As String
    Private _dFileRole As String
    Private _isDownloadLocal As Boolean
    Private _remoteServerID As Long

    Public Sub New(ByVal fileList As DriveFilesList)
        _fileList = fileList
    End Sub

    ''' <summary>
    ''' Attaches to an existing transfer and shows its progress row, keyed by SaveHash, right away.
    ''' </summary>
    Public Sub New(ByVal fileList As DriveFilesList, ByVal fTransfer As FileTransfer, ByVal versionKey As String, ByVal toJid As Jid, Optional ByVal dFileRole As String = "", Optional ByVal isDownloadLocal As Boolean = False)
        Try
            _fileList = fileList
            _fTransfer = fTransfer
            _versionKey = versionKey
            _toJid = toJid
            _dFileRole = dFileRole
            _isDownloadLocal = isDownloadLocal
            AddFileHandlers(_fTransfer)
            _fileList.webDrive.Document.InvokeScript("showfileprogress", New String() {_fTransfer.SaveHash})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UploadAllFiles(ByVal toJid As Jid, ByVal files As String(), ByVal subFolder As String, Optional ByVal isDir As Boolean = False, Optional ByVal remoteServerID As Int64 = 0)
        Try
            _toJid = toJid
            _subFolder = subFolder
            _filesCount = 0
            _totalFiles = files.Count
            _isDirectory = isDir
            _remoteServerID = remoteServerID

            ' A folder upload adds one list entry with an empty name and hash, but only when there
            ' are files. Progress is then reported under the folder key instead of one row per
            ' file.
            If _isDirectory Then
                _dirKey = ConvertToFolderKey(_subFolder)
                If files.Count > 0 Then
                    Actions.AddFileToList(_fileList, "", "", _subFolder, 0, _isDirectory)
                End If
            End If

            For Each path As String In files
                ' The existence test uses the decoded path, but the original string is what gets
                ' queued.
                If IO.File.Exists(DecodeEscapeSingleQuotes(path)) Then _filesQueue.Enqueue(path)
            Next
            ' Starts only the first file. Each later file starts from OnFileCompleted.
            SendFromQueue()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SendFromQueue()
        Try
            ' Completion callbacks can arrive off the UI thread, so the call is marshalled before
            ' the queue or page is touched.
            If _fileList.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf SendFromQueue)
                _fileList.Invoke(d)
            Else
                If _filesQueue.Count = 0 Then
                    _filesQueue = Nothing
                    Exit Sub
                End If
                Dim path As String = _filesQueue.Dequeue
                _fileName = IO.Path.GetFileName(path)
                path = DecodeEscapeSingleQuotes(path)
                ' A file that vanished after being queued is skipped by recursing to the next
                ' path.
                If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then
                    SendFromQueue()
                    Exit Sub
                End If

                _prevProgress = 0
                ' Detaching from the previous transfer stops its late events from updating the new
                ' file's row.
                RemoveFileHandlers(_fTransfer)
                _fTransfer = New FileTransfer
                _fTransfer.Init(_toJid, path, _subFolder, True, "", False, "", "", 1, "", True, "", False, "", PLUGIN_ID, "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False, False, True, False, "", "", False, _remoteServerID)
                ' Joined before the page is told (a page without a document, as under Mono, throws there).
                AddFileHandlers(_fTransfer)

                If _isDirectory Then
                    Dim fileText As String
                    ' For the third of five files this gives "a.txt  (3/5)".
                    If _totalFiles > 1 Then
                        fileText = String.Format("{0}  ({1}/{2})", IO.Path.GetFileName(path), _filesCount + 1, _totalFiles)
                    Else
                        fileText = IO.Path.GetFileName(path)
                    End If
                    SetProgressFileName(fileText)
                Else
                    Actions.AddFileToList(_fileList, IO.Path.GetFileName(path), _fTransfer.Hash, _subFolder, _fTransfer._fileLength, False)
                    _fileList.webDrive.Document.InvokeScript("showfileprogress", New String() {_fTransfer.SaveHash})
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddFileHandlers(ByVal fTransfer As FileTransfer)
        Try
            AddHandler fTransfer.FileProgress, AddressOf OnFileProgress
            AddHandler fTransfer.FileCompleted, AddressOf OnFileCompleted
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveFileHandlers(ByVal fTransfer As FileTransfer)
        Try
            If fTransfer Is Nothing Then Exit Sub
            RemoveHandler fTransfer.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler fTransfer.FileProgress, AddressOf OnFileProgress
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed. Handlers are detached only when the message says the object was
    ''' disposed.
    ''' </summary>
    Private Sub SetProgressFileName(ByVal fileText As String)
        Try
            If Not IsValidForm() Then Exit Sub
            If _fileList.InvokeRequired Then
                Dim d As New InvokeProgressFileName(AddressOf SetProgressFileName)
                _fileList.Invoke(d, New Object() {fileText})
            Else
                _fileList.webDrive.Document.InvokeScript("setsendingfile", {_dirKey, fileText})
            End If
        Catch ex As Exception
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandlers(_fTransfer)
            End If
        End Try
    End Sub

    Private Sub OnFileProgress(ByVal val As Short)
        Try
            ' A late report below 100 after completion is dropped so the bar never moves
            ' backwards. These checks run again when Invoke re-enters on the UI thread.
            If _prevProgress = val Then Exit Sub
            If _fTransfer.IsCompleted AndAlso val < 100 Then Exit Sub
            If Not IsValidForm() Then Exit Sub

            If _fileList.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _fileList.Invoke(d, New Object() {val})
            Else
                _prevProgress = val
                ' The row id is the folder key for folder uploads and SaveHash otherwise.
                _fileList.webDrive.Document.InvokeScript("updatefileprogress", New String() {IIf(_isDirectory, _dirKey, _fTransfer.SaveHash), val})
            End If
        Catch ex As Exception
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandlers(_fTransfer)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' When the form is gone, the handlers are detached so the transfer stops calling back.
    ''' </summary>
    Private Function IsValidForm() As Boolean
        IsValidForm = True
        If _fileList Is Nothing Then IsValidForm = False
        If IsValidForm AndAlso _fileList.IsDisposed Then IsValidForm = False
        If Not IsValidForm Then
            RemoveFileHandlers(_fTransfer)
        End If
    End Function

    Private Sub OnFileCompleted(fTransfer As FileTransfer)
        Try
            ' Forces the row to 100 before detaching, so the final state is shown even if the last
            ' progress event was missed.
            OnFileProgress(100)
            RemoveFileHandlers(fTransfer)
            _filesCount += 1
            If _fTransfer.FType = BELREDOR.File.FileType.Receive Then
                ' Received files are moved into the drive folder and then opened.
                Dim filePath As String = Actions.MoveDriveFile(fTransfer.GetFullPath, fTransfer.IsDriveTrashFile, fTransfer.IsDriveVersionFile)
                OpenFile(filePath, fTransfer.IsDriveTrashFile, fTransfer.IsDriveVersionFile)
            Else
                ' A finished upload requests its version key and then starts the next queued file.
                Actions.RequestDriveFileVersionKey(CStr(fTransfer.SaveHash), _toJid, , , True, , fTransfer.RemoteServerID)
                SendFromQueue()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OpenFile(ByVal filePath As String, Optional ByVal isTrashFile As Boolean = False, Optional ByVal isVersionFile As Boolean = False)
        Try
            ' Trash and version files are opened without being recorded in the local drive table.
            If Not (isTrashFile OrElse isVersionFile) Then SaveDriveFile()
            If _isDownloadLocal Then
                DriveFilesEventHandlers.RaiseDownloadFileToLocal(filePath)
            Else
                ' Process.Start opens the file with the default application for its type.
                Process.Start(filePath)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveDriveFile()
        Try
            Dim roomKey As String = String.Empty
            Dim filePath As String

            Dim _userIdorRoomKey As String
            Dim userID As Int64
            ' A bare Jid containing "conference" marks a room. In that case userID stays 0, so the
            ' watcher takes its room-permission branch. For a user, the Jid user part is converted
            ' to a number, and a non-numeric value throws, is logged, and nothing is saved.
            If _toJid.Bare.Contains("conference") Then
                roomKey = _toJid.Bare
                _userIdorRoomKey = roomKey
            Else
                userID = CType(_toJid.User, Int64)
                _userIdorRoomKey = userID
            End If

            ' The stored path has the form owner\SaveHash\original name, for example
            ' "42\<hash>\report.docx".
            filePath = IO.Path.Combine(_userIdorRoomKey, _fTransfer.SaveHash, _fTransfer.OrgFileName)

            ' A missing version key is stored as an empty string.
            If _versionKey Is Nothing Then _versionKey = String.Empty
            OMDB.AddDriveFile(New OMDB.DTO.DriveFiles With {
                              .UserID = userID,
                              .RoomKey = roomKey,
                              .FileKey = _fTransfer.SaveHash,
                              .FileName = _fTransfer.OrgFileName,
                              .FilePath = filePath,
                              .ModifiedDate = Now,
                              .FileSize = _fTransfer._fileLength,
                              .VersionKey = _versionKey,
                              .CreatedBy = _fTransfer.DriveCreatedBy,
                              .CreatedByName = _fTransfer.DriveCreatedByName,
                              .Role = _dFileRole,
                              .RemoteServerID = _fTransfer.RemoteServerID
                              })
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub PrintHtml()
        Try
            ' Writes the page body HTML to the console.
            Console.WriteLine(_fileList.webDrive.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
End Namespace
