' Reads and writes the per-user rows that link notes to users, and each call opens its own
' OMEntities context over _connectionString. An owner check combines note-user rows that have role
' "O" with notes whose own user id matches. A star toggle updates one user's row, and a bulk sync
' reconciles the user lists of a set of notes against the stored rows. Users are matched by a
' positive user id or, when the id is zero, by display name. The star update logs and rethrows
' failures, while the owner check and the sync do not rethrow.
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Namespace OMDB
Partial Public Class OMRepository
    Public Function CheckOwnerRoleOfNotes(ByVal messageid As String, ByVal userid As Integer, Optional ByVal displayName As String = "") As Boolean
        Try
            Using dc = New OMEntities(_connectionString)
                ' AndAlso binds tighter than OrElse, so a note-user row qualifies by a positive
                ' matching user id or by a non-empty matching display name, and in either case it
                ' must have role "O". The Union adds notes whose own user_id is the caller's. An
                ' empty displayName never matches, because rows with empty stored names are
                ' excluded.
                Dim results = (From n In dc.om_notes
                            Join nu In dc.om_notes_user On n.note_id Equals nu.note_id
                            Where (n.message_id = messageid AndAlso (nu.user_id > 0 AndAlso nu.user_id = userid OrElse [String].IsNullOrEmpty(nu.user_display_name) = False AndAlso nu.user_display_name = displayName) AndAlso nu.role = "O")
                            Select n).Union(From n In dc.om_notes Where (n.message_id = messageid AndAlso n.user_id > 0 AndAlso n.user_id = userid) Select n)
                ' One match from either query is enough. If an exception occurs, it is swallowed
                ' and execution reaches End Function, which returns the Boolean default False.
                If results.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception

        End Try


    End Function
    Public Sub UpdateStarNotesUser(ByVal noteID As Integer, ByVal noteuserid As Integer, ByVal isstar As Boolean)
        Try
            Using dc = New OMEntities(_connectionString)

                ' Only rows with a positive user id are matched, so display-name-only users
                ' (user_id 0) cannot be starred here. SaveChanges still runs when no row is found,
                ' and then it saves nothing.
                Dim notesuser = (From g In dc.om_notes_user Where g.note_id = noteID AndAlso ((g.user_id > 0 AndAlso g.user_id = noteuserid))).FirstOrDefault
                If Not notesuser Is Nothing Then
                    notesuser.is_star = isstar
                End If
                dc.SaveChanges()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Throw
        End Try

    End Sub
    Public Sub AddNotesUser(ByVal notes As List(Of Notes))
        Try
            Dim noteIDs = notes.Select(Function(g) g.NoteID).Distinct.ToArray
            Using db = New Entity.OMEntities(_connectionString)
                ' Every stored row for the incoming notes is loaded and flagged inactive first.
                ' Rows that the incoming lists re-activate survive, and any row still inactive at
                ' the end is deleted.
                Dim notesuserdb = (From u In db.om_notes_user Where noteIDs.Contains(u.note_id)).ToList
                If (Not notesuserdb Is Nothing AndAlso notesuserdb.Count > 0) Then
                    For Each notesuser In notesuserdb
                        notesuser.is_active = False
                        db.Entry(notesuser).State = System.Data.Entity.EntityState.Modified
                    Next
                End If

                For Each note In notes
                    If Not note.NotesUserList Is Nothing Then
                        For Each notesuser In note.NotesUserList
                            If notesuser.IsStar Is Nothing Then
                                notesuser.IsStar = False
                            End If
                            ' A stored row with user_id 0 matches only an incoming user of the same
                            ' note with user id 0 and the same display name.
                            Dim od = notesuserdb.Where(Function(u) u.note_id = note.NoteID AndAlso u.user_id = notesuser.UserID AndAlso (u.user_id <> 0 OrElse u.user_display_name = notesuser.UserDisplayName)).FirstOrDefault
                            ' An inactive incoming user with no stored row is ignored rather than
                            ' inserted.
                            If od Is Nothing Then
                                If notesuser.IsActive Then
                                    Dim o As New om_notes_user With {.note_id = note.NoteID, .user_id = notesuser.UserID, .role = notesuser.Role, .is_active = notesuser.IsActive, .is_star = notesuser.IsStar, .user_display_name = notesuser.UserDisplayName}
                                    db.AddToom_notes_user(o)
                                End If
                            Else
                                od.role = notesuser.Role
                                od.is_active = notesuser.IsActive
                                od.is_star = notesuser.IsStar
                            End If
                        Next
                    End If
                Next

                ' Example: note 5 stores users 3 and 7, and the incoming list has 3 active and 9
                ' active. User 3 is updated, 9 is inserted and 7 is removed. Newly added rows are
                ' not in notesuserdb, so they are never removed here.
                Dim notesuserremove = notesuserdb.Where(Function(u) u.is_active = False).ToList
                If Not notesuserremove Is Nothing AndAlso notesuserremove.Count > 0 Then
                    For Each ur In notesuserremove
                        db.om_notes_user.Remove(ur)
                    Next
                End If

                db.SaveChanges()
            End Using
        Catch ex As Exception
            ' Failures are logged but not rethrown, so callers are not told that the sync failed.
            DebugLog.LogData(ex)

        End Try


    End Sub
End Class
End Namespace
