' Holds mails that must wait for their attached file transfers, then finishes them on a one-second
' timer. Each Add call queues a TaskInfo, together with shortened variants of its file names, and
' starts the timer. On each tick DoTask takes a snapshot of the queue, and ProcessFile compares
' each task's files with the transfers in Util.FileForms. Once nothing holds a task, outgoing mail
' is sent per server group through SendMailToUser and SendMail, received mail goes to MailModule,
' and the task is dropped. _taskList exists only after Init, and the timer stops itself once the
' queue is empty.
Imports BELREDOR.Common.Func
Imports BELREDOR.File

Friend NotInheritable Class ToDoTask

    Private Shared _taskList As List(Of TaskInfo)
    Private Shared _timer As Timer
    ''' <summary>
    ''' Serializes the Add calls and GetTasksCount on the shared task list.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    Public Shared Sub Init()
        If _taskList IsNot Nothing Then
            _taskList.Clear()
            _taskList = Nothing
        End If
        _taskList = New List(Of TaskInfo)
    End Sub

    Private Shared Sub StartTimer()
        ' Only one timer is created, so Tick has a single handler; after EndTimer clears it, the
        ' next Add builds a new one.
        If _timer Is Nothing Then
            _timer = New Timer()
            _timer.Enabled = True
            ' One tick is 1000 ms, so the 25-tick limits in ProcessFile come to roughly 25
            ' seconds.
            _timer.Interval = 1000
            AddHandler _timer.Tick, AddressOf TimerElapsed
        End If
    End Sub

    Public Shared Sub EndTimer()
        If _timer IsNot Nothing Then
            _timer.Enabled = False
            _timer = Nothing
        End If
    End Sub

    Private Shared Sub TimerElapsed()
        DoTask()
    End Sub

    'sends different mail to different users
    Public Shared Sub Add(currentUserKey As String, serverList As Collection, files As String, mailMessage As Packet.protocol.client.Message, messageID As String)
        Try
            SyncLock _lock
                ' Empty entries are dropped, so "a.txt;;b.doc;" yields two names.
                Dim fileList As String() = files.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim tInfo As New TaskInfo
                tInfo.CurrentUserKey = currentUserKey
                ' Each ServerList item is one group of user keys bound for the same server, as
                ' read in SendMailToUser.
                tInfo.ServerList = serverList
                tInfo.Files = fileList.ToList
                tInfo.MailMessage = mailMessage
                tInfo.MessageID = messageID
                _taskList.Add(tInfo)
                AddTrimFiles(tInfo, fileList)
            End SyncLock
            StartTimer()
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub Add(files As String, mailMessage As Packet.protocol.client.Message)
        Try
            SyncLock _lock
                Dim fileList As String() = files.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim tInfo As New TaskInfo
                ' "R" marks received mail, so ProcessFile runs the offline wait and the
                ' failed-file retry and hands the mail to ProcessReceivedMail instead of sending
                ' it.
                tInfo.TaskType = "R"
                tInfo.Files = fileList.ToList
                tInfo.MailMessage = mailMessage
                tInfo.MessageID = mailMessage.Id
                tInfo.IsOffline = mailMessage.HasAttribute("offmsg")
                ' This is the number of offline files expected, which ProcessFile compares with
                ' OfflineFilesCount.
                tInfo.FileCount = CShort(fileList.Length)
                _taskList.Add(tInfo)
                ' The alternative names are appended to tInfo.Files, so a transfer recorded under
                ' a shortened name still matches in ProcessFile.
                AddTrimFiles(tInfo, fileList)
            End SyncLock
            StartTimer()
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub AddTrimFiles(tInfo As TaskInfo, aFiles As String())
        Try
            Dim tmpFName As String
            For Each fname As String In aFiles
                tmpFName = GetReducedFile(fname)
                If fname <> tmpFName Then
                    tInfo.Files.Add(tmpFName)
                End If
                ' A second variant from GetTrimFileName is added only when it differs from the
                ' original, so each name adds at most two entries.
                tmpFName = GetTrimFileName(fname, "")
                If fname <> tmpFName Then
                    tInfo.Files.Add(tmpFName)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Function GetReducedFile(fname As String) As String
        ' A 70-character file name such as "report....pdf" becomes its first 60 characters, then
        ' "...", then ".pdf". The directory part is dropped. Names of 60 characters or fewer come
        ' back unchanged, path included.
        If System.IO.Path.GetFileName(fname).Length > 60 Then
            fname = String.Format("{0}...{1}", Left(System.IO.Path.GetFileName(fname), 60), System.IO.Path.GetExtension(fname))
        End If
        Return fname
    End Function

    Private Shared Sub Remove(tInfo As TaskInfo)
        Try
            _taskList.Remove(tInfo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function GetTasks() As TaskInfo()
        ' The copy lets DoTask's loop call Remove on _taskList while it walks the array. A count
        ' of 0 gives New TaskInfo(-1), an empty array.
        Dim tInfos As TaskInfo() = New TaskInfo(_taskList.Count - 1) {}
        _taskList.CopyTo(tInfos)
        Return tInfos
    End Function

    Private Shared Function GetTasksCount() As Integer
        SyncLock _lock
            Return _taskList.Count
        End SyncLock
    End Function

    Private Shared Sub DoTask()
        Try
            ' An empty queue stops the timer; a later Add starts it again.
            If GetTasksCount() = 0 Then
                EndTimer()
                Return
            End If
            Dim transferFiles As Hashtable = Util.FileForms
            Dim tInfos As TaskInfo() = GetTasks()
            For Each tInfo In tInfos
                ' ProcessCount counts the ticks seen by this task; ProcessFile releases a transfer
                ' stuck at 0% once it passes 100.
                tInfo.ProcessCount += 1S
                ProcessFile(tInfo, transferFiles)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessFile(tInfo As TaskInfo, transferFiles As Hashtable)
        Try
            ' For offline received mail, PrevProgressCount first counts waiting ticks. With
            ' FileCount 2 and one file arrived, the task returns early for 25 ticks. After that
            ' the offline record is removed and processing goes on even if files are missing.
            If tInfo.TaskType = "R" AndAlso tInfo.IsOffline Then
                Dim offFileCount As Short = OfflineFileActions.OfflineFilesCount(tInfo.MessageID)
                'If Not file received within 25 sec, remove it
                If tInfo.PrevProgressCount < 25 Then
                    If offFileCount < tInfo.FileCount Then
                        tInfo.PrevProgressCount += 1S
                        Return
                    End If
                Else
                    OfflineFileActions.RemoveOfflineFile(tInfo.MessageID)
                End If
            End If

            'If so, then just increase the file process timer for this mail
            Dim ft As FileTransfer
            Dim fdict As DictionaryEntry
            ' Stays True unless a matching transfer is still within its limits, in which case it
            ' becomes False and the task waits another tick. Only the first matching transfer is
            ' checked, because both branches exit the loop.
            Dim hasCurrentTransfer As Boolean = True
            For Each fdict In transferFiles
                ft = DirectCast(fdict.Value, FileTransfer)
                If tInfo.Files.Contains(ft.OrgFileName) Then
                    ' Any change in the percentage resets the stall counter. A transfer stops
                    ' holding the task after more than 25 ticks without change, or once it is
                    ' still at 0 after more than 100 ticks.
                    If ft.PProgress <> tInfo.PrevProgress Then
                        tInfo.PrevProgress = CShort(ft.PProgress)
                        tInfo.PrevProgressCount = 0
                    Else
                        tInfo.PrevProgressCount += 1S
                    End If
                    If tInfo.PrevProgressCount > 25 OrElse (ft.PProgress = 0 AndAlso tInfo.ProcessCount > 100) Then
                        Exit For
                    Else
                        'Has an file transfer at present!
                        hasCurrentTransfer = False
                        Exit For
                    End If
                End If
            Next

            If Util.FileForms.Count = 0 OrElse hasCurrentTransfer Then
                If tInfo.TaskType = "R" Then
                    ' A failed file of this task that has not been re-requested gets one new
                    ' download request. The method then returns, so the task stays queued and is
                    ' checked again on later ticks.
                    If Util.FailedFileCollections.Count > 0 Then
                        For Each fi As FailedFileDetails In Util.FailedFileCollections
                            If tInfo.Files.Contains(fi.FileName) AndAlso Not fi.IsSentRequest Then
                                fi.IsSentRequest = True 'Mark as a request has been sent
                                FailedFileActions.RemoveFailedFile(fi.MessageID, fi.FileName) 'Remove from the list
                                MailActions.SendDownloadFileRequest(fi.MessageID, fi.FileName, fi.FromJID, fi.Type, fi.Folder, #1/1/1900#, 0L, "") 'Send request again
                                Return
                            End If
                        Next
                    End If
                    MailModule.ProcessReceivedMail(tInfo.MailMessage)
                Else
                    SendMailToUser(tInfo)
                End If
                ' If ProcessReceivedMail or SendMailToUser throws, this line is skipped and the
                ' task is retried on the next tick.
                Remove(tInfo)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SendMailToUser(tInfo As TaskInfo)
        Try
            Dim toUsers As New Text.StringBuilder
            Dim currentServerKey As String = ServerKey(tInfo.CurrentUserKey)
            Dim destServerKey As String
            ' The group's server comes from its first item, since Collection is 1-based. The
            ' sender is left out, and the recipients are joined as "id1;id2" after the trailing
            ' ";" is trimmed.
            For Each userList In tInfo.ServerList
                toUsers = New Text.StringBuilder
                If userList.Count > 0 Then
                    destServerKey = ServerKey(userList(1).ToString)
                    For Each user As Object In userList
                        If Not String.IsNullOrEmpty(user) AndAlso Not user.Equals(tInfo.CurrentUserKey) Then
                            toUsers.AppendFormat("{0};", UserID(user.ToString))
                        End If
                    Next

                    If toUsers.Length > 0 Then
                        toUsers.Remove(toUsers.Length - 1, 1)
                        ' A blank destination falls back to the sender's server. The same server
                        ' uses SERVER_MESSAGE, and any other server uses MESSAGE addressed to that
                        ' server's key.
                        If String.IsNullOrEmpty(destServerKey.Trim) Then
                            destServerKey = currentServerKey
                        End If
                        If destServerKey = currentServerKey Then
                            SendMail(Common.Commands.MESSAGE_TYPE.SERVER_MESSAGE, currentServerKey, toUsers.ToString, tInfo.MailMessage)
                        Else
                            SendMail(Common.Commands.MESSAGE_TYPE.MESSAGE, destServerKey, toUsers.ToString, tInfo.MailMessage)
                        End If
                    End If
                End If
            Next
            ' An empty error string reports success. Per-group send errors are logged in SendMail
            ' and passed on to the handler below.
            EventHandlers.RaiseSentMail(tInfo.MessageID, String.Empty)
        Catch ex As Exception
            LogData(ex)
            ' Because SendMail rethrows, groups after the failing one are not sent, and the
            ' handler receives the exception text.
            EventHandlers.RaiseSentMail(tInfo.MessageID, ex.Message)
        End Try
    End Sub

    Private Shared Sub SendMail(mType As Common.Commands.MESSAGE_TYPE, serverKey As String, toUsers As String, mailMessage As Packet.protocol.client.Message)
        Try
            ' Each group works on the result of Clone, not on mailMessage, and gets its own unique
            ' Id and its mt, dest and tou attributes.
            Dim xm As Packet.protocol.client.Message = DirectCast(mailMessage.Clone, Packet.protocol.client.Message)
            xm.Id = Common.Func.GetUniqueAlphaNumericID()
            xm.SetAttribute("mt", CInt(mType))
            xm.SetAttribute("dest", toUsers)
            xm.SetAttribute("tou", toUsers)
            xm.To = New Packet.Jid(serverKey)
            User.UserServices.SendMessage(xm)
        Catch ex As Exception
            LogData(ex)
            ' Rethrowing lets SendMailToUser report the failure through RaiseSentMail.
            Throw
        End Try
    End Sub

    Public Shared Sub Dispose()
        Try
            If _taskList IsNot Nothing Then
                _taskList.Clear()
            End If
            ' After Dispose, Init must run again before Add can queue anything.
            _taskList = Nothing
            EndTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Holds the state of one queued mail. TaskType defaults to "S" for sending, and PrevProgressCount
''' serves both as the offline wait counter and as the transfer stall counter.
''' </summary>
Friend NotInheritable Class TaskInfo
    Public CurrentUserKey As String
    Public ServerList As Collection
    Public MailMessage As Packet.protocol.client.Message
    Public Files As List(Of String)
    Public ProcessCount As Short
    Public PrevProgress As Short
    Public PrevProgressCount As Short
    Public IsOffline As Boolean
    Public FileCount As Short
    Public TaskType As String = "S"
    Public MessageID As String
End Class
