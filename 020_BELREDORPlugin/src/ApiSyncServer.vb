' Synchronises personal and shared notes between the local OMRepository database and the server's
' ntapi endpoints over HTTP, and fetches one note's edit history. The Thread* methods pack the
' host, plugin id and database path into a SyncArg and queue the sync functions on the thread
' pool, where every HTTP call blocks on .Result. Each sync POSTs local changes together with the
' stored revision. If the reply carries a different revision, its notes are applied and that
' revision is stored. If the revision is unchanged, the method GETs server changes, applies them
' and POSTs the local changes again against the new revision. Shared sync also applies server-side
' deletions and reports which notes changed, while the history lookup delivers its result through
' EventHandlers instead of a return value.
Imports OM.Packet
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User.UserServices
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Threading

Namespace BELREDOR.Plugin
Public Class ApiSyncServer
    Implements ISyncServer

    ''' <summary>
    ''' Queues personal and shared sync as two independent thread-pool items, so they can run at the
    ''' same time against the same database path and neither waits for the other; errors while
    ''' queuing are only logged.
    ''' </summary>
    Public Sub ThreadSynchronizeNotesWithServer(ByVal pluginHost As IPluginHost, ByVal pluginID As String, ByVal dbPath As String, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeNotesWithServer
        Try
            Dim sArg As New SyncArg()
            sArg.PluginHost = pluginHost
            sArg.PluginID = pluginID
            sArg.DBPath = dbPath
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, sArg)
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, sArg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues only the personal-notes sync; the caller returns at once without waiting for the sync
    ''' to finish.
    ''' </summary>
    Public Sub ThreadSynchronizeNormalNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional ByVal needRefresh As Boolean = False) Implements ISyncServer.ThreadSynchronizeNormalNotesWithServer
        Try
            Dim sArg As New SyncArg()
            sArg.PluginHost = pluginHost
            sArg.PluginID = pluginID
            sArg.DBPath = dbPath
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, sArg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues only the shared-notes sync, using the same SyncArg packing as the other Thread*
    ''' methods.
    ''' </summary>
    Public Sub ThreadSynchronizeShareNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional ByVal needRefresh As Boolean = False, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeShareNotesWithServer
        Try
            Dim sArg As New SyncArg()
            sArg.PluginHost = pluginHost
            sArg.PluginID = pluginID
            sArg.DBPath = dbPath
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, sArg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when not authenticated, on a peer client, when the first POST fails, when its
    ''' body parses to Nothing, when the follow-up GET reports the unchanged revision, or on a
    ''' logged exception; otherwise it returns True, even if a later GET or POST fails.
    ''' </summary>
    Public Function SynchronizeNotesWithServer(ByVal sArg As SyncArg) As Boolean Implements ISyncServer.SynchronizeNotesWithServer
        Try
            ' Exit Try jumps to the final Return False, so unauthenticated sessions and peer
            ' clients never contact the server.
            If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient() Then Exit Try
            Dim repo As OMRepository = New OMRepository(sArg.DBPath)
            ' The highest locally stored revision is sent as the baseline, so the server can tell
            ' what this client has already received.
            Dim revision As Integer = repo.GetMaxRevision()
            Dim url As String = String.Format("{0}/ntapi/notes", sArg.PluginHost.GetServerIpPort())
            Dim posturl As String = url
            Dim result As New SynchronizeNotes()
            Dim resultFromServer As New SynchronizeNotes()
            ' Read once before any server call and reused for the second POST, so edits made
            ' during the sync wait for the next run.
            Dim localChangeNotes As List(Of Notes) = repo.GetNotesChangesFromLocalDB()
            result.revision = revision
            result.userid = GetCurrentUser().UserId
            result.notes = localChangeNotes
            Using client As New HttpClient()
                Dim resultJson As String = JsonConvert.SerializeObject(result)
                Dim dataTosend As New StringContent(resultJson, Encoding.UTF8, "application/json")
                ' .Result blocks this pool thread until the request completes; a network failure
                ' surfaces as an exception and is logged by the Catch below.
                Dim res As HttpResponseMessage = client.PostAsync(posturl, dataTosend).Result

                If res.IsSuccessStatusCode Then
                    resultFromServer = JsonConvert.DeserializeObject(Of SynchronizeNotes)(res.Content.ReadAsStringAsync().Result)
                    If resultFromServer Is Nothing Then Return False
                    ' Example: the local revision is 12 and the POST answers 12. The code then
                    ' GETs ?revision=12&userid=…; if that also returns 12 it stops with False, and
                    ' if it returns 15 the notes are applied and 15 is stored.
                    If resultFromServer.revision = revision Then
                        'no changes in server
                        'get latest server changes 
                        posturl = url & "?revision=" & revision & "&userid=" & GetCurrentUser().UserId
                        Dim response As HttpResponseMessage = client.GetAsync(posturl).Result
                        If response.IsSuccessStatusCode Then
                            resultFromServer = JsonConvert.DeserializeObject(Of SynchronizeNotes)(response.Content.ReadAsStringAsync().Result)
                            If resultFromServer.revision = revision Then
                                Console.WriteLine("You are using latest server version")
                                Return False
                            End If
                            ' changes are inserted into db, now change revision
                            NotesActions.Synchronizedata(repo, resultFromServer.notes, resultFromServer.revision, 0, 0L)
                            repo.UpdateLatestRevision(resultFromServer.revision)
                            Dim needSync As Boolean = False

                            If Not resultFromServer.notes Is Nothing Then
                                For Each sNote As Notes In resultFromServer.notes
                                    ' The Integer from Count() converts to Boolean, so any nonzero
                                    ' count of matching MessageIDs means the server returned a
                                    ' note that is also changed locally.
                                    If localChangeNotes.Where(Function(n) n.MessageID = sNote.MessageID).Count() Then
                                        needSync = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' On such a clash, the pending local changes are passed to
                            ' Synchronizedata after the server's copies, stamped with the new
                            ' server revision, so the local edits are applied last.
                            If needSync Then
                                ' to get the new server revision and update the same to server
                                NotesActions.Synchronizedata(repo, localChangeNotes, resultFromServer.revision, 0, 0L)
                            End If
                            ' The second POST resends the same local changes with the new revision
                            ' as its baseline, and the revision it returns becomes the stored one.
                            revision = resultFromServer.revision
                            ' second call
                            result.revision = revision
                            result.userid = GetCurrentUser().UserId
                            result.notes = localChangeNotes
                            resultJson = JsonConvert.SerializeObject(result)
                            dataTosend = New StringContent(resultJson, Encoding.UTF8, "application/json")
                            res = client.PostAsync(url, dataTosend).Result
                            If res.IsSuccessStatusCode Then
                                resultFromServer = JsonConvert.DeserializeObject(Of SynchronizeNotes)(res.Content.ReadAsStringAsync().Result)
                                repo.UpdateLatestRevision(resultFromServer.revision)
                            End If
                        End If
                    Else
                        ' A different revision means the POST reply already carries the server's
                        ' notes, so they are applied and stored without a second round trip.
                        NotesActions.Synchronizedata(repo, resultFromServer.notes, resultFromServer.revision, 0, 0L)
                        repo.UpdateLatestRevision(resultFromServer.revision)
                    End If
                    Return True
                End If
            End Using
            ' Reached only when the first POST returns a non-success status.
            Return False
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same flow as the personal sync, but it uses the shared endpoint and a separate
    ''' shared-revision counter, also applies deletions and reports modified notes. It returns
    ''' Nothing for unauthenticated or peer clients; otherwise it returns a result whose Success
    ''' stays False unless a path below sets it.
    ''' </summary>
    Public Function SynchronizeSharedNotesWithServer(sArg As SyncArg) As SharedNotesResultArg Implements ISyncServer.SynchronizeSharedNotesWithServer
        Dim result As New SharedNotesResultArg()
        Try
            If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient() Then Return Nothing
            Dim repo As OMRepository = New OMRepository(sArg.DBPath)
            Dim revision As Integer = repo.GetMaxRevisionOfSharedNotes()
            Dim url As String = String.Format("{0}/ntapi/sharednotes", sArg.PluginHost.GetServerIpPort())
            Dim posturl As String = url
            Dim sendSharedNotes As New SynchronizeNotes()
            Dim downloadSharedNotes As New SynchronizeNotes()
            Dim localChangeNotes As List(Of Notes) = repo.GetSharedNotesChangesFromLocalDB()
            ' Stays False unless the server sends a deletion list and DeleteNotes returns True.
            Dim deletedNotesUpdateComplete As Boolean
            sendSharedNotes.revision = revision
            sendSharedNotes.userid = GetCurrentUser().UserId
            sendSharedNotes.notes = localChangeNotes
            Using client As New HttpClient()
                Dim resultJson As String = JsonConvert.SerializeObject(sendSharedNotes)
                Dim dataTosend As New StringContent(resultJson, Encoding.UTF8, "application/json")
                Dim responseMNote As HttpResponseMessage = client.PostAsync(posturl, dataTosend).Result

                If responseMNote.IsSuccessStatusCode Then
                    downloadSharedNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(responseMNote.Content.ReadAsStringAsync().Result)
                    If downloadSharedNotes Is Nothing Then
                        result.Success = False
                        ' Exit Try skips to Return result, so the caller gets Success False.
                        Exit Try
                    End If
                    ' Deletions are applied before the revision check, so they take effect even
                    ' when the server has no other changes.
                    If Not downloadSharedNotes.deletednotes Is Nothing Then
                        deletedNotesUpdateComplete = NotesActions.DeleteNotes(repo, downloadSharedNotes.deletednotes)
                    End If
                    If downloadSharedNotes.revision = revision Then
                        'no changes in server
                        'get latest server changes 
                        posturl = url & "?revision=" & revision & "&userid=" & GetCurrentUser().UserId
                        Dim response As HttpResponseMessage = client.GetAsync(posturl).Result
                        If response.IsSuccessStatusCode Then
                            downloadSharedNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(response.Content.ReadAsStringAsync().Result)
                            ' With no new shared changes, Success depends only on the deletions;
                            ' when the server sent no deletion list, the result is False.
                            If downloadSharedNotes.revision = revision Then
                                Console.WriteLine("You are using latest server version")
                                If deletedNotesUpdateComplete = True Then
                                    result.Success = True
                                    Exit Try
                                Else
                                    result.Success = False
                                    Exit Try
                                End If
                            End If
                            ' changes are inserted into db, now change revision
                            result.ModifiedNotes = NotesActions.GetModifiedNotes(downloadSharedNotes.notes)
                            NotesActions.Synchronizedata(repo, downloadSharedNotes.notes, downloadSharedNotes.revision, 0, 0L)
                            repo.UpdateSharedNotesLatestRevision(downloadSharedNotes.revision)
                            Dim needSync As Boolean = False
                            If Not downloadSharedNotes.notes Is Nothing Then
                                For Each sNote As Notes In downloadSharedNotes.notes
                                    If localChangeNotes.Where(Function(n) n.MessageID = sNote.MessageID).Count() Then
                                        needSync = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' On a MessageID clash, the local shared changes are applied after the
                            ' server's copies, stamped with the new shared revision, as in the
                            ' personal sync.
                            If needSync Then
                                ' to get the new server revision and update the same to server
                                NotesActions.Synchronizedata(repo, localChangeNotes, downloadSharedNotes.revision, 0, 0L)
                            End If
                            revision = downloadSharedNotes.revision
                            '2nd call
                            sendSharedNotes.revision = revision
                            sendSharedNotes.userid = GetCurrentUser().UserId
                            sendSharedNotes.notes = localChangeNotes
                            resultJson = JsonConvert.SerializeObject(sendSharedNotes)
                            dataTosend = New StringContent(resultJson, Encoding.UTF8, "application/json")
                            responseMNote = client.PostAsync(url, dataTosend).Result
                            If responseMNote.IsSuccessStatusCode Then
                                downloadSharedNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(responseMNote.Content.ReadAsStringAsync().Result)
                                repo.UpdateSharedNotesLatestRevision(downloadSharedNotes.revision)
                            End If
                        End If
                    Else
                        ' A different revision means the first reply already holds the changes, so
                        ' they are reported, applied and the revision is stored in one step.
                        result.ModifiedNotes = NotesActions.GetModifiedNotes(downloadSharedNotes.notes)
                        NotesActions.Synchronizedata(repo, downloadSharedNotes.notes, downloadSharedNotes.revision, 0, 0L)
                        repo.UpdateSharedNotesLatestRevision(downloadSharedNotes.revision)

                    End If
                    ' Any path that gets past the first successful POST ends here as True, even if
                    ' the GET or the second POST failed.
                    result.Success = True
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' GETs the history of one note for the current user and, on a success status, hands the parsed
    ''' response to ReadNotesHistory subscribers; a failed request or an exception raises no event.
    ''' </summary>
    Public Function GetNotesHistory(pluginHost As IPluginHost, pluginID As String, dbPath As String, messageID As String) As NotesHistoryResponse Implements ISyncServer.GetNotesHistory
        Try
            Dim url As String = String.Format("{0}/ntapi/noteshistory", pluginHost.GetServerIpPort())
            Dim posturl As String = url
            Using client As New HttpClient()
                ' The message id is escaped so characters such as & or ? cannot break the query
                ' string.
                posturl = url & "?userid=" & GetCurrentUser().UserId & "&messageid=" & Uri.EscapeDataString(messageID)
                Dim response As HttpResponseMessage = client.GetAsync(posturl).Result
                If response.IsSuccessStatusCode Then
                    Dim result As NotesHistoryResponse = JsonConvert.DeserializeObject(Of NotesHistoryResponse)(response.Content.ReadAsStringAsync().Result)
                    EventHandlers.RaiseReadNotesHistory(result)
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

End Class

End Namespace
