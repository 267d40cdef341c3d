' Synchronizes the user's private notes and shared notes with a remote HTTP API, using a revision
' number stored in the local database to track progress. The public Thread* methods bundle the
' host, plugin id and database path into a SyncArg and queue one or both sync functions on the
' thread pool, because those functions block on every HTTP call through .Result. Both sync
' functions follow the same exchange: POST local changes with the local revision, then apply the
' server's reply. When the server echoes the same revision, they GET updates, merge them, and POST
' the local changes again. GetNotesHistory delivers its result through an EventHandlers event
' instead of its return value.
Imports BELREDOR.OMDB.DTO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports BELREDOR.User
Imports System.Threading
Imports BELREDOR.OMDB

Namespace BELREDOR.Plugin
Public Class ApiSyncServer
    Implements ISyncServer


    ''' <summary>
    ''' Both work items share one SyncArg instance and run concurrently on pool threads with no
    ''' ordering between them. Only errors raised while queuing are caught here; each sync function
    ''' catches and logs its own errors.
    ''' </summary>
    Public Sub ThreadSynchronizeNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeNotesWithServer

        Try
            Dim sArg As New SyncArg With {.PluginHost = pluginHost, .PluginID = pluginID, .DBPath = dbPath}

            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, sArg)
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, sArg)
        Catch ex As Exception
                DebugLog.Write(ex)
            End Try
     
    End Sub

    Public Sub ThreadSynchronizeNormalNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False) Implements ISyncServer.ThreadSynchronizeNormalNotesWithServer
        Try
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeNotesWithServer, New SyncArg With {.PluginHost = pluginHost, .PluginID = pluginID, .DBPath = dbPath})
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub ThreadSynchronizeShareNotesWithServer(pluginHost As IPluginHost, pluginID As String, dbPath As String, Optional needRefresh As Boolean = False, Optional remoteServerID As Long = -1) Implements ISyncServer.ThreadSynchronizeShareNotesWithServer
        Try
            ThreadPool.QueueUserWorkItem(AddressOf SynchronizeSharedNotesWithServer, New SyncArg With {.PluginHost = pluginHost, .PluginID = pluginID, .DBPath = dbPath})
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the first POST succeeds and its reply is processed, even if the later GET
    ''' or second POST fails. Returns False when the host is unauthenticated or a peer client, when
    ''' the reply deserializes to Nothing, when the server reports no newer revision, when the first
    ''' POST fails, or on any exception.
    ''' </summary>
    Public Function SynchronizeNotesWithServer(sArg As SyncArg) As Boolean Implements ISyncServer.SynchronizeNotesWithServer

        Try
            If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient Then Return False
            Dim repo As New OMRepository(sArg.DBPath)
            ' The highest revision held locally is sent to the server and compared against the
            ' revision the server returns.
            Dim revision As Integer = repo.GetMaxRevision()

            Dim serverAddress As String = String.Format("{0}/ntapi/notes", sArg.PluginHost.GetServerIpPort)

            Dim add As String = serverAddress

            Dim reqST As New SynchronizeNotes()
            Dim resST As New SynchronizeNotes
            ' The local change set is read once and reused for the first POST, the conflict check
            ' and the second POST.
            Dim noteCHanged As List(Of Notes) = repo.GetNotesChangesFromLocalDB()
            reqST.revision = revision
            reqST.userid = UserServices.GetCurrentUser.UserId
            reqST.notes = noteCHanged
          

            Using client = New HttpClient()
                
                Dim json As String = JsonConvert.SerializeObject(reqST)
                Dim content = New StringContent(json, Encoding.UTF8, "application/json")

                Dim result = client.PostAsync(add, content).Result

                If result.IsSuccessStatusCode Then
                    resST = JsonConvert.DeserializeObject(Of SynchronizeNotes)(result.Content.ReadAsStringAsync().Result)
                    If resST Is Nothing Then
                        Return False
                    End If
                    ' Example: the local revision is 5 and the POST reply also says 5, so the code
                    ' sends GET ?revision=5&userid=... to fetch updates. A reply with any other
                    ' revision, such as 7, falls to the Else branch instead.
                    If resST.revision = revision Then
                        add = serverAddress & "?revision=" & revision & "&userid=" & UserServices.GetCurrentUser.UserId

                        Dim res As HttpResponseMessage = client.GetAsync(add).Result
                        If res.IsSuccessStatusCode Then
                            resST = JsonConvert.DeserializeObject(Of SynchronizeNotes)(res.Content.ReadAsStringAsync().Result)
                            ' If the GET reply still carries revision 5, nothing is applied and
                            ' the function returns False.
                            If resST.revision = revision Then
                                Console.WriteLine("You are using latest server version")
                                Return False
                            End If

                            ' The server's notes are written first, then the stored revision is
                            ' advanced, so a failure inside Synchronizedata leaves the old
                            ' revision in place.
                            NotesActions.Synchronizedata(repo, resST.notes, resST.revision, 0, 0)
                            repo.UpdateLatestRevision(resST.revision)

                            Dim noteConflict As Boolean = False

                            If Not resST.notes Is Nothing Then

                                For Each n As Notes In resST.notes
                                    ' Count is converted to Boolean, so any local change whose
                                    ' MessageID matches a server note marks a conflict, and the
                                    ' loop stops at the first match.
                                    If noteCHanged.Where(Function(b) b.MessageID = n.MessageID).Count Then
                                        noteConflict = True
                                        Exit For
                                    End If
                                Next
                            End If

                            If noteConflict Then
                                ' On a conflict, the local changes are applied again after the
                                ' server's notes, so both sets pass through Synchronizedata in
                                ' that order.
                                NotesActions.Synchronizedata(repo, noteCHanged, resST.revision, 0, 0)
                            End If
                            ' Continuing the example, if the GET returned revision 8, the local
                            ' changes are posted again tagged with 8. The revision in that second
                            ' reply is then stored.
                            revision = resST.revision
                            reqST.revision = revision
                            reqST.userid = UserServices.GetCurrentUser.UserId
                            reqST.notes = noteCHanged
                          
                            json = JsonConvert.SerializeObject(reqST)
                            content = New StringContent(json, Encoding.UTF8, "application/json")
                            result = client.PostAsync(serverAddress, content).Result

                            If result.IsSuccessStatusCode Then
                                resST = JsonConvert.DeserializeObject(Of SynchronizeNotes)(result.Content.ReadAsStringAsync().Result)
                                repo.UpdateLatestRevision(resST.revision)
                            End If
                        End If
                    Else
                        ' The server returned a different revision in its POST reply, so its notes
                        ' are applied and its revision is stored without a GET.
                        NotesActions.Synchronizedata(repo, resST.notes, resST.revision, 0, 0)
                        repo.UpdateLatestRevision(resST.revision)
                    End If

                    Return True
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Mirrors SynchronizeNotesWithServer against the shared-notes endpoint and revision. It also
    ''' applies the server's deletions and reports the notes the server sent. It returns Nothing
    ''' when the host is unauthenticated or a peer client. In every other case it returns
    ''' resultArgNotes, including after a failed POST or an exception.
    ''' </summary>
    Public Function SynchronizeSharedNotesWithServer(sArg As SyncArg) As SharedNotesResultArg Implements ISyncServer.SynchronizeSharedNotesWithServer
        Dim resultArgNotes As New SharedNotesResultArg


        Try

            If Not sArg.PluginHost.IsAuthenticated OrElse sArg.PluginHost.IsPeerClient Then Return Nothing

            Dim repo As New OMRepository(sArg.DBPath)
            Dim revision As Integer = repo.GetMaxRevisionOfSharedNotes()

            Dim serverAddress As String = String.Format("{0}/ntapi/sharednotes", sArg.PluginHost.GetServerIpPort)


            Dim add As String = serverAddress

            Dim reqST As New SynchronizeNotes()
            Dim resST As New SynchronizeNotes
            Dim noteCHanged As List(Of Notes) = repo.GetSharedNotesChangesFromLocalDB()

            reqST.revision = revision
            reqST.userid = UserServices.GetCurrentUser.UserId
            reqST.notes = noteCHanged

            Dim canDeleteNotes As Boolean

            Using client = New HttpClient()
                
                Dim json = JsonConvert.SerializeObject(reqST)
                Dim content = New StringContent(json, Encoding.UTF8, "application/json")

                Dim result = client.PostAsync(add, content).Result

                If result.IsSuccessStatusCode Then
                    resST = JsonConvert.DeserializeObject(Of SynchronizeNotes)(result.Content.ReadAsStringAsync().Result)
                    If resST Is Nothing Then
                        resultArgNotes.Success = False
                        Return resultArgNotes
                    End If

                    ' Deletions are applied right after the first reply, before the revision
                    ' comparison, so they take effect on every branch. With no deletednotes list,
                    ' canDeleteNotes stays False.
                    If Not resST.deletednotes Is Nothing Then
                        canDeleteNotes = NotesActions.DeleteNotes(repo, resST.deletednotes)
                    End If

                    If resST.revision = revision Then
                        add = serverAddress & "?revision=" & revision & "&userid=" & BELREDOR.User.UserServices.GetCurrentUser.UserId

                        Dim res = client.GetAsync(add).Result
                        If res.IsSuccessStatusCode Then
                            resST = JsonConvert.DeserializeObject(Of SynchronizeNotes)(res.Content.ReadAsStringAsync().Result)
                            If resST.revision = revision Then
                                Console.WriteLine("You are using latest server version")
                                ' In the up-to-date case, Success reflects only the deletion
                                ' result, so it is False when the server listed no deletions.
                                If canDeleteNotes Then
                                    resultArgNotes.Success = True
                                Else
                                    resultArgNotes.Success = False
                                End If

                                Return resultArgNotes
                            End If

                            ' Modified notes are taken from the server's list before that list is
                            ' written to the local database.
                            resultArgNotes.ModifiedNotes = NotesActions.GetModifiedNotes(resST.notes)

                            NotesActions.Synchronizedata(repo, resST.notes, resST.revision, 0, 0)
                            repo.UpdateSharedNotesLatestRevision(resST.revision)

                            Dim noteConflict As Boolean = False

                            If Not resST.notes Is Nothing Then

                                For Each n As Notes In resST.notes
                                    If noteCHanged.Where(Function(b) b.MessageID = n.MessageID).Count Then
                                        noteConflict = True
                                        Exit For
                                    End If
                                Next
                            End If

                            ' As in the private-notes path, local changes with a MessageID the
                            ' server also sent are applied again after the server's notes.
                            If noteConflict Then
                                NotesActions.Synchronizedata(repo, noteCHanged, resST.revision, 0, 0)
                            End If

                            revision = resST.revision
                            reqST.revision = revision
                            reqST.userid = BELREDOR.User.UserServices.GetCurrentUser.UserId
                            reqST.notes = noteCHanged
                         
                            json = JsonConvert.SerializeObject(reqST)
                            content = New StringContent(json, Encoding.UTF8, "application/json")
                            result = client.PostAsync(serverAddress, content).Result

                            If result.IsSuccessStatusCode Then
                                resST = JsonConvert.DeserializeObject(Of SynchronizeNotes)(result.Content.ReadAsStringAsync().Result)
                                repo.UpdateSharedNotesLatestRevision(resST.revision)
                            End If
                        End If
                    Else
                        resultArgNotes.ModifiedNotes = NotesActions.GetModifiedNotes(resST.notes)

                        NotesActions.Synchronizedata(repo, resST.notes, resST.revision, 0, 0)
                        repo.UpdateSharedNotesLatestRevision(resST.revision)
                    End If

                    ' Once any branch following a successful first POST finishes without returning
                    ' early, Success is True regardless of the deletion outcome.
                    resultArgNotes.Success = True
                    Return resultArgNotes
                End If
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return resultArgNotes
    End Function

    ''' <summary>
    ''' Requests the history of one note for the current user. A successful reply is raised through
    ''' ReadNotesHistory, and the function returns Nothing on every path.
    ''' </summary>
    Public Function GetNotesHistory(pluginHost As IPluginHost, pluginID As String, dbPath As String, messageID As String) As NotesHistoryResponse Implements ISyncServer.GetNotesHistory
        Try

            Dim serverAddress As String = String.Format("{0}/ntapi/noteshistory", pluginHost.GetServerIpPort)


            Dim add As String = serverAddress


            Using client As New HttpClient()
                ' The message id is URI-escaped so that characters such as & or = cannot alter the
                ' query string.
                add = serverAddress & "?userid=" & BELREDOR.User.UserServices.GetCurrentUser.UserId & "&messageid=" & Uri.EscapeDataString(messageID)
                Dim res As HttpResponseMessage = client.GetAsync(add).Result
                If res.IsSuccessStatusCode Then
                    Dim resST As NotesHistoryResponse = JsonConvert.DeserializeObject(Of NotesHistoryResponse)(res.Content.ReadAsStringAsync().Result)
                    BELREDOR.Plugin.EventHandlers.RaiseReadNotesHistory(resST)
                End If
            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return Nothing
    End Function


End Class
End Namespace
