' Reads single note records from the om_notes table and returns them as Notes objects. Each lookup
' opens its own OMEntities context on the repository's connection string and filters on one
' column. It projects every mapped column into a new Notes inside the query and keeps the first
' match. That result passes through ReplaceNotesNullValues and then AssignNotesUser before it is
' returned, so both lookups share the same post-processing order.
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO
Imports System.Linq
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity
Imports System.Configuration
Imports System.Web
Imports System.Text.RegularExpressions
Namespace OMDB
Partial Public Class OMRepository

#Region "Key/Key Group notes resources"

#Region "Key notes resources"

#End Region

#End Region


#Region "notes"

    ''' <summary>
    ''' Looks up a note by its message_id column. When no row matches, FirstOrDefault yields
    ''' Nothing, and that Nothing goes on to the two helpers and back to the caller.
    ''' </summary>
    Public Function GetNoteByMessageID(messageID As String) As Notes
        ' The context lives only for this call and is disposed when Using exits, after the Return
        ' value is produced, so the helper calls still run while it is alive.
        Using db As New OMEntities(_connectionString)
            ' Building Notes inside the Select lets LINQ to Entities turn the projection into SQL
            ' that reads only these columns instead of loading tracked om_notes entities. With no
            ' Order By, if several rows share a message ID, which one comes back depends on the
            ' database's row order.
            Dim note As Notes = (From n In db.om_notes
                                 Where n.message_id = messageID
                                 Select New Notes With {
                                     .NoteID = n.note_id,
                                     .Title = n.title,
                                     .Revision = n.revision,
                                     .LastModifiedDate = n.lastmodifieddate,
                                     .LastModifiedBy = n.last_modifiedby,
                                     .IsDeleted = n.is_deleted,
                                     .MessageID = n.message_id,
                                     .UserID = n.user_id,
                                     .IsStickyNotes = n.is_stickynotes,
                                     .IsStar = n.is_star,
                                     .IsLockedStickyNotes = n.is_lockedstickynotes,
                                     .XLocation = n.xlocation,
                                     .YLocation = n.ylocation,
                                     .StickyColor = n.stickycolor,
                                     .StickyHeight = n.stickyheight,
                                     .StickyWidth = n.stickywidth,
                                     .MsgFormat = n.msg_format,
                                     .Description = n.description,
                                     .CreatedDate = n.created_date,
                                     .Type = n.type,
                                     .Arg1 = n.arg1,
                                     .Arg2 = n.arg2,
                                     .ModuleType = n.module_type,
                                     .ModuleID = n.module_id,
                                     .SnoozeTime = n.snooze_time,
                                     .RemoteServerID = n.remote_server_id,
                                     .INotesUser = n.notesusers
                                 }).FirstOrDefault()
            ' The projected values are cleaned before the user is attached. Keeping this order the
            ' same as in GetNoteByArg1 makes both lookups return notes shaped alike.
            ReplaceNotesNullValues(note)
            AssignNotesUser(note)
            Return note
        End Using
    End Function

    ''' <summary>
    ''' Same lookup keyed on arg1 instead. Its projection copies GetNoteByMessageID's, so a field
    ''' added to Notes must be mapped in both queries or one path leaves it unset.
    ''' </summary>
    Public Function GetNoteByArg1(arg1 As String) As Notes
        Using db As New OMEntities(_connectionString)
            ' Here the parameter arg1 is compared with the column n.arg1, and the captured value
            ' is sent to SQL as a query parameter rather than as literal text.
            Dim note As Notes = (From n In db.om_notes
                                 Where n.arg1 = arg1
                                 Select New Notes With {
                                     .NoteID = n.note_id,
                                     .Title = n.title,
                                     .Revision = n.revision,
                                     .LastModifiedDate = n.lastmodifieddate,
                                     .LastModifiedBy = n.last_modifiedby,
                                     .IsDeleted = n.is_deleted,
                                     .MessageID = n.message_id,
                                     .UserID = n.user_id,
                                     .IsStickyNotes = n.is_stickynotes,
                                     .IsStar = n.is_star,
                                     .IsLockedStickyNotes = n.is_lockedstickynotes,
                                     .XLocation = n.xlocation,
                                     .YLocation = n.ylocation,
                                     .StickyColor = n.stickycolor,
                                     .StickyHeight = n.stickyheight,
                                     .StickyWidth = n.stickywidth,
                                     .MsgFormat = n.msg_format,
                                     .Description = n.description,
                                     .CreatedDate = n.created_date,
                                     .Type = n.type,
                                     .Arg1 = n.arg1,
                                     .Arg2 = n.arg2,
                                     .ModuleType = n.module_type,
                                     .ModuleID = n.module_id,
                                     .SnoozeTime = n.snooze_time,
                                     .RemoteServerID = n.remote_server_id,
                                     .INotesUser = n.notesusers
                                 }).FirstOrDefault()
            ' Same post-processing as GetNoteByMessageID, in the same order, inside the open
            ' context.
            ReplaceNotesNullValues(note)
            AssignNotesUser(note)
            Return note
        End Using
    End Function

#End Region

#Region "reminder"

#Region "Notes Reminder resources"

#End Region

#Region "Group or Individual key reminder"

#End Region
#End Region

#Region "todo"

#End Region

#Region "user todo list"

#End Region

#Region "notes"

#Region "notes resources"

#End Region

#End Region

#Region "user resources"

#End Region

#Region "settings resources"
#End Region

#Region "timezone resources"

#End Region

#Region "Connection string based on the configuration"
#End Region

#Region "Helper functions"

#End Region

#Region "Queries"

#End Region
End Class
End Namespace
