' Reads and writes notes, preset messages and custom-group sort order through short-lived
' OMEntities contexts, each opened on the shared _connectionString and disposed within the method.
' Notes are split by user_id: rows with a positive id are read by GetMaxRevision, and rows with id
' 0 by the shared-note queries. The revision queries report failure through a sentinel or an empty
' list rather than an exception. AddPresetMessages and the note lookups let errors reach the
' caller.
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Model
Imports System.Linq.Expressions
Imports System.Data.Entity

Namespace OMDB
Partial Public Class OMRepository
#Region "--Properties--"
#End Region

#Region "Custom Group - Update"
    ''' <summary>
    ''' Writes one custom group's sort_order. An unknown id returns without writing anything. Any
    ''' error is logged and swallowed, so the caller cannot tell a failed update from a successful
    ''' one.
    ''' </summary>
    Public Sub UpdateSortOrder(ByVal customGroupId As Integer, ByVal newSortOrder As Integer)
        Try
            Using context = New Entity.OMEntities(_connectionString)
                Dim customGroup = (From u In context.om_custom_group_new
                                   Where u.custom_group_id = customGroupId).FirstOrDefault()

                If customGroup Is Nothing Then
                    Return
                End If

                customGroup.sort_order = newSortOrder

                ' Marking the entry Modified flags every property as changed, so SaveChanges
                ' writes the whole row and not only sort_order.
                context.Entry(customGroup).State = EntityState.Modified
                context.SaveChanges()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub
#End Region

#Region "--Commands--"
    ''' <summary>
    ''' Adds every message in a single SaveChanges call. An empty list saves nothing. There is no
    ''' Try, so database errors propagate to the caller.
    ''' </summary>
    Public Sub AddPresetMessages(ByVal pMessages As List(Of PresetMessage))
        Dim newMsg As om_preset_message
        Using context As New Entity.OMEntities(_connectionString)
            For Each msg As PresetMessage In pMessages
                ' Only the first 200 characters of the text are kept; a 250-character message is
                ' stored as its first 200.
                newMsg = New om_preset_message() With {.presetmsg = Left(msg.PresetMsg, 200), .shortcut = msg.ShortcutKey, .instantsend = msg.InstantSend}
                context.AddToom_preset_message(newMsg)
            Next

            context.SaveChanges()
        End Using
    End Sub
#End Region

#Region "Notes - Read"
    ''' <summary>
    ''' Covers notes with a positive user_id, the rows the user_id = 0 queries below leave out. Any
    ''' exception leaves max at -1, and that is returned unlogged, so -1 is the only failure signal.
    ''' </summary>
    Public Function GetMaxRevision() As Long
        Dim max As Long = -1
        Try
            Using context = New Entity.OMEntities(_connectionString)
                max = (From n In context.om_notes
                       Where n.user_id > 0
                       Select n).Max(Function(n) n.revision)
                Return max
            End Using
        Catch ex As Exception
            Return max
        End Try
    End Function

    Public Function GetMaxRevisionOfSharedNotes() As Long
        Dim max As Long = -1
        Try
            Using context = New Entity.OMEntities(_connectionString)
                max = (From n In context.om_notes
                       Where n.user_id = 0
                       Select n).Max(Function(n) n.revision)
                Return max
            End Using
        Catch ex As Exception
            Return max
        End Try
    End Function

    ''' <summary>
    ''' Unlike the two functions above, this one has a single Return after the Try. The empty Catch
    ''' still yields -1, with nothing logged.
    ''' </summary>
    Public Function GetMaxRevisionOfSharedNotesByRemoteServerID(ByVal remoteServerID As Long) As Long
        Dim max As Long = -1
        Try
            Using context = New Entity.OMEntities(_connectionString)
                max = (From n In context.om_notes
                       Where n.user_id = 0 AndAlso n.remote_server_id = remoteServerID
                       Select n).Max(Function(n) n.revision)
            End Using
        Catch ex As Exception
        End Try

        Return max
    End Function

    ''' <summary>
    ''' On any exception the error is logged and callers get an empty list.
    ''' </summary>
    Public Function GetMaxRevisionOfSharedNotesByRemoteServerID() As List(Of Notes)
        Try
            Using context = New Entity.OMEntities(_connectionString)
                ' Groups shared notes by remote_server_id and keeps each group's highest revision.
                ' For example, rows (server 3, rev 5), (server 3, rev 9) and (no server, rev 2)
                ' give two DTOs: {3, 9} and {Nothing, 2}.
                Dim groupedList = (From n In context.om_notes
                      Where n.user_id = 0
                      Group n By n.remote_server_id
                      Into g = Group
                      Select New DTO.Notes With {.RemoteServerID = g.FirstOrDefault.remote_server_id,
                                                 .Revision = g.Max(Function(n2) n2.revision)}).ToList
                For Each item In groupedList
                    ' This runs in memory after ToList. It turns the group whose server id is
                    ' Nothing into 0, so {Nothing, 2} becomes {0, 2}.
                    If Not item.RemoteServerID.HasValue Then item.RemoteServerID = 0
                Next
                Return groupedList
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return New List(Of Notes)
        End Try

    End Function

#End Region

#Region "Notes - Update"

    Public Function GetNote(ByVal noteID As Long) As Notes
        Using context = New Entity.OMEntities(_connectionString)
            ' The DTO is projected inside the query, so only the listed columns plus the
            ' notesusers value are read. When no row has noteID, note is Nothing.
            Dim note = (From n In context.om_notes
                        Where n.note_id = noteID
                        Select New Notes With {.NoteID = n.note_id,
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
                                               .StickyWidth = n.stickywidth,
                                               .StickyHeight = n.stickyheight,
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
                                               .INotesUser = n.notesusers}).FirstOrDefault
            ' Both helpers receive the projected DTO before it is returned, including Nothing when
            ' no note matched.
            ReplaceNotesNullValues(note)
            AssignNotesUser(note)
            Return note
        End Using
    End Function

    Public Function GetNoteidByMessageID(ByVal messageID As String) As Integer
        Using context = New Entity.OMEntities(_connectionString)
            ' When no note has this message id, FirstOrDefault gives Nothing and the result is 0.
            Return If((From n In context.om_notes
                    Where n.message_id = messageID
                    Select New Notes With {.NoteID = n.note_id}).FirstOrDefault?.NoteID, 0)
        End Using
    End Function

    ''' <summary>
    ''' Counts every note row, whatever its user_id, is_deleted flag or remote server.
    ''' </summary>
    Public Function GetNotesCount() As Integer
        Using context = New Entity.OMEntities(_connectionString)
            Return (From n In context.om_notes
                    Select n).Count
        End Using
    End Function

#End Region

End Class
End Namespace
