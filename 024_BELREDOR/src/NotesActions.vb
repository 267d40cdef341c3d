Imports System.IO
Imports Newtonsoft.Json
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Handles notes-synchronization messages. Each handler reads the JSON or text body and reads or
''' writes notes through gLS. It then replaces the body with a reply, swaps the addresses and sends
''' the same message back. Private notes and shared notes keep separate revision counters, so each
''' has its own pair of step handlers.
''' </summary>
Public Class NotesActions


#Region "Private sub"

    ''' <summary>
    ''' Dispatches a private-notes sync message by its "step" attribute: steps 1 and 3 upload client
    ''' changes and step 2 only downloads. A missing attribute returns at once. A non-numeric value
    ''' leaves currentStep at 0, which matches no case, so nothing is sent. Exceptions are logged
    ''' and not raised to the caller.
    ''' </summary>
    Public Shared Sub ProcessNotesSteps(CUser As User, c As XmppConnection, m As Message)
        Try
            If Not m.HasAttribute("step") Then Return
            Dim currentStep As Short
            Short.TryParse(m.GetAttribute("step"), currentStep)
            Select Case currentStep
                Case 1, 3
                    ProcessStep1or3(CUser, c, m)
                Case 2
                    ProcessStep2(CUser, c, m)
            End Select
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same dispatch as ProcessNotesSteps, but routed to the shared-notes handlers, which use the
    ''' shared revision counter.
    ''' </summary>
    Public Shared Sub ProcessSharedNotesSteps(CUser As User, c As XmppConnection, m As Message)
        Try
            If Not m.HasAttribute("step") Then Return
            Dim currentStep As Short
            Short.TryParse(m.GetAttribute("step"), currentStep)
            Select Case currentStep
                Case 1, 3
                    ProcessSharedNotesStep1or3(CUser, c, m)
                Case 2
                    ProcessSharedNotesStep2(CUser, c, m)
            End Select
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the client's notes only when the client's revision equals the server's current
    ''' maximum, so a client that is behind must download first. Otherwise the reply just echoes the
    ''' client's revision. All notes written in one call get the same new revision, dbrevision + 1.
    ''' </summary>
    Private Shared Sub ProcessStep1or3(CUser As User, c As XmppConnection, m As Message)
        Dim hasToDoChanges As Boolean
        Try
            Dim sync As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            Dim res As String
            Dim clientRevision = sync.revision
            Dim dbrevision As Integer
            Dim cid As Long
            Dim userID As Long
            ' Without a User object the id comes from the JSON body; if it does not parse, userID
            ' stays 0.
            If CUser IsNot Nothing Then
                userID = CUser.User_Id
            Else
                Long.TryParse(sync.userid, userID)
            End If
            dbrevision = gLS.GetMaxRevision(userID)
            Dim u = gLS.GetUser(userID)
            Dim maxToDoLastModified As New Date(1900, 1, 1)
            cid = u.CompanyID.Value
            If dbrevision = clientRevision AndAlso sync.notes IsNot Nothing Then
                Dim usersShared = New List(Of Long)
                For Each nf As DTO.Notes In sync.notes
                    nf.CompanyID = cid
                    If nf.Type = "R" Then
                        If maxToDoLastModified.Year <= 1900 OrElse maxToDoLastModified > nf.CreatedDate Then
                            maxToDoLastModified = nf.CreatedDate.Value
                        End If
                        If CUser IsNot Nothing Then
                            nf.LastModifiedBy = CUser.User_Id
                        End If
                        hasToDoChanges = True
                    End If
                    ' New notes are inserted. Existing notes first add their shared users to
                    ' usersShared so those users can be asked to resync, then are updated.
                    If Not gLS.CheckNotesExist(userID, nf.MessageID) Then
                        ' Example: with server and client both at revision 7, each uploaded note
                        ' is stored as revision 8. The reply then returns everything above 7,
                        ' including these notes.
                        nf.Revision = dbrevision + 1
                        gLS.AddNote(nf)
                    Else
                        NotesHelper.CollectSharedUsers(userID, nf, usersShared, False)
                        nf.Revision = dbrevision + 1
                        gLS.UpdateNote(userID, nf, False)
                    End If
                Next
                ' A previous assignee sent as an attribute is also asked to resync; a value of 0
                ' or one that does not parse is ignored.
                If m.HasAttribute("oldassignee") Then
                    Dim oldassigneeId As Long
                    Long.TryParse(m.GetAttribute("oldassignee"), oldassigneeId)
                    If oldassigneeId > 0 Then
                        usersShared.Add(oldassigneeId)
                    End If
                End If
                ' The sender is dropped so it is not asked to sync with itself; List.Remove drops
                ' only the first occurrence.
                usersShared.Remove(userID)
                ' send all the received data to shared users
                If usersShared.Count > 0 Then
                    ' user get new notes from other user which is shared with, ask for sync to user which shares the notes.
                    NotesHelper.RequestSyncNotes(usersShared)
                End If
                ' Skipped when no User object was given, since the call needs CUser.
                If CUser IsNot Nothing AndAlso sync.notes.Count > 0 Then
                    NotesHelper.NotesSyncToCurrentUser(CUser, c)
                End If
                ' Re-read after the writes so the reply carries the new revision together with all
                ' notes newer than the client's old revision.
                dbrevision = gLS.GetMaxRevision(userID)
                res = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = dbrevision, .Notes = gLS.GetNotesGreaterThanRevision(userID, clientRevision)})
            Else
                res = JsonConvert.SerializeObject(New NotesRevisionResponse() With {.Revision = clientRevision})
            End If
            m.Body = res
            ' The reply reuses the incoming message with its from and to swapped, so it returns to
            ' the sender.
            m.Swap()
            ' When c is Nothing the notes are still saved, but no reply is sent.
            c?.Send(m)
            ' The restart happens after the reply, using the earliest to-do creation date found.
            If hasToDoChanges Then ToDoPlugin.ReStart(maxToDoLastModified)

        Catch ex As Exception
            AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Download-only step. A revision of -1 asks for every note. An equal revision gets only the
    ''' revision number. Any other value gets the notes newer than it, plus the server's revision.
    ''' Example: a client at 5 with the server at 8 receives revisions 6 to 8 and Revision 8.
    ''' </summary>
    Private Shared Sub ProcessStep2(CUser As User, c As XmppConnection, m As Message)
        Try
            Dim json As String
            Dim sync = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            Dim userID As Long
            If CUser IsNot Nothing Then
                userID = CUser.User_Id
            Else
                Long.TryParse(sync.userid, userID)
            End If
            ' maximum server revision of scs, greater than in client - need to download notes
            Dim serverRevision = 0
            serverRevision = gLS.GetMaxRevision(userID)
            If sync.revision = -1 Then
                json = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = serverRevision, .Notes = gLS.GetNotesList(userID)})
            ElseIf sync.revision = serverRevision Then
                json = JsonConvert.SerializeObject(New NotesRevisionResponse() With {.Revision = serverRevision})
            Else
                json = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = serverRevision, .Notes = gLS.GetNotesGreaterThanRevision(userID, sync.revision)})
            End If
            m.Body = json
            m.Swap()
            c.Send(m)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Upload step keyed on the shared-notes counter. With equal revisions and notes present, it
    ''' writes them and returns newer notes plus deleted shared notes. A client revision ahead of
    ''' the server gets its own revision and the deleted notes. Any other case echoes the client's
    ''' revision.
    ''' </summary>
    Private Shared Sub ProcessSharedNotesStep1or3(CUser As User, c As XmppConnection, m As Message)
        Dim hasToDoChanges As Boolean
        Dim hasStarNotes As Boolean 'Whether Shared Notes with Star Notes
        Dim isRemote As Boolean
        Try
            Dim sync As SynchronizeNotes = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            Dim res As String
            Dim clientRevision As Integer = sync.revision
            Dim serverRevision As Integer
            Dim userID As Long
            Dim cid As Long
            Dim u As DTO.User = Nothing
            Dim maxToDoLastModified As New Date(1900, 1, 1)
            ' The presence of "remoteserver" is passed through to UpdateNote and
            ' GetSharedNotesGreaterThanRevision.
            isRemote = m.HasAttribute("remoteserver")

            ' CUser must be set here; unlike the private flow, there is no fallback to the user id
            ' in the body.
            userID = CUser.User_Id
            u = gLS.GetUser(userID)
            cid = u.CompanyID.Value

            serverRevision = gLS.GetMaxRevisionOfSharedNotesByUserID(userID)
            If serverRevision = clientRevision AndAlso sync.notes IsNot Nothing Then
                Dim usersShared = New List(Of Long)
                For Each nf As DTO.Notes In sync.notes
                    If nf.Type = "R" Then
                        If maxToDoLastModified.Year <= 1900 OrElse maxToDoLastModified > nf.CreatedDate Then
                            maxToDoLastModified = nf.CreatedDate.Value
                        End If
                        nf.LastModifiedBy = CUser.User_Id
                        hasToDoChanges = True
                        ' An "R" note with MsgFormat "7" sets hasStarNotes, which keeps the
                        ' shared-user resync below even when to-dos are present.
                        If nf.MsgFormat = "7" Then hasStarNotes = True
                    End If
                    nf.CompanyID = cid
                    If Not gLS.CheckNotesExist(userID, nf.MessageID) Then
                        ' New notes pass True and existing notes pass False; both add recipients
                        ' to usersShared.
                        NotesHelper.CollectSharedUsers(userID, nf, usersShared, True)
                        gLS.AddNote(nf)
                    Else
                        NotesHelper.CollectSharedUsers(userID, nf, usersShared, False)
                        gLS.UpdateNote(userID, nf, isRemote)
                    End If
                    'log the notes
                    NotesHelper.LogNotes(cid, u, nf)

                Next
                'Remove the current userID
                usersShared.Remove(userID)

                ' send all the received data to shared users
                If Not hasToDoChanges OrElse hasStarNotes Then
                    ' Shared users are asked to resync only when the batch has no "R" notes or has
                    ' a format-"7" one; a batch of other to-dos skips this request.
                    NotesHelper.RequestSyncNotes(usersShared)
                End If
                ' sync.notes is known to be non-null here from the outer check.
                If sync.notes.Count > 0 Then
                    NotesHelper.NotesSyncToCurrentUser(CUser, c)
                End If
                ' get updated server revision
                serverRevision = gLS.GetMaxRevisionOfSharedNotesByUserID(userID)
                ' Deleted shared notes are sent along with the changed ones so the client can drop
                ' them.
                res = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = serverRevision, .Notes = gLS.GetSharedNotesGreaterThanRevision(userID, clientRevision, isRemote), .DeletedNotes = gLS.GetDeletedShareNotes(userID)})
            ElseIf serverRevision < clientRevision Then
                ' A client ahead of the server gets no notes, only its own revision and the
                ' deleted list.
                res = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = clientRevision, .DeletedNotes = gLS.GetDeletedShareNotes(userID)})
            Else
                res = JsonConvert.SerializeObject(New NotesRevisionResponse() With {.Revision = clientRevision})
            End If
            m.Body = res
            m.Swap()
            c.Send(m)
            If hasToDoChanges Then ToDoPlugin.ReStart(maxToDoLastModified)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Download step for shared notes, using the same -1 / equal / other rule as ProcessStep2 but
    ''' against the shared counter.
    ''' </summary>
    Private Shared Sub ProcessSharedNotesStep2(CUser As User, c As XmppConnection, m As Message)
        Try
            Dim userID As Long = CUser.User_Id
            Dim isRemoteServer As Boolean = m.HasAttribute("remoteserver")
            Dim sync = JsonConvert.DeserializeObject(Of SynchronizeNotes)(m.Body)
            Dim json As String
            Dim serverRevision As Integer = 0
            serverRevision = gLS.GetMaxRevisionOfSharedNotesByUserID(userID)
            If sync.revision = -1 Then
                json = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = serverRevision, .Notes = gLS.GetSharedNotesListByUserID(userID, isRemoteServer)})
            ElseIf sync.revision = serverRevision Then
                json = JsonConvert.SerializeObject(New NotesRevisionResponse() With {.Revision = serverRevision})
            Else
                json = JsonConvert.SerializeObject(New NotesResponse() With {.Revision = serverRevision, .Notes = gLS.GetSharedNotesGreaterThanRevision(userID, sync.revision, isRemoteServer)})
            End If
            m.Body = json
            ' Returns the revision the client asked from, so the reply can be matched to its
            ' request.
            m.SetAttribute("prevision", sync.revision)
            m.Swap()
            c.Send(m)
        Catch ex As Exception
            AppendFile(ex)
        End Try

    End Sub

#End Region

#Region "Other notes acts"

    ''' <summary>
    ''' The body is "messageId|value", and both parts go to GetNotesBackup. A body without "|"
    ''' throws at Sp(1); the exception is logged and no reply is sent.
    ''' </summary>
    Public Shared Function ProcessNotesHistory(CUser As User, c As XmppConnection, m As Message)
        Try
            Dim msgID As Long
            Dim Sp() As String = m.Body.Split("|"c)
            Long.TryParse(Sp(0), msgID)
            Dim list As List(Of DTO.NotesBackup) = gLS.GetNotesBackup(msgID, Sp(1))
            Dim res As New NotesHistoryResponse With {.Notes = list}
            m.Body = JsonConvert.SerializeObject(res)
            m.Swap()
            c.Send(m)
        Catch ex As Exception
            AppendFile("*** Error in NotesHistoryController-GetValue: ", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a notes file and replies with its file name, or an empty body if creation failed.
    ''' When the file exists, it then offers the file to the user through a silent file-transfer
    ''' request.
    ''' </summary>
    Public Shared Sub RequestDownloadNotesAsFile(cUser As User, m As Message)
        Try
            Dim username As String = m.From.User
            Dim filename As String = String.Empty
            Dim userid As Long
            Dim zipfile As String
            Dim sid As String = m.GetAttribute("sid")
            If m.HasAttribute("cid") Then Long.TryParse(m.GetAttribute("cid"), userid)

            ' The session id falls back to the sender's user name when "sid" is absent or empty.
            If String.IsNullOrEmpty(sid) Then sid = username

            zipfile = MakeAsFile(username)
            m.Body = String.Empty
            If Not String.IsNullOrEmpty(zipfile) Then m.Body = Path.GetFileName(zipfile)
            m.Swap()
            cUser.Send(m)
            ' An empty path from MakeAsFile makes File.Exists false, so nothing more is sent.
            If Not File.Exists(zipfile) Then Return
            ' The stream is opened only to supply the file length for the transfer request, and is
            ' closed when the Using block ends.
            Using fstrm As FileStream = IO.File.OpenRead(zipfile)
                ' send with si request
                Dim finfo = New OfflineFileSIInfo() With {.FromJid = m.To,
                                                          .ToJid = m.To,
                                                          .SilentMode = True,
                                                          .Filename = Path.GetFileName(zipfile),
                                                          .FullPath = zipfile,
                                                          .OfflineEvent = False,
                                                          .FileLength = fstrm.Length,
                                                          .IsDownloadNotesAsFile = True,
                                                          .CustomFolder = "Temp\Received Files",
                                                          .SessionID = sid,
                                                          .PluginID = m.GetAttribute("pluginid")}
                SSActions.SendSiIq(cUser, finfo, Nothing)
            End Using

        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serializes private and shared notes with both revisions into one UTF-8 JSON file in
    ''' gTEMPPATH. The name is built from userID and the current time, for example user 42 at
    ''' 14:03:09 gives Notes_42140309.txt. Returns the full path, or an empty string after logging
    ''' an error.
    ''' </summary>
    Public Shared Function MakeAsFile(userID As Long) As String
        Dim filename As String = String.Empty

        Try
            Dim serverRevision = 0
            Dim sharedServerRevision = 0
            Dim tempnotes As NotesBothResponse
            Dim json As String
            Dim sendfilename As String
            Dim filepath As String
            serverRevision = gLS.GetMaxRevision(userID)
            sharedServerRevision = gLS.GetMaxRevisionOfSharedNotesByUserID(userID)
            tempnotes = New NotesBothResponse() With {.Revision = serverRevision, .Notes = gLS.GetNotesList(userID), .SharedRevision = sharedServerRevision, .SharedNotes = gLS.GetSharedNotesListByUserID(userID, False)}
            json = JsonConvert.SerializeObject(tempnotes)
            sendfilename = $"Notes_{userID}{DateAndTime.Now.ToString("HHmmss")}.txt"
            filepath = Path.Combine(gTEMPPATH, sendfilename)
            File.WriteAllText(filepath, json, System.Text.Encoding.UTF8)
            Return filepath
        Catch ex As Exception
            AppendFile(ex)
        End Try

        Return filename
    End Function

    ''' <summary>
    ''' Sets or clears the star on the note whose id is the message id. The body is a bit value
    ''' converted by CBitToBoolean, and the presence of "sharenote" selects shared notes. The reply
    ''' carries this connection's session id, goes back on this connection and is also handed to
    ''' MUser.Send. CUser must therefore be an MUser, or the cast throws and is logged.
    ''' </summary>
    Public Shared Sub ProcessStarNotes(CUser As User, c As XmppConnection, m As Message)
        Try
            Dim isStar As Boolean = CBitToBoolean(m.Body)
            Dim isShared As Boolean
            If m.HasAttribute("sharenote") Then
                isShared = True
            End If
            gLS.UpdateStarNote(CUser.User_Id, m.Id, isStar, isShared)
            m.SetAttribute("sessionid", c.SessionId)
            m.Swap()
            c.Send(m)
            CType(CUser, BELREDOR.OMUser.MUser).Send(c, m)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

#End Region

End Class
