''' <summary>
''' Carries out note actions for the plugin: importing a notes file, starring notes, editing who a
''' note is shared with, and opening a note in a detail window. A star change is sent as a message
''' built here and comes back through ProcessStarNotes, which writes to the database only when the
''' message's session differs from this host's, then raises ChangedStarNote in both cases. Sharing
''' runs from OpenSharedNotesPopup into SaveSharedNotesUsers, which rewrites the note, adds its user
''' rows and starts a background sync, and results reach listeners through EventHandlers. Every
''' public method of Actions catches and logs exceptions instead of passing them to the caller.
''' ChatScriptHelper, visible to COM, lets page script open absolute http, https or mailto links.
''' </summary>
Public Class Actions
    Public Shared Sub RequestNotesAsFile()
        Try
            Plugin.NotesActions.RequestNotesAsFile(Common.Commands.MESSAGE_TYPE.Others, 133, ModCommon.PLUGIN_ID)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessNotesFile(ByVal fPath As String)
        Try
            ' The file is imported first, and only then is the open list reloaded so it can show
            ' the new data.
            Plugin.NotesActions.ProcessNotesFile(NotesModule.OMDB, fPath)

            'check if editing the same note
            Dim frmList = PLUGIN_HOST.GetListForm()
            ' The reload runs only when the host's current list form is exactly frmNotes;
            ' GetType().Equals does not match a subclass, and a missing list form skips the
            ' reload.
            If frmList IsNot Nothing AndAlso frmList.GetType().Equals(GetType(frmNotes)) Then
                DirectCast(frmList, frmNotes).ThreadReloadNotes(New Plugin.SharedNotesResultArg)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The note is named by messageID in the message Id and the sender is the current user's key.
    ''' The sharenote attribute is present only for shared notes and is left out otherwise. The body
    ''' holds the star flag converted by CBit, which ProcessStarNotes reads back with CBitToBoolean.
    ''' </summary>
    Public Shared Sub SendStarNotes(ByVal messageID As String, ByVal isStar As Boolean, Optional isSharedNotes As Boolean = False)
        Try
            Dim m As New Packet.protocol.client.Message
            m.Id = messageID
            m.Type = Packet.protocol.client.MessageType.S
            m.From = User.UserServices.GetCurrentUser().JKey
            m.SetAttribute("mt", Common.Commands.MESSAGE_TYPE.Others)
            m.SetAttribute("cmd", ValvaTec.Commands.CAD.SetStarNotes)
            m.SetAttribute("pluginid", PLUGIN_ID)
            If isSharedNotes Then m.SetAttribute("sharenote", "1")
            m.Body = Common.Func.CBit(isStar)
            User.UserServices.SendMessage(m)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub
    Public Shared Sub ProcessStarNotes(ByVal m As Packet.protocol.client.Message)
        Try
            Dim isStar As Boolean = Common.Func.CBitToBoolean(m.Body)

            ' Only messages whose sessionid differs from this host's session are written to the
            ' database; the event below is raised either way.
            If m.GetAttribute("sessionid") <> PLUGIN_HOST.GetSessionID Then
                'save star note / share note in database
                SaveStarNotesInDb(NotesModule.OMDB, m.Id, isStar)
            End If

            EventHandlers.RaiseChangedStarNote(m.Id, isStar)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveStarNotesInDb(ByVal OMDB As BELREDOR.OMDB.OMRepository, ByVal messageID As String, ByVal isStar As Boolean)
        Try
            Dim note As BELREDOR.OMDB.DTO.Notes = OMDB.GetNoteByMessageID(messageID)
            ' An unknown message id leaves the database untouched.
            If note Is Nothing Then Exit Sub

            Dim list As List(Of BELREDOR.OMDB.DTO.NotesUser) = OMDB.GetNotesUserList(note.NoteID)
            ' With more than one user row, the star is stored per user for the current user.
            ' Otherwise, whether there are zero rows, one row or no list, it is stored on the note
            ' itself. For example, three rows call UpdateStarNotesUser and one row calls
            ' UpdateStarNotes.
            If list IsNot Nothing AndAlso list.Count > 1 Then
                OMDB.UpdateStarNotesUser(note.NoteID, User.UserServices.GetCurrentUser().UserId, isStar)
            Else
                OMDB.UpdateStarNotes(note.NoteID, isStar)
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If an edit form is passed, its unsaved subject and HTML body are copied onto the loaded note
    ''' so that saving the share writes the edited text. When the web document or its body is
    ''' Nothing, the stored description is kept.
    ''' </summary>
    Public Shared Sub OpenSharedNotesPopup(ByVal messageID As String, ByVal isStar As Boolean,
            Optional ByVal shareNotesUsers As List(Of BELREDOR.OMDB.DTO.NotesUser) = Nothing, Optional ByVal fAddNote As frmAddNote = Nothing)
        Try
            Dim key = ModCommon.GetNotesKey(messageID)
            Dim note As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(messageID)
            ' noteID stays 0 when no stored note exists, and that 0 later selects the new-note
            ' path.
            Dim noteID As Long
            If note IsNot Nothing Then
                noteID = note.NoteID
                If fAddNote IsNot Nothing Then
                    note.Title = fAddNote.txtSubject.Text
                    note.Description = If(fAddNote.webNote.Document?.Body?.InnerHtml, note.Description)
                End If
            End If

            Dim fShareNotes As New ShareNotes(noteID, shareNotesUsers)
            ' Button rules apply only to stored notes: a RemoteServerID above 0 always hides the
            ' button. Otherwise roles "O" and any unlisted role show it, and "W" and "R" hide it.
            If noteID > 0 Then
                Dim r = NotesModule.OMDB.GetRoleOfNotes(noteID, User.UserServices.GetCurrentUser().UserId, User.UserServices.GetCurrentUser().Name)
                If note.RemoteServerID > 0 Then
                    fShareNotes.HideAddOkbutton()
                Else
                    Select Case r 'group role of user
                        Case "O" 'owner
                            fShareNotes.ShowAddOkbutton()
                        Case "W"
                            fShareNotes.HideAddOkbutton()
                        Case "R"
                            fShareNotes.HideAddOkbutton()
                        Case Else
                            fShareNotes.ShowAddOkbutton()
                    End Select
                End If
            End If

            If fShareNotes.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim isSharedNotes As Boolean
                ' Only more than one user counts as shared; a list holding just one user is
                ' treated as not shared.
                If fShareNotes.SharedUserList IsNot Nothing AndAlso fShareNotes.SharedUserList.Count > 1 Then
                    isSharedNotes = True
                Else : isSharedNotes = False
                End If

                If noteID > 0 Then
                    'update shares notes users
                    SaveSharedNotesUsers(note, isStar, fShareNotes.SharedUserList)
                Else 'new notes
                    ' For a new note with an edit form, the form saves the note itself and the
                    ' method returns before any event is raised. A new note without a form goes
                    ' straight on to raise SavedSharedNotes.
                    If fAddNote IsNot Nothing Then
                        fAddNote.DoSaveSharedNotes(messageID, isSharedNotes, fShareNotes.SharedUserList)
                        fShareNotes.Dispose()
                        Exit Sub
                    End If
                End If

                EventHandlers.RaiseSavedSharedNotes(messageID, isSharedNotes, fShareNotes.SharedUserList)
            Else : EventHandlers.RaiseCanceledSharedNotes(messageID)
            End If
            fShareNotes.Dispose()
            fShareNotes = Nothing
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveSharedNotesUsers(ByVal note As BELREDOR.OMDB.DTO.Notes, ByVal isStar As Boolean, ByVal shareNotesUsers As List(Of BELREDOR.OMDB.DTO.NotesUser))
        Try
            ' For more than one user, the note gets UserID 0 and its own star is cleared, because
            ' the star then lives in the per-user rows. Otherwise the list is emptied, so
            ' AddNotesUser receives no users, and the current user owns the note and its star.
            If shareNotesUsers IsNot Nothing AndAlso shareNotesUsers.Count > 1 Then
                'shared notes
                note.UserID = 0
                note.IsStar = False
            Else
                If shareNotesUsers IsNot Nothing Then shareNotesUsers.Clear()
                note.UserID = User.UserServices.GetCurrentUser().UserId
                note.IsStar = isStar
            End If
            note.Revision = -1
            note.LastModifiedDate = Now
            note.LastModifiedBy = User.UserServices.GetCurrentUser().UserId
            NotesModule.OMDB.UpdateNote(note)
            ' User rows are added only for notes with RemoteServerID 0.
            If note.RemoteServerID = 0 Then
                NotesModule.OMDB.AddNotesUser(note.NoteID, shareNotesUsers, isStar, User.UserServices.GetCurrentUser().UserId)
            End If

            'sync with isync
            If note.UserID = 0 Then
                ' UserID was set to 0 above for shared lists, which picks the shared-note sync; an
                ' owned note uses the normal-note sync.
                ISYNC_SERVER.ThreadSynchronizeShareNotesWithServer(PLUGIN_HOST, ModCommon.PLUGIN_ID, OM_DB_PATH, False, -1)
            Else : ISYNC_SERVER.ThreadSynchronizeNormalNotesWithServer(PLUGIN_HOST, ModCommon.PLUGIN_ID, OM_DB_PATH, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenNote(ByVal messageID As String, Optional ByVal isOpenShare As Boolean = False)
        Try
            Dim key = ModCommon.GetNotesKey(messageID)
            Dim note As BELREDOR.OMDB.DTO.Notes
            note = NotesModule.OMDB.GetNoteByMessageID(messageID)

            ' A message id with no stored note opens nothing.
            If note Is Nothing Then Exit Sub
            Dim defaultView = PLUGIN_HOST.GetDefaultView

            ' In the non-default view, an already open note is only activated, and isOpenShare is
            ' not acted on in this branch.
            If PLUGIN_HOST.GetDefaultView = False AndAlso PLUGIN_HOST.NotesCollection().ContainsKey(key) Then
                SetActiveWindow(key)
            ElseIf PLUGIN_HOST.NotesCollection.ContainsKey(key) Then
                Dim fNote = DirectCast(PLUGIN_HOST.NotesCollection.Item(key), frmAddNote)
                If isOpenShare Then fNote.ShareNotes(PLUGIN_HOST)
                SetDetailActiveWindow(key)
            Else
                Dim oldKey As String = String.Empty
                ' If no window holds this key, the first open form that is not being edited is
                ' reused. It is reloaded with this note's values and handed to the host together
                ' with its previous key, and the method returns.
                For Each k In PLUGIN_HOST.NotesCollection.Keys
                    Dim fNote = DirectCast(PLUGIN_HOST.NotesCollection.Item(k), frmAddNote)
                    If fNote.IsEditnote = False Or fNote.Key.Equals(key) Then
                        oldKey = fNote.Key
                        fNote.EditValues(key, ModCommon.GetNotesSubject(note.Title), note.Title, messageID, note.Description, note.NoteID, note.IsStickyNotes, note.IsStar, note.MsgFormat, note.RemoteServerID)
                        If isOpenShare Then fNote.ShareNotes(PLUGIN_HOST)
                        EditDetailScreen(oldKey, fNote)
                        SetDetailActiveWindow(key)
                        Exit Sub
                    End If
                Next
                Dim frm As New frmAddNote(key, ModCommon.GetNotesSubject(note.Title), note.Title, messageID, note.Description, note.NoteID, note.IsStickyNotes, note.IsStar, note.MsgFormat, note.RemoteServerID)
                ' When no form can be reused, a new one is built. With isOpenShare it only opens
                ' sharing and returns without being shown as a detail screen.
                If isOpenShare Then frm.ShareNotes(PLUGIN_HOST) : Exit Sub

                ShowDetailScreen(frm, False)
                ' Explicit activation happens only in the non-default view.
                If Not PLUGIN_HOST.GetDefaultView Then
                    frm.Activate()
                    frm.BringToFront()
                End If
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SetActiveWindow(ByVal kkey As String)
        Try
            Dim frmadd As frmAddNote = PLUGIN_HOST.NotesCollection().Item(kkey)
            ' The form stored under the key is activated only if it is not Nothing.
            If Not frmadd Is Nothing Then frmadd.SetMeActive()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' These three helpers forward straight to the host, without the catch-and-log used elsewhere.
    ''' </summary>
    Friend Shared Sub SetDetailActiveWindow(ByVal key As String)
        PLUGIN_HOST.SetDetailActiveWindow(key)
    End Sub

    Friend Shared Sub ShowDetailScreen(ByVal frm As Plugin.Details, Optional ByVal isBlink As Boolean = False)
        PLUGIN_HOST.ShowDetailForm(frm, isBlink, False)
    End Sub

    Private Shared Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As Plugin.Details)
        PLUGIN_HOST.EditDetailScreen(oldKey, frm)
    End Sub
End Class

<Runtime.InteropServices.ComVisible(True)>
<Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ChatScriptHelper

    Private _addnote As frmAddNote
    Public Sub New(ByVal note As frmAddNote)
        _addnote = note
    End Sub

    Public Sub New()

    End Sub

    Public Sub OpenURL(ByVal url As String)
        Dim target As Uri = Nothing
        ' Only absolute URIs with the http, https or mailto scheme reach Process.Start; relative
        ' or other-scheme strings are silently ignored. The original string is started, not the
        ' parsed Uri.
        If Uri.TryCreate(url, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeMailto) Then
            Process.Start(url)
        End If
    End Sub
End Class
