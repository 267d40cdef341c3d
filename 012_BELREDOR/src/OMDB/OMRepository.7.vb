' Marks rows of om_notes as deleted, or removes them outright, through a short-lived Entity
' Framework context that each call opens on the repository's shared connection string. Each method
' loads the matching rows, changes them in memory and writes them with one SaveChanges, so a batch
' is saved together. Soft deletes set is_deleted and a revision, which is -1 unless the caller
' passes one in.
Imports System.Data.Objects.SqlClient
Imports System.Data.Entity
Imports System.Linq.Expressions
Imports BELREDOR.OMDB.Extra
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.Util
Imports System.Security.Cryptography
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.Ultility

Namespace OMDB
Partial Public Class OMRepository

#Region "Notes"

    Public Function DeleteNote(ByVal msgID As String, ByVal userID As Integer, Optional ByVal noteID As Long = 0, Optional ByVal arg1 As String = "") As Boolean
        Using context As New Entity.OMEntities(_connectionString)
            ' Matches on whichever keys are given: an empty msgID or arg1, or a noteID of 0 or
            ' less, switches its clause off, so with none given no row matches. Only the first
            ' match is flagged, so if several notes share one arg1, all but one stay untouched.
            Dim note = context.om_notes.FirstOrDefault(Function(n) (String.IsNullOrEmpty(msgID) = False AndAlso n.message_id = msgID) OrElse (noteID > 0 AndAlso n.note_id = noteID) OrElse (String.IsNullOrEmpty(arg1) = False AndAlso n.arg1 = arg1))
            ' A missing note also returns True, so the result is the same whether or not anything
            ' was flagged.
            If note Is Nothing Then Return True
            note.last_modifiedby = userID
            note.lastmodifieddate = Now
            note.is_deleted = True
            note.revision = -1
            context.SaveChanges()
        End Using
        Return True
    End Function
    'UPDATE DATABASE om_notes
    'SET  is_deleted = 1,revision = @revision 
    'WHERE message_id in @msgID
    Public Function DeleteNoteByMessageIDs(ByVal msgIDs As String(), ByVal revision As Integer) As Boolean
        Using context As New Entity.OMEntities(_connectionString)
            ' Contains on the array becomes an SQL IN list, so only rows whose message_id is in
            ' msgIDs are loaded.
            Dim notes = context.om_notes.Where(Function(n) msgIDs.Contains(n.message_id)).ToList
            If Not notes Is Nothing AndAlso notes.Count > 0 Then
                For Each note In notes
                    note.lastmodifieddate = Now
                    note.is_deleted = True
                    ' This stores the caller's revision instead of -1, and leaves last_modifiedby
                    ' unchanged.
                    note.revision = revision
                Next
                context.SaveChanges()
            End If
        End Using
        Return True
    End Function
    'UPDATE DATABASE om_notes
    'SET  is_deleted = 1,last_modifiedby = @userId, lastmodifieddate=GETDATE(),revision = -1
    'WHERE (module_type = @moduleType AND module_id = @moduleID);

    Public Function DeleteNoteByModuleID(ByVal userID As Long, ByVal moduleType As String, ByVal moduleID As Long) As Boolean
        ' A blank module type or a module ID of 0 is the only case that returns False, and it
        ' returns before any context opens.
        If String.IsNullOrEmpty(moduleType) OrElse moduleID = 0 Then Return False
        Using context As New Entity.OMEntities(_connectionString)
            ' Every note of the module is flagged.
            Dim notes = context.om_notes.Where(Function(n) n.module_type <> "" AndAlso n.module_type = moduleType AndAlso n.module_id > 0 AndAlso n.module_id = moduleID).ToList
            ' Finding no notes for the module still counts as success.
            If notes.Count = 0 Then Return True
            For Each note In notes
                note.last_modifiedby = userID
                note.lastmodifieddate = Now
                note.is_deleted = True
                note.revision = -1
            Next
            context.SaveChanges()
        End Using
        Return True
    End Function

    'UPDATE DATABASE om_notes
    'SET  is_deleted = 1,last_modifiedby = @userId, lastmodifieddate=GETDATE(),revision = -1
    'WHERE (message_id in @msgIDs );
    Public Function DeleteNotes(ByVal userID As Integer, ByVal msgIDs As String()) As Boolean
        Using context As New Entity.OMEntities(_connectionString)
            Dim notes = context.om_notes.Where(Function(n) msgIDs.Contains(n.message_id)).ToArray
            For i = 0 To notes.Length - 1
                Dim note = notes(i)
                note.last_modifiedby = userID
                note.lastmodifieddate = Now
                note.is_deleted = True
                note.revision = -1
                ' Setting the state to Modified marks every column for writing, not just the four
                ' changed here.
                context.Entry(note).State = EntityState.Modified
            Next
            ' With no matches nothing is pending, and the method still returns True.
            context.SaveChanges()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Removes the rows physically instead of flagging them. It returns True only when at least one
    ''' row matched.
    ''' </summary>
    Public Function DeleteNotes(ByVal msgIDs As List(Of String)) As Boolean
        Using context As New Entity.OMEntities(_connectionString)
            Dim notes = context.om_notes.Where(Function(n) msgIDs.Contains(n.message_id)).ToList
            If Not notes Is Nothing AndAlso notes.Count > 0 Then
                For Each note In notes
                    context.om_notes.Remove(note)
                Next
                context.SaveChanges()
                Return True
            End If
        End Using
        Return False
    End Function

#End Region
End Class

End Namespace
