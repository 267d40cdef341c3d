' Loads notes from the om_notes table through a ServerDbContext opened on _connectionString,
' selecting them by type and day window, by explicit ids, or by the user's shared-note links. Each
' query is handed unexecuted to AssingNotes while the context is still open, so AssingNotes turns
' it into the returned list. Any exception is logged and Nothing is returned instead of a list.
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects
Imports System.Transactions
Imports Newtonsoft.Json
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA
Partial Friend Class SyncNotes
    Public Function GetNotesListByType(type As String, dt As Date) As List(Of Notes)
        Try
            ' Upper bound is 23:59 of dt's day. For dt at 14:30, dt.Date is midnight, plus one day
            ' minus one minute gives 23:59, while the lower bound stays 14:30.
            Dim deletedDate As Date = DateAdd(DateInterval.Minute, -1, DateAdd(DateInterval.Day, 1, dt.Date))

            Using objEntity As New Entity.ServerDbContext(_connectionString)

                ' Notes whose arg1 is "1" match whatever their created_date.
                Dim notesList = (From n In objEntity.om_notes
                                 Where n.type = type And n.is_deleted = False And
                                       ((n.created_date >= dt And n.created_date <= deletedDate) Or
                                       n.arg1 = "1"))

                ' Called inside the Using, because the query can only run while objEntity is
                ' undisposed.
                Return AssingNotes(notesList, False, Nothing)
            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
            ' Callers get Nothing, not an empty list, on failure and must check for it.
            Return Nothing
        End Try

    End Function
    Public Function GetNotesListByType(userID As Long, type As String, startDate As Date, endDate As Date) As List(Of Notes)
        Try
            ' Only endDate is widened to 23:59. startDate keeps its time of day.
            endDate = DateAdd(DateInterval.Minute, -1, DateAdd(DateInterval.Day, 1, endDate.Date))
            Using objEntity As New Entity.ServerDbContext(_connectionString)

                Dim list = GetNotesUserList(objEntity, userID)

                ' Notes are matched either because the user owns them or because their id is in
                ' the list from GetNotesUserList.
                Dim query = (From n In objEntity.om_notes
                             Where (n.user_id = userID Or
                                   list.Contains(n.note_id)) And
                                   n.type = type And n.is_deleted = False And ((n.created_date >= startDate And n.created_date <= endDate) Or n.arg1 = "1"))

                Return AssingNotes(query, False, Nothing)
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try

    End Function
    Public Function GetNotesList(noteIds As Long()) As List(Of Notes)
        Try
            Using objEntity As New Entity.ServerDbContext(_connectionString)

                ' Deleted notes are not filtered out here. An empty noteIds matches no rows.
                Dim notesList = objEntity.om_notes.Where(Function(n) noteIds.Contains(n.note_id))

                Return AssingNotes(notesList, False, Nothing)
            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function
    Public Function GetSharedNotesListByUserID(userID As Long,
                                               Optional isRemoteServer As Boolean = False) As List(Of Notes)
        Try
            Using objEntity As New Entity.ServerDbContext(_connectionString)
                Dim list = GetNotesUserList(objEntity, userID)

                ' The shared notes (user_id 0) the user has a row in: the untyped ones not deleted,
                ' those he last modified with msg_format "7", and the reminders ("R"), deleted or not.
                Dim notesList = (From n In objEntity.om_notes
                                 Where list.Contains(n.note_id) And
                                       n.user_id = 0 And
                                       (n.is_deleted = False And (n.type = "" Or n.type Is Nothing) Or
                                       n.last_modifiedby = userID And
                                       n.msg_format = "7" Or
                                       n.type = "R"))

                ' This is the only method that passes the open context and isRemoteServer on to
                ' AssingNotes.
                Return AssingNotes(notesList, isRemoteServer, objEntity)

            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function
End Class
End Namespace
