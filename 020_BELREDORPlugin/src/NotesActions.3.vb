' Synchronizes local notes and shared notes with a server over XMPP chat messages in a three-step
' exchange, and imports a full notes snapshot from a JSON file. Each Request method serializes a
' SynchronizeNotes payload with Newtonsoft.Json and sends it with cmd and step attributes.
' Incoming replies enter through ProcessNotesSteps or ProcessSharedNotesSteps, which dispatch on
' the step attribute to the matching Response method, and that method may send the next request.
' Received notes are merged into the local database by Synchronizedata, which splits them into
' new, modified and deleted sets. Normal-notes sync keeps its state in shared fields reset when
' step 1 is requested, while shared-notes sync keeps one SharedNotesSyncDetails entry per remote
' server ID, created when that server's step 1 request is sent and found again through the rsid
' attribute on replies.
Imports Newtonsoft.Json
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet.protocol
Imports BELREDOR.OMDB
Imports BELREDOR.Packet.protocol.client

Namespace BELREDOR.Plugin
Public Class NotesActions
    ''' <summary>
    ''' Step numbers carried in the "step" attribute; STEP2 and STEP3 get 2 and 3 by implicit
    ''' increment from STEP1, and the Process methods compare the parsed attribute against these
    ''' values.
    ''' </summary>
    Public Enum SyncSteps
        STEP1 = 1
        STEP2
        STEP3
    End Enum

    ''' <summary>
    ''' Value that GetXmppMessage writes to the "mt" attribute of every message it builds.
    ''' </summary>
    Public Enum MESSAGE_TYPE As UShort
        Others = 5
    End Enum

    ''' <summary>
    ''' Command codes written to the "cmd" attribute; normal-notes sync, shared-notes sync and the
    ''' history request each use their own code.
    ''' </summary>
    Public Enum CAD
        SyncNormalNotes = 109
        SyncSharedNotes = 110
        NotesHitory = 111
    End Enum
#Region "Local Notes"
    ''' <summary>
    ''' Local notes revision read when step 1 is requested, and -1 after ClearNotesValues. Steps 1
    ''' and 2 compare it with the server revision, and step 2 overwrites it with the server revision
    ''' before step 3 reports it.
    ''' </summary>
    Private Shared _localRevision As Integer
    ''' <summary>
    ''' Locally changed notes read when step 1 is requested; step 3 sends them, and step 2 merges
    ''' them again when the server returns any of the same message IDs.
    ''' </summary>
    Private Shared _dbNotes As List(Of Notes)
    ''' <summary>
    ''' Set when a step 1 or step 3 reply applies server data; together with _needRefreshNotes it
    ''' decides whether ProcessNotesSteps raises the reload event.
    ''' </summary>
    Private Shared _notesModified As Boolean
    ''' <summary>
    ''' Set only through SetNeedRefresh; the reload events for normal notes are gated on it.
    ''' </summary>
    Private Shared _needRefreshNotes As Boolean
#End Region

#Region "Shared Notes"
    ''' <summary>
    ''' One entry per remote server ID for shared-notes syncs in progress; Nothing until
    ''' InitSharedNotesValues runs or the first entry is added.
    ''' </summary>
    Private Shared _sharedNotesSyncDetails As List(Of SharedNotesSyncDetails)
    ''' <summary>
    ''' Passed to the reload event raised after a normal-notes sync.
    ''' </summary>
    Private Shared _resultArg As New SharedNotesResultArg
    Private Shared _needRefreshSharedNotes As Boolean
#End Region

    ''' <summary>
    ''' Both parameters have no type, so they are Object and go through CBool; a value that CBool
    ''' cannot convert throws, and the first flag stays unchanged in that case only if the first
    ''' conversion is the one that fails.
    ''' </summary>
    Public Shared Sub SetNeedRefresh(needNotesRefresh, needSharedNotesRefresh)
        _needRefreshNotes = CBool(needNotesRefresh)
        _needRefreshSharedNotes = CBool(needSharedNotesRefresh)
    End Sub

#Region "Notes Synchronize Common methods"
    ''' <summary>
    ''' Any exception is logged and rethrown. Writes finished before the failure stay in the
    ''' database.
    ''' </summary>
    Public Shared Sub Synchronizedata(OMDB As OMRepository, notes As List(Of Notes), rev As Integer, Optional prevRevision As Integer = 0, Optional remoteServerID As Long = 0)
        Try
            ' A null list is a no-op, but an empty list still runs both database reads and reaches
            ' AddNotesUser at the end.
            If (notes Is Nothing) Then
                Return
            End If

            ' Sorting by MessageID fixes the order of inserts, updates and raised events. The list
            ' is new but holds the caller's Notes objects, so the NoteID writes further down reach
            ' the caller's notes too.
            notes = notes.OrderBy(Function(n) n.MessageID).ToList()
            Dim serverMsgIDs = notes.Select(Function(n) n.MessageID).ToArray()
            ' Looks up local rows by MessageID, because an incoming NoteID is not a local id: new
            ' rows store it as ServerNoteId.
            Dim serverNotes = OMDB.GetAllNotes(serverMsgIDs)

            Dim sharedNotes = notes.Where(Function(n) (n.UserID > 0)).ToList()
            Dim normalNotes = notes.Where(Function(n) (n.UserID = 0)).ToList()
            Dim deletedNotes As New List(Of String)()

            Dim modifiedNotes As New List(Of Notes)()
            Dim newNotes As New List(Of Notes)()
            Dim maxRev As Long

            ' Every incoming note is copied into a fresh Notes, and the database writes use the
            ' copy; NotesUserList is copied as the same reference.
            For Each note In notes
                Dim n As New Notes
                n.NoteID = note.NoteID
                n.Title = note.Title
                n.Description = note.Description
                n.IsDeleted = note.IsDeleted
                n.Revision = note.Revision
                n.LastModifiedDate = note.LastModifiedDate
                n.LastModifiedBy = note.LastModifiedBy
                n.UserID = note.UserID
                n.MsgFormat = note.MsgFormat
                n.MessageID = note.MessageID
                n.IsStickyNotes = note.IsStickyNotes
                n.XLocation = note.XLocation
                n.YLocation = note.YLocation
                n.StickyHeight = note.StickyHeight
                n.StickyWidth = note.StickyWidth
                n.StickyColor = note.StickyColor
                n.CreatedDate = note.CreatedDate
                n.Type = note.Type
                n.Arg1 = note.Arg1
                n.Arg2 = note.Arg2
                n.ServerNoteId = note.ServerNoteId
                n.ModuleType = note.ModuleType
                n.ModuleID = note.ModuleID
                n.SnoozeTime = note.SnoozeTime
                n.RemoteServerID = note.RemoteServerID
                n.IsLockedStickyNotes = note.IsLockedStickyNotes
                n.NotesUserList = note.NotesUserList
                n.IsStar = note.IsStar

                ' Deleted notes are only collected by MessageID, and maxRev keeps the largest
                ' revision among them; for example, deleted revisions 4 and 9 give maxRev 9. With
                ' no deletions, maxRev stays 0.
                If (n.IsDeleted) Then
                    If maxRev < n.Revision Then
                        maxRev = CLng(n.Revision)
                    End If

                    deletedNotes.Add(n.MessageID)
                Else
                    ' Only notes that will be inserted or updated get their CreatedDate converted
                    ' to local time.
                    If n.CreatedDate.HasValue Then
                        n.CreatedDate = n.CreatedDate.Value.ToLocalTime()
                    End If

                    ' updating note id from DB based on message ID
                    Dim serverNote = serverNotes.FirstOrDefault(Function(sn) sn.MessageID = n.MessageID)
                    ' Existing row: the local NoteID is kept on both the copy and the incoming
                    ' object, and the copy is stamped with the batch revision rev instead of its
                    ' own revision.
                    If (serverNote IsNot Nothing) Then
                        note.NoteID = serverNote.NoteID

                        n.NoteID = serverNote.NoteID
                        n.Revision = rev
                        n.LastModifiedBy = n.LastModifiedBy
                        n.LastModifiedDate = n.LastModifiedDate
                        modifiedNotes.Add(n)
                    Else
                        ' New row: the incoming NoteID moves to ServerNoteId, NoteID is cleared to
                        ' 0, and RemoteServerID is overwritten with the parameter, which is 0 for
                        ' normal-notes calls; the local id is read back after AddNotes.
                        n.ServerNoteId = n.NoteID
                        n.NoteID = 0
                        n.Revision = rev
                        n.RemoteServerID = remoteServerID
                        newNotes.Add(n)
                    End If

                End If
            Next

            If (newNotes IsNot Nothing AndAlso newNotes.Count > 0) Then
                OMDB.AddNotes(newNotes)

                ' updating note id from DB based on message ID
                serverNotes = OMDB.GetAllNotes(newNotes.Select(Function(n) n.MessageID).ToArray())

                Dim matchedNote As Notes
                For Each nnote In newNotes

                    matchedNote = serverNotes.FirstOrDefault(Function(sn) sn.MessageID = nnote.MessageID)

                    If (matchedNote IsNot Nothing) Then
                        Dim localNote = notes.FirstOrDefault(Function(n) n.MessageID = nnote.MessageID)

                        If (localNote IsNot Nothing) Then
                            localNote.NoteID = matchedNote.NoteID

                            ' Insert events are skipped only when prevRevision is -1, as
                            ' ProcessNotesFile passes for bulk import. The default 0, or any other
                            ' value from the prevision attribute, raises them with True as the
                            ' second argument.
                            If (prevRevision > -1) Then
                                EventHandlers.RaiseUpdateNotes(nnote.Type, True, nnote.MessageID, nnote.Title, nnote.Description, nnote.MsgFormat, nnote.LastModifiedBy)
                            End If
                        End If
                    End If
                Next
            End If

            If (modifiedNotes IsNot Nothing AndAlso modifiedNotes.Count > 0) Then
                ' Updates always raise an event with False as the second argument, during file
                ' import as well.
                OMDB.UpdateNotes(modifiedNotes)

                For Each mnote In modifiedNotes
                    EventHandlers.RaiseUpdateNotes(mnote.Type, False, mnote.MessageID, mnote.Title, mnote.Description, mnote.MsgFormat, mnote.LastModifiedBy)
                Next
            End If

            If (deletedNotes IsNot Nothing AndAlso deletedNotes.Count > 0) Then
                ' Deletion is by MessageID with the largest deleted revision. CInt narrows maxRev,
                ' which only ever holds Integer revisions.
                OMDB.DeleteNoteByMessageIDs(deletedNotes.ToArray(), CInt(maxRev))

                For Each msgID In deletedNotes
                    EventHandlers.RaiseDeleteNotes(msgID)
                Next

            End If

            ' Receives the full sorted list, deleted notes included, after the NoteIDs of existing
            ' and inserted notes have been copied onto it.
            OMDB.AddNotesUser(notes)
        Catch ex As Exception
            DebugLog.Write(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a null list. On an exception it logs, leaves the Try, and returns the
    ''' Boolean default False.
    ''' </summary>
    Public Shared Function DeleteNotes(OMDB As OMRepository, deletedNotesMessageIDs As List(Of String)) As Boolean
        Try
            If (deletedNotesMessageIDs Is Nothing) Then
                Return False
            End If

            Return OMDB.DeleteNotes(deletedNotesMessageIDs)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Joins message IDs with commas; for example, IDs a, b and c give "a,b,c". A null list gives
    ''' an empty string, and an exception gives Nothing.
    ''' </summary>
    Public Shared Function GetModifiedNotes(notes As List(Of Notes)) As String
        Try
            If (notes Is Nothing) Then
                Return ""
            End If
            Return String.Join(",", notes.Select(Function(n) n.MessageID).ToArray())
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Resets the normal-notes sync state before step 1; the refresh flags set by SetNeedRefresh
    ''' are left as they are.
    ''' </summary>
    Private Shared Sub ClearNotesValues()
        _notesModified = False

        _localRevision = -1
        _dbNotes = Nothing
    End Sub

    ''' <summary>
    ''' Handles a normal-notes reply. It dispatches on the step attribute, raises reload if server
    ''' data was applied and a refresh was requested, and raises sync completed unless the response
    ''' sent another request.
    ''' </summary>
    Public Shared Sub ProcessNotesSteps(pluginID As String, dbPath As String, m As Message)
        Try
            If Not m.HasAttribute("step") Then
                Exit Sub
            End If

            Dim stepCount As Short
            ' A missing or non-numeric step leaves stepCount at 0, which matches no case. No
            ' response runs, hasPendingNotesSyncStep stays False, and sync completed is raised.
            Short.TryParse(m.GetAttribute("step"), stepCount)
            Dim hasPendingNotesSyncStep As Boolean

            Select Case stepCount
                Case SyncSteps.STEP1
                    hasPendingNotesSyncStep = ResponseNotesStep1(pluginID, dbPath, m)
                Case SyncSteps.STEP2
                    hasPendingNotesSyncStep = ResponseNotesStep2(pluginID, dbPath, m)
                Case SyncSteps.STEP3
                    hasPendingNotesSyncStep = False
                    ResponseNotesStep3(dbPath, m)
            End Select


            ' _notesModified carries over from earlier steps of the same sync, because only
            ' requesting step 1 clears it.
            If _notesModified AndAlso _needRefreshNotes Then
                EventHandlers.RaiseReloadNotes(_resultArg)
            End If


            If Not hasPendingNotesSyncStep Then
                EventHandlers.RaiseSyncCompleted()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

#End Region

    ' Sync-1
    Public Shared Sub RequestNotesStep1(sArg As SyncArg)
        Try
            ' Clearing first ties the shared state to this sync only.
            ClearNotesValues()

            Dim omdb = New OMRepository(sArg.DBPath)
            Dim sNotes = New SynchronizeNotes
            ' The revision and the local changes go into shared fields because the step 2 and step
            ' 3 methods read them again.
            _localRevision = CInt(omdb.GetMaxRevision())
            _dbNotes = omdb.GetNotesChangesFromLocalDB()

            sNotes.revision = _localRevision
            sNotes.userid = CInt(User.UserServices.GetCurrentUser().UserId)
            sNotes.notes = _dbNotes

            Dim str As String = JsonConvert.SerializeObject(sNotes)
            User.UserServices.SendMessage(GetXmppMessage(sArg.PluginID, CAD.SyncNormalNotes, str, SyncSteps.STEP1))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a step 2 request was sent. Deserialization returning Nothing, or any
    ''' logged exception, gives False.
    ''' </summary>
    Public Shared Function ResponseNotesStep1(pluginID As String, dbPath As String, m As Message) As Boolean
        Dim hasPendingSyncStep As Boolean = False

        Try
            Dim omdb = New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)

            If (syncNotes Is Nothing) Then
                Return Nothing
            End If

            ' Equal revisions mean the server sent nothing newer, so step 2 is requested.
            ' Otherwise the server notes are merged and their revision is stored, which ends the
            ' sync. For example, local 5 and server 5 lead to step 2, while local 5 and server 8
            ' merge at revision 8.
            If (syncNotes.revision = _localRevision) Then
                hasPendingSyncStep = True
                RequestNotesStep2(pluginID)
            Else
                _notesModified = True
                Synchronizedata(omdb, syncNotes.notes, syncNotes.revision)
                omdb.UpdateLatestRevision(syncNotes.revision)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return hasPendingSyncStep
    End Function

    ' Sync-2
    Public Shared Sub RequestNotesStep2(pluginID As String)
        ' Sends only the local revision and user id, with no notes, tagged as step 2.
        Try
            Dim syncNotes = New SynchronizeNotes
            syncNotes.revision = _localRevision
            syncNotes.userid = CInt(User.UserServices.GetCurrentUser().UserId)
            Dim str As String = JsonConvert.SerializeObject(syncNotes)
            User.UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncNormalNotes, str, SyncSteps.STEP2))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when step 3 was requested. An unchanged revision, a null payload or a
    ''' logged exception all end the sync with False.
    ''' </summary>
    Public Shared Function ResponseNotesStep2(pluginID As String, dbPath As String, m As Message) As Boolean
        Dim hasPendingSyncStep As Boolean = False

        Try
            Dim omdb = New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            If (syncNotes Is Nothing) Then
                Return Nothing
            End If

            ' The same revision as before means no newer server data, so the sync ends without
            ' step 3.
            If (syncNotes.revision = _localRevision) Then
                Console.WriteLine("You are using latest server version")
                Return Nothing
            Else
                ' Server changes are merged first, so that re-applying _dbNotes below overwrites
                ' them for shared message IDs.
                Synchronizedata(omdb, syncNotes.notes, syncNotes.revision)
                omdb.UpdateLatestRevision(syncNotes.revision)

                ' local notes id altered
                Dim modifiedNotes = False
                ' _dbNotes must have been set by requesting step 1, or the Where call throws and
                ' the exception is logged. If the server returned any MessageID also in _dbNotes,
                ' all local changes are merged again at the new revision. For example, server A
                ' and B with local B and C re-applies B and C.
                If syncNotes.notes IsNot Nothing Then
                    For Each ntes In syncNotes.notes

                        If _dbNotes.Where(Function(n) n.MessageID = ntes.MessageID).Count() <> 0 Then
                            modifiedNotes = True
                            Exit For
                        End If
                    Next
                End If

                If modifiedNotes Then
                    Synchronizedata(omdb, _dbNotes, syncNotes.revision)
                End If
                ' local notes id altered

                _localRevision = syncNotes.revision
                ' _localRevision takes the server revision so that step 3 reports it.
                hasPendingSyncStep = True
                RequestNotesStep3(pluginID)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return hasPendingSyncStep
    End Function

    ' Sync-3
    Public Shared Sub RequestNotesStep3(pluginID As String)
        ' Sends the local changes from step 1 with the revision adopted in step 2.
        Try
            Dim syncNotes = New SynchronizeNotes
            syncNotes.revision = _localRevision
            syncNotes.userid = CInt(User.UserServices.GetCurrentUser().UserId)
            syncNotes.notes = _dbNotes
            Dim str As String = JsonConvert.SerializeObject(syncNotes)
            User.UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncNormalNotes, str, SyncSteps.STEP3))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub ResponseNotesStep3(dbPath As String, m As Message)
        Try
            Dim omdb = New OMRepository(dbPath)
            Dim str As String = m.Body

            ' Set before parsing, so ProcessNotesSteps can still raise reload when deserialization
            ' fails.
            _notesModified = True

            Dim syncNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(str)
            ' A null payload throws here and is logged, and the stored revision stays unchanged.
            omdb.UpdateLatestRevision(syncNotes.revision)


        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#Region "XMPP"

    ''' <summary>
    ''' Builds a chat message with mt, cmd and pluginid attributes. Step and rsid are added only
    ''' when positive, so a step of Nothing (0) or server 0 leaves them out. Returns Nothing if
    ''' building fails.
    ''' </summary>
    Private Shared Function GetXmppMessage(pluginID As String, cmd As CAD, content As String, Optional [step] As SyncSteps = Nothing, Optional remoteServerID As Long = 0) As Message
        Try
            Dim m As New Message()
            m.Type = MessageType.chat
            ' Each outgoing message gets a new alphanumeric id.
            m.Id = Func.GetUniqueAlphaNumericID()
            m.SetAttribute("mt", MESSAGE_TYPE.Others)
            m.SetAttribute("cmd", cmd)
            m.SetAttribute("pluginid", pluginID)

            If ([step] > 0) Then
                m.SetAttribute("step", [step])
            End If

            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If

            m.From = User.UserServices.GetCurrentUser().JKey
            m.Body = content

            Return m

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

#End Region


#Region "Shared Notes Synchronizations"


    ''' <summary>
    ''' Handles a shared-notes reply for the server named in rsid. It dispatches on step, raises
    ''' reload with that server's result when one was marked successful, and raises sync completed
    ''' unless a further request was sent.
    ''' </summary>
    Public Shared Sub ProcessSharedNotesSteps(pluginID As String, dbPath As String, m As Message)
        Try
            If Not m.HasAttribute("step") Then
                Exit Sub
            End If

            Dim remoteServerID As Long

            ' A missing or unparsable rsid means remote server 0.
            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If

            ' Fetched before dispatch. The response methods change this same entry, so the success
            ' flag read below reflects their work; the result is Nothing when no step 1 request
            ' was registered for this rsid.
            Dim snSyncDetails = GetSharedNotesSyncDetails(remoteServerID)

            Dim stepCount As Short
            Short.TryParse(m.GetAttribute("step"), stepCount)
            Dim hasPendingSharedNotesSyncStep As Boolean

            Select Case stepCount
                Case SyncSteps.STEP1
                    hasPendingSharedNotesSyncStep = ResponseSharedNotesStep1(pluginID, dbPath, m)
                Case SyncSteps.STEP2
                    hasPendingSharedNotesSyncStep = ResponseSharedNotesStep2(pluginID, dbPath, m)
                Case SyncSteps.STEP3
                    ResponseSharedNotesStep3(dbPath, m)
                    hasPendingSharedNotesSyncStep = False
            End Select

            If snSyncDetails IsNot Nothing AndAlso snSyncDetails.ResultArg.Success AndAlso _needRefreshSharedNotes Then
                EventHandlers.RaiseReloadNotes(snSyncDetails.ResultArg)
            End If

            If Not hasPendingSharedNotesSyncStep Then
                EventHandlers.RaiseSyncCompleted()
            End If


        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a shared-notes sync for a single server without clearing other servers' entries. A
    ''' Notes object carries its server ID and max revision, and CInt narrows the Long revision.
    ''' </summary>
    Public Shared Sub SyncRemoteServerSharedNotes(pluginID As String, dbPath As String, remoteServerID As Long)
        Try
            Dim omdb = New OMRepository(dbPath)
            Dim serverMaxRevision As Long = omdb.GetMaxRevisionOfSharedNotesByRemoteServerID(remoteServerID)
            Dim modifiedNotes = omdb.GetSharedNotesChangesFromLocalDB(remoteServerID)

            RequestSharedNotesStep1(pluginID, dbPath, New Notes With {.RemoteServerID = remoteServerID, .Revision = CInt(serverMaxRevision)}, modifiedNotes)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ' Sync-1
    Public Shared Sub RequestSharedNotesStep1(pluginID As String, dbPath As String)
        ' Clears all per-server state, then sends step 1 for each server that has a stored max
        ' revision, adding server 0 at revision -1 when absent. For example, stored servers 3 and
        ' 7 give requests for 3, 7 and 0.
        Try
            ClearSharedNotesValues()
            Dim omdb = New OMRepository(dbPath)
            Dim serverMaxRevisions = omdb.GetMaxRevisionOfSharedNotesByRemoteServerID()
            Dim modifiedAllSharedNotes = omdb.GetSharedNotesChangesFromLocalDB()

            If serverMaxRevisions Is Nothing Then
                serverMaxRevisions = New List(Of Notes)()
            End If

            If serverMaxRevisions.Where(Function(n) n.RemoteServerID = 0).Count() = 0 Then
                serverMaxRevisions.Add(New Notes With {.RemoteServerID = 0, .Revision = -1})
            End If

            Dim modifiedSharedNotes As List(Of Notes)

            For Each rMaxRevision In serverMaxRevisions

                ' Local shared changes are split by RemoteServerID, so each server receives only
                ' its own; modifiedAllSharedNotes must not be Nothing.
                modifiedSharedNotes = modifiedAllSharedNotes.Where(Function(n) n.RemoteServerID = rMaxRevision.RemoteServerID).ToList()

                RequestSharedNotesStep1(pluginID, dbPath, rMaxRevision, modifiedSharedNotes)
            Next

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the server's sync details before sending, so the reply's rsid can find them.
    ''' RemoteServerID.Value throws when the Notes has no server ID.
    ''' </summary>
    Public Shared Sub RequestSharedNotesStep1(pluginID As String, dbPath As String, rSharedNotes As Notes, modifiedSharedNotes As List(Of Notes))
        Try

            AddSharedNotesSyncDetails(rSharedNotes, modifiedSharedNotes)

            Dim syncNotes = New SynchronizeNotes
            syncNotes.revision = rSharedNotes.Revision
            syncNotes.userid = CInt(User.UserServices.GetCurrentUser().UserId)
            syncNotes.notes = modifiedSharedNotes
            Dim str As String = JsonConvert.SerializeObject(syncNotes)
            User.UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncSharedNotes, str, SyncSteps.STEP1, rSharedNotes.RemoteServerID.Value))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when step 2 was requested. A reply for an unregistered server, a null
    ''' payload or a logged exception give False.
    ''' </summary>
    Public Shared Function ResponseSharedNotesStep1(pluginID As String, dbPath As String, m As Message) As Boolean
        Dim remoteServerID As Long
        Dim hasPendingSyncStep As Boolean = False

        Try
            Dim omdb = New OMRepository(dbPath)
            Dim syncNotes As SynchronizeNotes
            Dim msgBody = m.Body

            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If

            Dim snSyncDetails = GetSharedNotesSyncDetails(remoteServerID)

            If snSyncDetails Is Nothing Then
                Return Nothing
            End If

            ' Cleared per reply, so the deletion flag only reflects this step 1 reply.
            snSyncDetails.DeletedSharedNotesExists = False

            syncNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(msgBody)

            If (syncNotes Is Nothing) Then
                Return Nothing
            End If

            ' Server deletions are applied before the revision check, so they take effect whether
            ' or not step 2 follows; step 2 reads the outcome.
            If syncNotes.deletednotes IsNot Nothing Then
                snSyncDetails.DeletedSharedNotesExists = DeleteNotes(omdb, syncNotes.deletednotes)
            End If

            ' The same revision leads to step 2. A different one marks success, records the
            ' received message IDs, merges them under this server's ID with insert events on, and
            ' stores the revision for this server.
            If (syncNotes.revision = snSyncDetails.LocalSharedRevision) Then
                hasPendingSyncStep = True
                RequestSharedNotesStep2(pluginID, snSyncDetails)
            Else
                snSyncDetails.ResultArg.Success = True
                snSyncDetails.ResultArg.ModifiedNotes = GetModifiedNotes(syncNotes.notes)
                Synchronizedata(omdb, syncNotes.notes, syncNotes.revision, 0, remoteServerID)
                omdb.UpdateSharedNotesLatestRevision(remoteServerID, syncNotes.revision)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return hasPendingSyncStep
    End Function

    ' Sync-2
    Public Shared Sub RequestSharedNotesStep2(pluginID As String, snSyncDetails As SharedNotesSyncDetails)
        ' Sends only this server's local revision, tagged with its server ID as rsid.
        Try
            Dim syncNotes = New SynchronizeNotes
            syncNotes.revision = snSyncDetails.LocalSharedRevision
            syncNotes.userid = CInt(User.UserServices.GetCurrentUser().UserId)
            Dim str As String = JsonConvert.SerializeObject(syncNotes)
            User.UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncSharedNotes, str, SyncSteps.STEP2, snSyncDetails.RemoteServerID))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the normal-notes step 2 for one server, but passes the prevision attribute to the
    ''' merges and leaves success to be set by step 3.
    ''' </summary>
    Public Shared Function ResponseSharedNotesStep2(pluginID As String, dbPath As String, m As Message) As Boolean
        Dim snRemoteServerID As Long
        Dim prevRevision As Integer

        Dim hasPendingSyncStep As Boolean = False
        Dim modifiedNotes As Boolean

        Try
            Dim omdb = New OMRepository(dbPath)
            Dim msgBody = m.Body

            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), snRemoteServerID)
            End If

            ' The entry must exist; otherwise the revision comparison below throws, is logged, and
            ' the method returns False.
            Dim snSyncDetails = GetSharedNotesSyncDetails(snRemoteServerID)

            ' A missing prevision attribute leaves 0; a value of -1 would suppress insert events
            ' in Synchronizedata.
            Int32.TryParse(m.GetAttribute("prevision"), prevRevision)
            Dim syncNotes As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(msgBody)

            If (syncNotes Is Nothing) Then
                Return Nothing
            End If
            If (syncNotes.revision = snSyncDetails.LocalSharedRevision) Then
                Console.WriteLine("You are using latest server version")

                ' With no newer server data, success is reported only if step 1 deleted notes, so
                ' deletions alone still trigger a reload.
                If snSyncDetails.DeletedSharedNotesExists Then
                    snSyncDetails.ResultArg.Success = True
                End If

                Return Nothing
            Else
                snSyncDetails.ResultArg.ModifiedNotes = GetModifiedNotes(syncNotes.notes)
                Synchronizedata(omdb, syncNotes.notes, syncNotes.revision, prevRevision, snRemoteServerID)
                omdb.UpdateSharedNotesLatestRevision(snRemoteServerID, syncNotes.revision)

                ' local notes id altered
                If syncNotes.notes IsNot Nothing Then
                    For Each ntes In syncNotes.notes

                        ' If the server returned any MessageID also among this server's local
                        ' changes, those changes are merged again after the server data.
                        If snSyncDetails.DbSharedNotes.Where(Function(n) n.MessageID = ntes.MessageID).Count() <> 0 Then
                            modifiedNotes = True
                            Exit For
                        End If
                    Next
                End If

                If modifiedNotes Then
                    Synchronizedata(omdb, snSyncDetails.DbSharedNotes, syncNotes.revision, prevRevision, snRemoteServerID)
                End If
                ' local notes id altered

                snSyncDetails.LocalSharedRevision = syncNotes.revision
                hasPendingSyncStep = True
                RequestSharedNotesStep3(pluginID, snSyncDetails)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return hasPendingSyncStep
    End Function

    ' Sync-3
    Public Shared Sub RequestSharedNotesStep3(pluginID As String, snSyncDetails As SharedNotesSyncDetails)
        ' Sends this server's local changes from step 1 with the revision adopted in step 2.
        Try
            Dim syncNotes = New SynchronizeNotes
            syncNotes.revision = snSyncDetails.LocalSharedRevision
            syncNotes.userid = CInt(User.UserServices.GetCurrentUser().UserId)
            syncNotes.notes = snSyncDetails.DbSharedNotes
            Dim str As String = JsonConvert.SerializeObject(syncNotes)
            User.UserServices.SendMessage(GetXmppMessage(pluginID, CAD.SyncSharedNotes, str, SyncSteps.STEP3, snSyncDetails.RemoteServerID))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub ResponseSharedNotesStep3(dbPath As String, m As Message)
        Try
            Dim omdb = New OMRepository(dbPath)
            Dim str As String

            Dim remoteServerID As Long
            Dim snSyncDetails As SharedNotesSyncDetails


            str = m.Body

            If m.HasAttribute("rsid") Then
                Long.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If

            snSyncDetails = GetSharedNotesSyncDetails(remoteServerID)
            ' Success is set before parsing, so reload fires once this reply arrives for a
            ' registered server; an unregistered server makes this line throw, and the exception
            ' is logged.
            snSyncDetails.ResultArg.Success = True

            Dim syncNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(str)
            ' Stores the revision under the entry's server ID, which equals the parsed rsid.
            omdb.UpdateSharedNotesLatestRevision(snSyncDetails.RemoteServerID, syncNotes.revision)

            ' Deletions sent with the final reply are applied after the revision is stored.
            If syncNotes.deletednotes IsNot Nothing Then
                snSyncDetails.DeletedSharedNotesExists = DeleteNotes(omdb, syncNotes.deletednotes)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Shared Notes history"
    Public Shared Sub RequestNotesHistory(pluginID As String, messageID As String)
        Try
            ' The body is "userId|messageID"; for example, user 12 and message abc give "12|abc".
            ' No step is passed, so the message has no step attribute.
            Dim bodyStr = String.Format("{0}|{1}", User.UserServices.GetCurrentUser().UserId, messageID)
            User.UserServices.SendMessage(GetXmppMessage(pluginID, CAD.NotesHitory, bodyStr))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub ResponseNotesHistory(m As Message)
        Try
            ' The deserialized history is passed straight to the event, including Nothing for an
            ' empty body.
            EventHandlers.RaiseReadNotesHistory(JsonConvert.DeserializeObject(Of NotesHistoryResponse)(m.Body))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "File based data sync"

    ''' <summary>
    ''' Builds its message directly with caller-supplied mt and cmd, and sets no message id or body,
    ''' unlike GetXmppMessage.
    ''' </summary>
    Public Shared Sub RequestNotesAsFile(mt As Short, cmd As Short, pluginID As String)
        Try
            Dim m = New Message() With {
                .Type = MessageType.chat
            }

            m.From = User.UserServices.GetCurrentUser().JKey
            m.SetAttribute("mt", mt)
            m.SetAttribute("cmd", cmd)
            m.SetAttribute("pluginid", pluginID)

            User.UserServices.SendMessage(m)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a full snapshot. Reminders are cleared, then normal and then shared notes are merged
    ''' with prevRevision -1 so inserts raise no events, and each revision is stored after its
    ''' merge. An empty file or null JSON stops before any change.
    ''' </summary>
    Public Shared Sub ProcessNotesFile(OMDB As OMRepository, fPath As String)
        Try
            Dim str = IO.File.ReadAllText(fPath, Text.Encoding.UTF8)
            If (String.IsNullOrEmpty(str)) Then
                Return
            End If

            Dim notes = JsonConvert.DeserializeObject(Of SynchronizeBothNotes)(str)

            If (notes Is Nothing) Then
                Return
            End If

            OMDB.DeleteAllReminders()

            ' Synchronizedata rethrows, so a failure here is logged by this method's Catch and the
            ' shared notes are not applied.
            Synchronizedata(OMDB, notes.Notes, CInt(notes.Revision), -1)

            OMDB.UpdateLatestRevision(CInt(notes.Revision))

            ' No remote server ID is passed, so new shared notes get RemoteServerID 0, and the
            ' shared revision is stored without a server ID.
            Synchronizedata(OMDB, notes.SharedNotes, CInt(notes.SharedRevision), -1)
            OMDB.UpdateSharedNotesLatestRevision(CInt(notes.SharedRevision))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

#Region "Shared Notes Sync details"

    ''' <summary>
    ''' Creates the list only when absent, so existing per-server entries are kept.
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

    ''' <summary>
    ''' Discards every per-server entry and leaves an empty list, as RequestSharedNotesStep1 needs
    ''' before registering servers again.
    ''' </summary>
    Private Shared Sub ClearSharedNotesValues()
        Try
            DisposeSharedNotesValues()
            InitSharedNotesValues()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the list and sets it to Nothing; later lookups then return Nothing until an entry is
    ''' added.
    ''' </summary>
    Public Shared Sub DisposeSharedNotesValues()
        Try
            If (_sharedNotesSyncDetails Is Nothing) Then
                Return
            End If

            _sharedNotesSyncDetails.Clear()
            _sharedNotesSyncDetails = Nothing
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first entry for the server ID, or Nothing when the list does not exist or has no
    ''' match.
    ''' </summary>
    Private Shared Function GetSharedNotesSyncDetails(remoteServerID As Long) As SharedNotesSyncDetails
        Try
            Return If(_sharedNotesSyncDetails Is Nothing, Nothing, _sharedNotesSyncDetails.Where(Function(n) n.RemoteServerID = remoteServerID).FirstOrDefault())

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Replaces any earlier entry for the same server, which keeps one entry per ID. The
    ''' changed-notes list is stored as given, then sent in step 3 and merged again in step 2.
    ''' </summary>
    Private Shared Sub AddSharedNotesSyncDetails(rSharedNotes As Notes, modifiedSharedNotes As List(Of Notes))
        Try

            ' Requires RemoteServerID to have a value; otherwise Value throws and nothing is
            ' registered.
            RemoveSharedNotesSyncDetails(rSharedNotes.RemoteServerID.Value)

            If (_sharedNotesSyncDetails Is Nothing) Then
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
    ''' Removes every entry for the server ID; nothing changes when the list is Nothing or has no
    ''' match.
    ''' </summary>
    Private Shared Sub RemoveSharedNotesSyncDetails(remoteServerID As Long)
        Try
            If (_sharedNotesSyncDetails IsNot Nothing AndAlso _sharedNotesSyncDetails.Where(Function(n) n.RemoteServerID = remoteServerID).Count() > 0) Then
                _sharedNotesSyncDetails.RemoveAll(Function(n) n.RemoteServerID = remoteServerID)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region


End Class
End Namespace
