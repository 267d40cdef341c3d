' Keeps local notes in step with a server through a three-step request and reply exchange. It runs
' once for the user's own notes and once per remote server for shared notes, and it also handles a
' history request and a full reload from a file. Each request method sends a plugin message built
' by GetXmppMessage. ProcessNotesSteps or ProcessSharedNotesSteps routes each reply by its step
' attribute to the matching response method, which may send the next request. Synchronizedata is
' the common merge: it sorts incoming notes into adds, updates and deletes against the repository
' and raises change events. Normal-note state lives in shared fields that RequestNotesStep1 fills,
' so it must run before its replies arrive; shared-note state is kept per remote server ID in
' _sharedNotesSyncDetails.
Imports BELREDOR.OMDB
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.User
Imports System.IO
Imports System.Linq
Imports Newtonsoft.Json
Imports BELREDOR.OMDB.DTO

Namespace BELREDOR.Plugin
Public Class NotesActions
    ''' <summary>
    ''' Revision of normal notes the local database held when step 1 started. ClearNotesValues sets
    ''' it to -1, steps 1 and 2 compare it with the server's revision, and step 2 moves it to the
    ''' server's revision before step 3 sends it back.
    ''' </summary>
    Private Shared _localRevision As Integer
    ''' <summary>
    ''' Local normal-note changes captured at step 1 and sent again in step 3. Step 2 also merges
    ''' them a second time when the server returns any of the same message IDs.
    ''' </summary>
    Private Shared _dbNotes As List(Of Notes)
    ''' <summary>
    ''' Set whenever a step 1 reply carries a new revision or a step 3 reply arrives. Together with
    ''' _needRefreshNotes it decides whether ProcessNotesSteps raises a reload.
    ''' </summary>
    Private Shared _notesModified As Boolean
    ''' <summary>
    ''' Passed unchanged to the reload event for normal notes.
    ''' </summary>
    Private Shared _resultArg As New SharedNotesResultArg()
    ''' <summary>
    ''' Sticky request flag: SetNeedRefresh sets it, and only raising the normal-note reload clears
    ''' it.
    ''' </summary>
    Private Shared _needRefreshNotes As Boolean
    ''' <summary>
    ''' One entry per remote server ID, holding that server's revision, its pending local changes
    ''' and its result. It stays Nothing until InitSharedNotesValues or AddSharedNotesSyncDetails
    ''' creates it.
    ''' </summary>
    Private Shared _sharedNotesSyncDetails As List(Of SharedNotesSyncDetails)
    ''' <summary>
    ''' Sticky request flag for shared notes: SetNeedRefresh sets it, and only a shared-note reload
    ''' clears it.
    ''' </summary>
    Private Shared _needRefreshSharedNotes As Boolean

    ''' <summary>
    ''' Calls can only raise the flags, never lower them: a True already stored stays True. For
    ''' example, (True, False) followed by (False, True) leaves both flags True until each reload is
    ''' raised.
    ''' </summary>
    Public Shared Sub SetNeedRefresh(needNotesRefresh As Boolean, needSharedNotesRefresh As Boolean)
        _needRefreshNotes = If(_needRefreshNotes, _needRefreshNotes, needNotesRefresh)
        _needRefreshSharedNotes = If(_needRefreshSharedNotes, _needRefreshSharedNotes, needSharedNotesRefresh)
    End Sub

    ''' <summary>
    ''' Merges server notes into the repository, stamping each with rev. Deleted notes are removed
    ''' by message ID; other notes are updated when the message ID already exists locally and added
    ''' otherwise. A prevRevision of -1 suppresses add events, and remoteServerID is stored only on
    ''' newly added notes. A Nothing list does nothing, and exceptions are logged and rethrown.
    ''' </summary>
    Public Shared Sub Synchronizedata(OMDB As OMRepository, notes As List(Of Notes), rev As Integer, Optional prevRevision As Integer = 0, Optional remoteServerID As Long = 0)
        Try
            If notes Is Nothing Then
                Return
            End If
            ' Keeps one note per message ID: the one with the highest Revision, then the highest
            ' NoteID. For example, revisions 4 and 7 for the same ID leave only revision 7. The
            ' list is also sorted by message ID, and its items are the caller's own objects, so
            ' NoteID writes below reach them.
            notes = notes.GroupBy(Function(n) n.MessageID).[Select](Function(g) g.OrderByDescending(Function(n) n.Revision).ThenByDescending(Function(n) n.NoteID).First()).OrderBy(Function(n) n.MessageID).ToList()
            Dim arrIDs As String() = notes.Select(Function(n) n.MessageID).ToArray()
            Dim dbNotes As List(Of Notes) = OMDB.GetAllNotes(arrIDs)
            Dim allLocalNormalNotes As List(Of Notes) = notes.Where(Function(n) n.UserID > 0).ToList()
            Dim allLocalSharedNotes As List(Of Notes) = notes.Where(Function(n) n.UserID = 0).ToList()
            Dim deletedNoteIDs As New List(Of String)()
            Dim listToUpdate As New List(Of Notes)()
            Dim listToAdd As New List(Of Notes)()
            ' Highest revision among deleted notes, or 0 when nothing is deleted. It is passed
            ' along with the deletes; for example, deletes at revisions 5 and 9 give 9.
            Dim serverRevision As Long
            For Each item As Notes In notes
                ' All changes to local time, revision and IDs are made on this new Notes object,
                ' so the incoming note's own fields other than NoteID stay as received.
                Dim tempItem As New Notes() With {
                    .NoteID = item.NoteID,
                    .Title = item.Title,
                    .Description = item.Description,
                    .IsDeleted = item.IsDeleted,
                    .Revision = item.Revision,
                    .LastModifiedDate = item.LastModifiedDate,
                    .LastModifiedBy = item.LastModifiedBy,
                    .UserID = item.UserID,
                    .MsgFormat = item.MsgFormat,
                    .MessageID = item.MessageID,
                    .IsStickyNotes = item.IsStickyNotes,
                    .XLocation = item.XLocation,
                    .YLocation = item.YLocation,
                    .StickyHeight = item.StickyHeight,
                    .StickyWidth = item.StickyWidth,
                    .StickyColor = item.StickyColor,
                    .CreatedDate = item.CreatedDate,
                    .Type = item.Type,
                    .Arg1 = item.Arg1,
                    .Arg2 = item.Arg2,
                    .ServerNoteId = item.ServerNoteId,
                    .ModuleType = item.ModuleType,
                    .ModuleID = item.ModuleID,
                    .SnoozeTime = item.SnoozeTime,
                    .RemoteServerID = item.RemoteServerID,
                    .IsLockedStickyNotes = item.IsLockedStickyNotes,
                    .NotesUserList = item.NotesUserList,
                    .IsStar = item.IsStar
                }
                ' GetValueOrDefault treats a missing IsDeleted as not deleted, so such a note is
                ' added or updated.
                If tempItem.IsDeleted.GetValueOrDefault() Then
                    If serverRevision < tempItem.Revision Then
                        serverRevision = tempItem.Revision
                    End If
                    deletedNoteIDs.Add(tempItem.MessageID)
                Else
                    ' ToLocalTime converts the received creation time before it is stored; a value
                    ' of unspecified kind is treated as UTC.
                    If tempItem.CreatedDate.HasValue Then
                        tempItem.CreatedDate = tempItem.CreatedDate.Value.ToLocalTime()
                    End If
                    ' Notes are matched on MessageID, which server and local rows share; NoteID is
                    ' only the local key.
                    Dim filteredDBNote As Notes = dbNotes.Where(Function(n) n.MessageID = tempItem.MessageID).FirstOrDefault()
                    If filteredDBNote IsNot Nothing Then
                        ' The local key is also written back to the incoming note, so the later
                        ' AddNotesUser call receives it.
                        item.NoteID = filteredDBNote.NoteID
                        tempItem.NoteID = filteredDBNote.NoteID
                        ' Every stored note takes the batch revision rev instead of the revision
                        ' it arrived with.
                        tempItem.Revision = rev
                        tempItem.LastModifiedBy = tempItem.LastModifiedBy
                        tempItem.LastModifiedDate = tempItem.LastModifiedDate
                        listToUpdate.Add(tempItem)
                    Else
                        ' For a new row, the server's NoteID is kept in ServerNoteId, and NoteID 0
                        ' lets the repository assign the local key.
                        tempItem.ServerNoteId = tempItem.NoteID
                        tempItem.NoteID = 0
                        tempItem.Revision = rev
                        tempItem.RemoteServerID = remoteServerID
                        listToAdd.Add(tempItem)
                    End If
                End If
            Next
            ' After inserting, the added rows are read back to learn their local NoteIDs. Those
            ' IDs are then copied onto the matching entries of notes, which AddNotesUser uses
            ' below.
            If listToAdd IsNot Nothing AndAlso listToAdd.Count > 0 Then
                OMDB.AddNotes(listToAdd)
                dbNotes = OMDB.GetAllNotes(listToAdd.[Select](Function(n) n.MessageID).ToArray())
                For Each modifiedLocalNote As Notes In listToAdd
                    Dim addedNote As Notes = dbNotes.Where(Function(n) n.MessageID = modifiedLocalNote.MessageID).FirstOrDefault()
                    If addedNote IsNot Nothing Then
                        Dim localNoteToSetNoteID As Notes = notes.Where(Function(n) n.MessageID = modifiedLocalNote.MessageID).FirstOrDefault()
                        If localNoteToSetNoteID IsNot Nothing Then
                            localNoteToSetNoteID.NoteID = addedNote.NoteID
                            ' A prevRevision of -1 (the file load) adds notes silently; any other
                            ' value raises one add event per new note, with True marking an add.
                            If prevRevision > -1 Then
                                EventHandlers.RaiseUpdateNotes(modifiedLocalNote.Type, True, modifiedLocalNote.MessageID, modifiedLocalNote.Title, modifiedLocalNote.Description, modifiedLocalNote.MsgFormat, modifiedLocalNote.LastModifiedBy)
                            End If
                        End If
                    End If
                Next
            End If
            ' Runs after the adds so new notes already carry their local NoteID. Notes flagged as
            ' deleted are left out.
            OMDB.AddNotesUser(notes.Where(Function(n) n.IsDeleted.GetValueOrDefault() = False).ToList())
            If listToUpdate IsNot Nothing AndAlso listToUpdate.Count > 0 Then
                OMDB.UpdateNotes(listToUpdate)
                ' Events fire only after the whole update batch has been stored. False marks an
                ' update rather than an add.
                For Each modifiedLocalNote As Notes In listToUpdate
                    EventHandlers.RaiseUpdateNotes(modifiedLocalNote.Type, False, modifiedLocalNote.MessageID, modifiedLocalNote.Title, modifiedLocalNote.Description, modifiedLocalNote.MsgFormat, modifiedLocalNote.LastModifiedBy)
                Next
            End If
            If deletedNoteIDs IsNot Nothing AndAlso deletedNoteIDs.Count > 0 Then
                ' applying server revision on reminders table, so that it won't serve old values on fetch due to pagination.
                OMDB.DeleteNoteByMessageIDs(deletedNoteIDs.ToArray(), serverRevision)
                ' Raises one delete event per message ID, after the repository delete has run.
                For Each id As String In deletedNoteIDs
                    EventHandlers.RaiseDeleteNotes(id)
                Next
            End If
        Catch ex As Exception
            ' Exceptions are logged and passed on to the caller, so no new revision is stored.
            ' Adds, updates or deletes already done before the failure are not undone here.
            DebugLog.Write(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the repository's result for deleting these message IDs, or False for a Nothing list.
    ''' After an exception is logged, the function returns its default value, False.
    ''' </summary>
    Public Shared Function DeleteNotes(OMDB As OMRepository, deletedNotesMessageIDs As List(Of String)) As Boolean
        Try
            If deletedNotesMessageIDs Is Nothing Then
                Return False
            End If
            Return OMDB.DeleteNotes(deletedNotesMessageIDs)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Joins message IDs with commas; for example, IDs a and b give a,b. A Nothing list gives an
    ''' empty string, and after a logged exception the result is Nothing.
    ''' </summary>
    Public Shared Function GetModifiedNotes(notes As List(Of Notes)) As String
        Try
            If notes Is Nothing Then
                Return ""
            End If
            Return String.Join(",", notes.[Select](Function(n) n.MessageID).ToArray())
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Resets normal-note state before a new round; a local revision of -1 means no revision has
    ''' been read yet.
    ''' </summary>
    Private Shared Sub ClearNotesValues()
        _notesModified = False
        _localRevision = -1
        _dbNotes = Nothing
    End Sub

    ''' <summary>
    ''' Values sent in the cmd attribute to select the operation.
    ''' </summary>
    Enum CAD As Integer
        ' Sync Normal Notes
        SyncNormalNotes = 109

        ' Sync Shared Notes
        SyncSharedNotes = 110

        ' Get Notes History
        NotesHitory = 111
    End Enum

    ''' <summary>
    ''' Values of the step attribute. Each sync runs the request and reply pairs in the order STEP1,
    ''' STEP2, STEP3.
    ''' </summary>
    Enum SyncSteps As Integer
        STEP1 = 1
        STEP2 = 2
        STEP3 = 3
    End Enum

    ''' <summary>
    ''' Value written to the mt attribute of every message that GetXmppMessage builds.
    ''' </summary>
    Enum MESSAGE_TYPE As UShort
        Others = 5
    End Enum

    ''' <summary>
    ''' Handles replies to a normal-note sync: it dispatches on the step attribute, then decides on
    ''' the reload and completion events. isSynchronized is True when a handler has sent a further
    ''' request, meaning the round is still running.
    ''' </summary>
    Public Shared Sub ProcessNotesSteps(pluginID As String, dbPath As String, m As client.Message)
        Try
            If Not m.HasAttribute("step") Then
                Return
            End If
            Dim step1 As Short
            Dim isSynchronized As Boolean
            ' A non-numeric step parses to 0 and matches no case, so only the reload and
            ' completion checks run.
            Short.TryParse(m.GetAttribute("step"), step1)
            Select Case step1
                Case CInt(SyncSteps.STEP1)
                    isSynchronized = ResponseNotesStep1(pluginID, dbPath, m)
                    Exit Select
                Case CInt(SyncSteps.STEP2)
                    isSynchronized = ResponseNotesStep2(pluginID, dbPath, m)
                    Exit Select
                Case CInt(SyncSteps.STEP3)
                    ' The step 3 reply is the last one, so the round always ends here.
                    isSynchronized = False
                    ResponseNotesStep3(dbPath, m)
                    Exit Select
            End Select
            ' A reload is raised only when this round changed data and a refresh was requested.
            ' Clearing the flag makes it fire once.
            If _notesModified AndAlso _needRefreshNotes Then
                _needRefreshNotes = False
                EventHandlers.RaiseReloadNotes(_resultArg)
            End If
            ' Completion is raised whenever no next request went out, including when a handler
            ' failed and returned False.
            If Not isSynchronized Then
                EventHandlers.RaiseSyncCompleted()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a normal-note round: it resets state, records the local max revision and the pending
    ''' local changes in the shared fields, and sends both as JSON. The reply handlers read these
    ''' fields, so this must run first.
    ''' </summary>
    Public Shared Sub RequestNotesStep1(sArg As SyncArg)
        Try
            ClearNotesValues()
            Dim OMDB As New OMRepository(sArg.DBPath)
            Dim syncNotes As New SynchronizeNotes()
            _localRevision = OMDB.GetMaxRevision()
            _dbNotes = OMDB.GetNotesChangesFromLocalDB()
            syncNotes.revision = _localRevision
            syncNotes.userid = CInt(UserServices.GetCurrentUser().UserId)
            syncNotes.notes = _dbNotes
            Dim data As String = JsonConvert.SerializeObject(syncNotes)
            UserServices.SendMessage(GetXmppMessage(sArg.PluginID, CAD.SyncNormalNotes, data, SyncSteps.STEP1))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the step 1 reply. When the revisions are equal, it requests step 2 and returns True.
    ''' Otherwise it merges the server's notes, stores the server's revision and returns False,
    ''' which ends the round. An empty or failed reply also returns False.
    ''' </summary>
    Public Shared Function ResponseNotesStep1(pluginID As String, dbPath As String, m As client.Message) As Boolean
        Dim isNotesSynchronized As Boolean = False
        Try
            Dim OMDB As New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            If syncNotes Is Nothing Then
                Return isNotesSynchronized
            End If
            If syncNotes.revision = _localRevision Then
                isNotesSynchronized = True
                RequestNotesStep2(pluginID)
            Else
                ' _notesModified lets ProcessNotesSteps raise a reload for this change.
                _notesModified = True
                Synchronizedata(OMDB, syncNotes.notes, syncNotes.revision, 0, 0)
                OMDB.UpdateLatestRevision(syncNotes.revision)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return isNotesSynchronized
    End Function

    ''' <summary>
    ''' Sends only the revision and user ID; no notes go out in step 2.
    ''' </summary>
    Public Shared Sub RequestNotesStep2(pluginID As String)
        Try
            Dim syncNotes As New SynchronizeNotes()
            syncNotes.revision = _localRevision
            syncNotes.userid = CInt(UserServices.GetCurrentUser().UserId)
            Dim data As String = JsonConvert.SerializeObject(syncNotes)
            UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncNormalNotes, data, SyncSteps.STEP2))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the step 2 reply. On a new revision, the server's notes are merged first. If any of
    ''' them shares a message ID with the local changes captured in step 1, the whole set of local
    ''' changes is merged again on top, so the local values are stored last. The revision is then
    ''' adopted, and step 3 sends the local changes.
    ''' </summary>
    Public Shared Function ResponseNotesStep2(pluginID As String, dbPath As String, m As client.Message) As Boolean
        Dim isNotesSynchronized As Boolean = False
        Try
            Dim OMDB As New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            If syncNotes Is Nothing Then
                Return isNotesSynchronized
            End If
            If syncNotes.revision = _localRevision Then
                Console.WriteLine("You are using latest server version")
            Else
                Synchronizedata(OMDB, syncNotes.notes, syncNotes.revision, 0, 0)
                OMDB.UpdateLatestRevision(syncNotes.revision)
                Dim sendUpdatedNotes As Boolean = False
                If syncNotes.notes IsNot Nothing Then
                    For Each dNotes As Notes In syncNotes.notes
                        ' A nonzero Count converts to True, so a single overlapping message ID is
                        ' enough.
                        If _dbNotes.Where(Function(n) n.MessageID = dNotes.MessageID).Count() Then
                            sendUpdatedNotes = True
                            Exit For
                        End If
                    Next
                End If
                If sendUpdatedNotes Then
                    Synchronizedata(OMDB, _dbNotes, syncNotes.revision, 0, 0)
                End If
                ' _localRevision now equals the server's revision, which RequestNotesStep3 sends
                ' back.
                _localRevision = syncNotes.revision
                isNotesSynchronized = True
                RequestNotesStep3(pluginID)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return isNotesSynchronized
    End Function

    ''' <summary>
    ''' Final request: sends the adopted revision together with the local changes captured in step
    ''' 1.
    ''' </summary>
    Public Shared Sub RequestNotesStep3(pluginID As String)
        Try
            Dim syncNotes As New SynchronizeNotes()
            syncNotes.revision = _localRevision
            syncNotes.userid = CInt(UserServices.GetCurrentUser().UserId)
            syncNotes.notes = _dbNotes
            Dim data As String = JsonConvert.SerializeObject(syncNotes)
            UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncNormalNotes, data, SyncSteps.STEP3))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the step 3 reply: marks the round as modified and stores the returned revision as
    ''' the latest local revision.
    ''' </summary>
    Public Shared Sub ResponseNotesStep3(dbPath As String, m As client.Message)
        Try
            Dim OMDB As New OMRepository(dbPath)
            Dim body As String = m.Body
            _notesModified = True
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(body)
            OMDB.UpdateLatestRevision(syncNotes.revision)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a plugin message from the current user with a fresh unique Id and the mt, cmd and
    ''' pluginid attributes. step and rsid are added only when positive, so a history request
    ''' carries no step, and server ID 0 sends no rsid, which the reply parsers also read as 0.
    ''' After a logged exception it returns Nothing.
    ''' </summary>
    Private Shared Function GetXmppMessage(pluginID As String, cmd As CAD, content As String, Optional [step] As SyncSteps = 0, Optional remoteServerID As Long = 0) As client.Message
        Try
            Dim m As New client.Message()
            m.Type = client.MessageType.Plugin
            m.Id = Func.GetUniqueAlphaNumericID()
            m.SetAttribute("mt", CInt(MESSAGE_TYPE.Others))
            m.SetAttribute("cmd", CInt(cmd))
            m.SetAttribute("pluginid", pluginID)
            If [step] > 0 Then
                m.SetAttribute("step", CInt([step]))
            End If
            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If
            m.From = UserServices.GetCurrentUser().JKey
            m.Body = content
            Return m
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
#Region "Shared Notes"
    ''' <summary>
    ''' Shared-note counterpart of ProcessNotesSteps. The rsid attribute selects which server's
    ''' state a reply belongs to; a missing or unparsable rsid means server 0.
    ''' </summary>
    Public Shared Sub ProcessSharedNotesSteps(pluginID As String, dbPath As String, m As client.Message)
        Try
            If Not m.HasAttribute("step") Then
                Return
            End If
            Dim remoteServerID As Long
            Dim step1 As Short
            Dim isSynchronized As Boolean
            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            ' Looked up before dispatch so the reload check uses the same entry the step handler
            ' updates. It is Nothing when no step 1 request registered this server.
            Dim snSyncDetails As SharedNotesSyncDetails = GetSharedNotesSyncDetails(remoteServerID)
            Short.TryParse(m.GetAttribute("step"), step1)
            Select Case step1
                Case CInt(SyncSteps.STEP1)
                    isSynchronized = ResponseSharedNotesStep1(pluginID, dbPath, m)
                    Exit Select
                Case CInt(SyncSteps.STEP2)
                    isSynchronized = ResponseSharedNotesStep2(pluginID, dbPath, m)
                    Exit Select
                Case CInt(SyncSteps.STEP3)
                    ResponseSharedNotesStep3(dbPath, m)
                    isSynchronized = False
                    Exit Select
            End Select
            ' A reload fires only for a server whose round reported success, and only while a
            ' refresh is pending. Clearing the flag means later replies from other servers in the
            ' same round do not reload again unless SetNeedRefresh is called.
            If snSyncDetails IsNot Nothing AndAlso snSyncDetails.ResultArg.Success AndAlso _needRefreshSharedNotes Then
                _needRefreshSharedNotes = False
                EventHandlers.RaiseReloadNotes(snSyncDetails.ResultArg)
            End If
            If Not isSynchronized Then
                EventHandlers.RaiseSyncCompleted()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Syncs the notes from remote server details
    ''' </summary>
    ''' <param name="remoteServerID"></param>
    Public Shared Sub SyncRemoteServerSharedNotes(pluginID As String, dbPath As String, remoteServerID As Long)
        Try
            Dim OMDB As New OMRepository(dbPath)
            ' Starts a round for this one server: its max shared revision and its pending local
            ' changes become the step 1 request, which replaces any earlier state for that server.
            Dim sharedRevision As Long = OMDB.GetMaxRevisionOfSharedNotesByRemoteServerID(remoteServerID)
            Dim modifiedSharedNotes As List(Of Notes) = OMDB.GetSharedNotesChangesFromLocalDB(remoteServerID)
            RequestSharedNotesStep1(pluginID, dbPath, New Notes() With {.RemoteServerID = remoteServerID, .Revision = sharedRevision}, modifiedSharedNotes)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one step 1 request per remote server, each replacing only its own server's state, so
    ''' the answer to a request still in flight finds it. Each request carries only the local
    ''' changes for that server.
    ''' </summary>
    Public Shared Sub RequestSharedNotesStep1(pluginID As String, dbPath As String)
        Try
            InitSharedNotesValues()
            Dim OMDB As New OMRepository(dbPath)
            ' One entry per remote server, with that server's highest shared revision in Revision.
            Dim rSharedNotesList As List(Of Notes) = OMDB.GetMaxRevisionOfSharedNotesByRemoteServerID()
            Dim modifiedSharedNotes As List(Of Notes) = OMDB.GetSharedNotesChangesFromLocalDB()
            If rSharedNotesList Is Nothing Then
                rSharedNotesList = New List(Of Notes)()
            End If
            ' Server 0 is always included, at revision -1 when it has no stored revision. For
            ' example, an empty database sends a single request for server 0 at revision -1.
            If rSharedNotesList.Where(Function(n) n.RemoteServerID = 0).Count() = 0 Then
                rSharedNotesList.Add(New Notes() With {
                    .RemoteServerID = 0,
                    .Revision = -1
                })
            End If
            For Each rSharedNotes As Notes In rSharedNotesList
                ' A local change whose RemoteServerID matches no entry here is sent in none of the
                ' requests.
                Dim snChangesForCurrentRemoteServerID As List(Of Notes) = modifiedSharedNotes.Where(Function(n) n.RemoteServerID = rSharedNotes.RemoteServerID).ToList()
                RequestSharedNotesStep1(pluginID, dbPath, rSharedNotes, snChangesForCurrentRemoteServerID)
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers this server's state before sending, so the reply can find it. It then sends that
    ''' server's revision and changes, with the server ID in rsid. RemoteServerID must have a value,
    ''' because .Value is read.
    ''' </summary>
    Public Shared Sub RequestSharedNotesStep1(pluginID As String, dbPath As String, rSharedNotes As Notes, modifiedSharedNotes As List(Of Notes))
        Try
            AddSharedNotesSyncDetails(rSharedNotes, modifiedSharedNotes)
            Dim syncNotes As New SynchronizeNotes()
            syncNotes.revision = rSharedNotes.Revision
            syncNotes.userid = CInt(UserServices.GetCurrentUser().UserId)
            syncNotes.notes = modifiedSharedNotes
            Dim data As String = JsonConvert.SerializeObject(syncNotes)
            UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncSharedNotes, data, SyncSteps.STEP1, rSharedNotes.RemoteServerID.Value))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the step 1 reply for one server. Deletions the server lists are applied first. An
    ''' equal revision moves on to step 2 and returns True; a different one merges the server's
    ''' notes, records success and the changed IDs, and stores that server's revision. Returns False
    ''' without acting when no state exists for the server.
    ''' </summary>
    Public Shared Function ResponseSharedNotesStep1(pluginID As String, dbPath As String, m As client.Message) As Boolean
        Dim isNotesSynchronized As Boolean = False
        Try
            Dim OMDB As New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes
            Dim body As String = m.Body
            Dim remoteServerID As Long
            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            Dim snSyncDetails As SharedNotesSyncDetails = GetSharedNotesSyncDetails(remoteServerID)
            If snSyncDetails Is Nothing Then
                Return isNotesSynchronized
            End If
            ' Reset so that only deletions from this reply count.
            snSyncDetails.DeletedSharedNotesExists = False
            syncNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(body)

            If syncNotes Is Nothing Then
                Return isNotesSynchronized
            End If
            If syncNotes.deletednotes IsNot Nothing Then
                Dim deletedNotesExists As Boolean = DeleteNotes(OMDB, syncNotes.deletednotes)
                snSyncDetails.DeletedSharedNotesExists = deletedNotesExists
            End If
            If syncNotes.revision = snSyncDetails.LocalSharedRevision Then
                isNotesSynchronized = True
                RequestSharedNotesStep2(pluginID, snSyncDetails)
            Else
                snSyncDetails.ResultArg.Success = True
                snSyncDetails.ResultArg.ModifiedNotes = GetModifiedNotes(syncNotes.notes)
                Synchronizedata(OMDB, syncNotes.notes, syncNotes.revision, 0, remoteServerID)
                OMDB.UpdateSharedNotesLatestRevision(remoteServerID, syncNotes.revision)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return isNotesSynchronized
    End Function

    ''' <summary>
    ''' Sends only this server's recorded revision; no notes are included in step 2.
    ''' </summary>
    Public Shared Sub RequestSharedNotesStep2(pluginID As String, snSyncDetails As SharedNotesSyncDetails)
        Try
            Dim syncNotes As New SynchronizeNotes()
            syncNotes.revision = snSyncDetails.LocalSharedRevision
            syncNotes.userid = CInt(UserServices.GetCurrentUser().UserId)
            Dim data As String = JsonConvert.SerializeObject(syncNotes)
            UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncSharedNotes, data, SyncSteps.STEP2, snSyncDetails.RemoteServerID))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the step 2 reply for one server, mirroring ResponseNotesStep2 but using the
    ''' per-server state entry, and passing a prevRevision read from the prevision attribute into
    ''' each merge.
    ''' </summary>
    Public Shared Function ResponseSharedNotesStep2(pluginID As String, dbPath As String, m As client.Message) As Boolean
        Dim isNotesSynchronized As Boolean = False
        Try
            Dim OMDB As New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes
            Dim body As String = m.Body
            Dim remoteServerID As Long
            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            Dim snSyncDetails As SharedNotesSyncDetails = GetSharedNotesSyncDetails(remoteServerID)
            Dim prevRevision As Integer
            ' A missing or unparsable prevision leaves 0, so add events are raised; only -1
            ' silences them.
            Int32.TryParse(m.GetAttribute("prevision"), prevRevision)
            syncNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(body)
            If syncNotes Is Nothing Then
                Return isNotesSynchronized
            End If
            ' When the revisions agree, nothing is merged, but success is still reported if step 1
            ' deleted notes, so a reload can show those deletions.
            If syncNotes.revision = snSyncDetails.LocalSharedRevision Then
                Console.WriteLine("You are using latest server version")
                If snSyncDetails.DeletedSharedNotesExists Then
                    snSyncDetails.ResultArg.Success = True
                End If
            Else
                ' ModifiedNotes lists the merged server notes. Success is not set here; the step 3
                ' reply sets it.
                snSyncDetails.ResultArg.ModifiedNotes = GetModifiedNotes(syncNotes.notes)
                Synchronizedata(OMDB, syncNotes.notes, syncNotes.revision, prevRevision, remoteServerID)
                OMDB.UpdateSharedNotesLatestRevision(remoteServerID, syncNotes.revision)
                Dim sendUpdatedNotes As Boolean = False
                If syncNotes.notes IsNot Nothing Then
                    For Each dNotes As Notes In syncNotes.notes
                        If snSyncDetails.DbSharedNotes.Where(Function(n) n.MessageID = dNotes.MessageID).Count() Then
                            sendUpdatedNotes = True
                            Exit For
                        End If
                    Next
                End If
                If sendUpdatedNotes Then
                    ' All of this server's local changes are merged after the server notes, so for
                    ' overlapping message IDs the local values are stored last.
                    Synchronizedata(OMDB, snSyncDetails.DbSharedNotes, syncNotes.revision, prevRevision, remoteServerID)
                End If
                snSyncDetails.LocalSharedRevision = syncNotes.revision
                isNotesSynchronized = True
                RequestSharedNotesStep3(pluginID, snSyncDetails)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return isNotesSynchronized
    End Function

    ''' <summary>
    ''' Sends this server's adopted revision together with its local changes.
    ''' </summary>
    Public Shared Sub RequestSharedNotesStep3(pluginID As String, snSyncDetails As SharedNotesSyncDetails)
        Try
            Dim syncNotes As New SynchronizeNotes()
            syncNotes.revision = snSyncDetails.LocalSharedRevision
            syncNotes.userid = CInt(UserServices.GetCurrentUser().UserId)
            syncNotes.notes = snSyncDetails.DbSharedNotes
            Dim data As String = JsonConvert.SerializeObject(syncNotes)
            UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncSharedNotes, data, SyncSteps.STEP3, snSyncDetails.RemoteServerID))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Final shared-note reply: marks the round successful, stores the returned revision for the
    ''' server recorded in the state entry, and applies any deletions the server lists.
    ''' </summary>
    Public Shared Sub ResponseSharedNotesStep3(dbPath As String, m As client.Message)
        Try
            Dim OMDB As New OMRepository(dbPath)
            Dim body As String = m.Body
            Dim remoteServerID As Long
            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            Dim snSyncDetails As SharedNotesSyncDetails = GetSharedNotesSyncDetails(remoteServerID)
            snSyncDetails.ResultArg.Success = True
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(body)
            OMDB.UpdateSharedNotesLatestRevision(snSyncDetails.RemoteServerID, syncNotes.revision)
            If syncNotes.deletednotes IsNot Nothing Then
                Dim deletedNotesExists As Boolean = DeleteNotes(OMDB, syncNotes.deletednotes)
                snSyncDetails.DeletedSharedNotesExists = deletedNotesExists
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "History"
    ''' <summary>
    ''' The body is the user ID and the message ID joined by a pipe; for example, user 12 and
    ''' message x give 12|x. No step or rsid attributes are sent.
    ''' </summary>
    Public Shared Sub RequestNotesHistory(pluginID As String, messageID As String)
        Try
            Dim data As String = String.Format("{0}|{1}", UserServices.GetCurrentUser().UserId, messageID)
            UserServices.SendMessage(GetXmppMessage(pluginID, CAD.NotesHitory, data))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the deserialized history straight to the event; a body that fails to parse is only
    ''' logged.
    ''' </summary>
    Public Shared Sub ResponseNotesHistory(m As client.Message)
        Try
            EventHandlers.RaiseReadNotesHistory(JsonConvert.DeserializeObject(Of NotesHistoryResponse)(m.Body))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Notes-Files"
    ''' <summary>
    ''' Sends a bare command message with the caller's mt and cmd, and with no Id or body.
    ''' </summary>
    Public Shared Sub RequestNotesAsFile(mt As Short, cmd As Short, pluginID As String)
        Try
            Dim m As New client.Message()
            m.Type = client.MessageType.Plugin
            m.From = UserServices.GetCurrentUser().JKey
            m.SetAttribute("mt", CInt(mt))
            m.SetAttribute("cmd", CInt(cmd))
            m.SetAttribute("pluginid", pluginID)
            UserServices.SendMessage(m)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds local notes from a JSON file that holds both kinds. Reminders are cleared first.
    ''' Normal and shared notes are then merged with prevRevision -1, so no add events fire, and
    ''' each revision is stored; shared notes get server ID 0. Empty text or a Nothing result
    ''' returns before anything is cleared.
    ''' </summary>
    Public Shared Sub ProcessNotesFile(OMDB As OMRepository, fPath As String)
        Try
            Dim text As String = File.ReadAllText(fPath, System.Text.Encoding.UTF8)
            If String.IsNullOrEmpty(text) Then
                Return
            End If
            Dim syncNotes As SynchronizeBothNotes = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SynchronizeBothNotes)(text)
            If syncNotes Is Nothing Then
                Return
            End If
            OMDB.DeleteAllReminders()
            Synchronizedata(OMDB, syncNotes.Notes, CInt(syncNotes.Revision), -1, 0)
            OMDB.UpdateLatestRevision(CInt(syncNotes.Revision))
            Synchronizedata(OMDB, syncNotes.SharedNotes, CInt(syncNotes.SharedRevision), -1, 0)
            OMDB.UpdateSharedNotesLatestRevision(CInt(syncNotes.SharedRevision))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Shared Notes Sync Helper Methods"
    ''' <summary>
    ''' Creates the per-server list only if it is absent, so repeated calls keep existing entries.
    ''' </summary>
    Public Shared Sub InitSharedNotesValues()
        Try
            If _sharedNotesSyncDetails Is Nothing Then
                _sharedNotesSyncDetails = New List(Of SharedNotesSyncDetails)()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Shared Sub ClearSharedNotesValues()
        Try
            DisposeSharedNotesValues()
            InitSharedNotesValues()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops all per-server state. Afterwards, GetSharedNotesSyncDetails returns Nothing for every
    ''' server until a new step 1 request adds an entry.
    ''' </summary>
    Public Shared Sub DisposeSharedNotesValues()
        Try
            If _sharedNotesSyncDetails IsNot Nothing Then
                _sharedNotesSyncDetails.Clear()
                _sharedNotesSyncDetails = Nothing
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the SharedNotesSyncDetails object for the corresponding remoteServerID
    ''' </summary>
    ''' <param name="remoteServerID"></param>
    ''' <returns></returns>
    Private Shared Function GetSharedNotesSyncDetails(remoteServerID As Long) As SharedNotesSyncDetails
        ' Returns the first entry for the server ID, or Nothing when the list or the entry is
        ' missing.
        Try
            If _sharedNotesSyncDetails IsNot Nothing Then
                Return _sharedNotesSyncDetails.Where(Function(n) n.RemoteServerID = remoteServerID).FirstOrDefault()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Keeps at most one entry per server: the old entry is removed before the new one is added, so
    ''' a fresh step 1 restarts that server's round.
    ''' </summary>
    Private Shared Sub AddSharedNotesSyncDetails(rSharedNotes As Notes, modifiedSharedNotes As List(Of Notes))
        Try
            RemoveSharedNotesSyncDetails(rSharedNotes.RemoteServerID.Value)
            If _sharedNotesSyncDetails Is Nothing Then
                InitSharedNotesValues()
            End If
            _sharedNotesSyncDetails.Add(New SharedNotesSyncDetails() With {
                .RemoteServerID = rSharedNotes.RemoteServerID.Value,
                .LocalSharedRevision = rSharedNotes.Revision,
                .DbSharedNotes = modifiedSharedNotes
            })
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every entry with this ID; the Count check only skips the removal when there is none.
    ''' </summary>
    Private Shared Sub RemoveSharedNotesSyncDetails(remoteServerID As Long)
        Try
            If _sharedNotesSyncDetails IsNot Nothing Then
                If _sharedNotesSyncDetails.Where(Function(n) n.RemoteServerID = remoteServerID).Count() > 0 Then
                    _sharedNotesSyncDetails.RemoveAll(Function(n) n.RemoteServerID = remoteServerID)
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region
End Class
End Namespace
