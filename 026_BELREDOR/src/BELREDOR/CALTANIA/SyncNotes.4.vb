' Reads note rows for one user from the server database and converts them to note DTOs through
' AssingNotes. Each method opens its own ServerDbContext from the shared _connectionString and
' closes it before returning. Own notes are matched by user_id, and shared notes by links in
' om_notes_user. On any exception the error is logged and Nothing is returned, so callers must
' check for Nothing.
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model
Namespace BELREDOR.CALTANIA
Partial Friend Class SyncNotes

    ''' <summary>
    ''' Returns the user's own notes whose revision is strictly greater than the given one, so
    ''' revision 5 yields rows at 6 and above but not 5.
    ''' </summary>
    Public Function GetNotesGreaterThanRevision(userID As Long, revision As Integer) As List(Of DTO.Notes)
        Try
            Using db As New ServerDbContext(_connectionString)
                Dim result As IEnumerable(Of om_notes) = From n In db.om_notes
                                                         Where n.user_id = userID AndAlso n.revision > revision
                                                         Select n

                ' The query is deferred and runs only when AssingNotes enumerates it, which has to
                ' happen before the Using block disposes the context.
                Return AssingNotes(result, False, Nothing)
            End Using
        Catch ex As Exception
            DebugLog.Write("GetNotesGreaterThanRevision", ex)
            Return Nothing
        End Try
    End Function
    Public Function GetSharedNotesGreaterThanRevision(userID As Long, revision As Integer, Optional isRemoteServer As Boolean = False) As List(Of DTO.Notes)
        Try
            Using db As New ServerDbContext(_connectionString)
                Dim ListNotesUserID As IEnumerable(Of Long) = GetNotesUserList(db, userID)
                ' Shared notes are rows with user_id 0 whose note_id is in GetNotesUserList's
                ' result. They must also have an empty or null type, or type "R" with either
                ' last_modifiedby equal to the user or msg_format "7".
                Dim result As IEnumerable(Of om_notes) = From n In db.om_notes
                                                         Where ListNotesUserID.Contains(n.note_id) AndAlso n.user_id = 0 AndAlso (n.type = "" OrElse n.type Is Nothing OrElse ((n.last_modifiedby = userID OrElse n.msg_format = "7") AndAlso n.type = "R")) AndAlso
                                                         n.revision > revision
                                                         Select n


                ' This path passes the live context and the caller's isRemoteServer flag, while
                ' the own-note queries pass False and Nothing.
                Return AssingNotes(result, isRemoteServer, db)
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function
    Public Function GetDeletedShareNotes(userID As Long) As List(Of String)
        Try
            Using db As New ServerDbContext(_connectionString)
                ' Collects the note ids this user is linked to with an inactive link.
                Dim ListNotesUserInactive As Long() = (From u In db.om_notes_user
                                                       Where u.user_id = userID AndAlso u.is_active = False
                                                       Select u.note_id).ToArray()
                ' Keeps the message ids of those notes that are owned by some other user.
                Dim ListNotesUserNotDeleted As List(Of String) = (From n In db.om_notes
                                                                  Where ListNotesUserInactive.Contains(n.note_id) AndAlso n.user_id > 0 AndAlso n.user_id <> userID
                                                                  Select n.message_id).ToList()
                If ListNotesUserNotDeleted Is Nothing Then
                    ListNotesUserNotDeleted = New List(Of String)
                End If
                ' Reuses the variable, which now holds every note id linked to the user, whether
                ' the link is active or not.
                ListNotesUserInactive = (From u In db.om_notes_user
                                         Where u.user_id = userID
                                         Select u.note_id).ToArray()
                ' Adds the message ids of deleted notes among these, skipping ids the first query
                ' already found.
                ListNotesUserNotDeleted.AddRange((From n In db.om_notes
                                                  Where ListNotesUserNotDeleted.Contains(n.message_id) = False AndAlso ListNotesUserInactive.Contains(n.note_id) AndAlso n.is_deleted = True
                                                  Select n.message_id).ToList())

                Return ListNotesUserNotDeleted

            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns all of the user's own notes that are not deleted, whatever their revision.
    ''' </summary>
    Public Function GetNotesList(userID As Long) As List(Of DTO.Notes)

        Try
            Using db As New ServerDbContext(_connectionString)

                Dim result As IEnumerable(Of om_notes) = From n In db.om_notes
                                                         Where n.user_id = userID AndAlso n.is_deleted = False
                                                         Select n

                Return AssingNotes(result, False, Nothing)
            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try

    End Function


End Class
End Namespace
