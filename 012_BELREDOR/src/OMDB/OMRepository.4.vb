' Repository methods for syncing notes kept in the local om_notes table. A revision of -1 marks a
' row as changed locally. The Get...ChangesFromLocalDB methods read those pending rows: user_id
' above 0 for personal notes, user_id 0 for shared notes, optionally narrowed to one
' remote_server_id. The Update...LatestRevision methods overwrite revision with a given value,
' which takes matching rows out of the -1 set. UpdateMessageIdForNotes backfills missing message
' IDs built by GetUniqueAlphaNumericID, and most methods log exceptions and return Nothing instead
' of throwing.
Imports System.Data.Entity
Imports System.Object
Imports System.Transactions
Imports System.Text
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Linq
Imports System.Linq.Expressions
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.Entity

Namespace OMDB

    Partial Public Class OMRepository


        ''' <summary>
        ''' One Random is shared by the whole class, so IDs made in quick succession do not repeat a
        ''' clock-based seed; it is locked on use because Random is not thread-safe.
        ''' </summary>
        Private Shared ReadOnly _idRandom As New Random()

#Region "Note Related Sync Task"

        Public Function GetNoteByModuleID(ByVal moduleType As String, ByVal moduleID As Long) As Notes
            Using context As New OMEntities(_connectionString)
                ' The query is projected into Notes and run by FirstOrDefault inside the Using, so
                ' it executes before the context is disposed. If several rows share the module
                ' type and ID, the first row returned wins; if none match, note is Nothing.
                Dim note As Notes = (From n In context.om_notes
                                     Where n.module_type = moduleType AndAlso n.module_id = moduleID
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
                                         .INotesUser = CType(n.notesusers, IEnumerable(Of om_notes_user))
                                     }).FirstOrDefault()
                ReplaceNotesNullValues(note)
                AssignNotesUser(note)
                Return note
            End Using
        End Function

        Public Function GetUniqueAlphaNumericID() As String
            Try
                ' There are 36 candidate characters, and Next(0, 36) has an exclusive upper bound,
                ' so index stays in 0..35 and every Substring call is valid.
                Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
                Dim charCount As Short = CShort(chars.Length)
                Dim sb As New StringBuilder()
                SyncLock _idRandom
                    For i As Integer = 1 To 6
                        Dim index As Integer = _idRandom.Next(0, charCount)
                        sb.Append(chars.Substring(index, 1))
                    Next
                End SyncLock
                ' A 14-digit timestamp follows the 6 random characters, giving a 20-character ID.
                ' Two IDs made in the same second differ only in the random part, which has 36^6 =
                ' 2,176,782,336 combinations.
                sb.Append(Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture))
                Return sb.ToString()
            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try
            ' This line is reached only after an exception has been logged.
            Return Nothing
        End Function


        ''' <summary>
        ''' Description:update revision
        '''   Input:revision
        '''   Output:
        ''' </summary>
        ''' <param name="rev"></param>
        Public Sub UpdateLatestRevision(ByVal rev As Integer)
            Try
                ' Every personal note (user_id > 0) gets the revision, not only the rows still
                ' pending at -1.
                Dim sql As String = String.Format("update om_notes set revision={0} where user_id > 0", rev)

                ExecuteSqlCommand(sql)

            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try
        End Sub

        Public Sub UpdateSharedNotesLatestRevision(ByVal rev As Integer)
            Try
                ' This overload stamps shared notes of every remote server; the overload below
                ' narrows the update to one server.
                Dim sql As String = String.Format("update om_notes set revision={0} where user_id=0", rev)
                ExecuteSqlCommand(sql)

            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Stamps only the shared notes of this remote server (remote_server_id), leaving pending
        ''' shared notes of other servers at -1.
        ''' </summary>
        Public Sub UpdateSharedNotesLatestRevision(ByVal remoteServerID As Long, ByVal rev As Integer)
            Try
                ' Both conditions must hold, so shared notes of other servers keep revision -1 and
                ' stay pending.
                Dim sql As String = String.Format("update om_notes set revision={0} where remote_server_id={1} and user_id=0", rev, remoteServerID)
                ExecuteSqlCommand(sql)

            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try
        End Sub

        Public Function UpdateMessageIdForNotes(ByVal userid As Integer) As Object
            Try

                Dim notesList As List(Of Long)
                Using context As New OMEntities(_connectionString)

                    ' ToList loads the IDs before the context is disposed; each update below then
                    ' runs as its own command, outside that context.
                    notesList = context.Database.SqlQuery(Of Long)(String.Format("select note_id  from om_notes where message_id is null")).ToList()
                End Using
                For Each noteid As Long In notesList
                    ' A fresh ID is made for every note, so rows updated in one pass get different
                    ' message IDs.
                    Dim guid As String = GetUniqueAlphaNumericID()
                    Dim sql As String = String.Format("update om_notes set message_id='{0}' where note_id = {1}", guid, noteid)
                    ExecuteSqlCommand(sql)
                Next
                ' The user_id backfill runs only when at least one message ID was missing. It then
                ' touches every row whose user_id is null, not just the notes in notesList.
                If notesList.Count > 0 Then
                    Dim sql2 As String = String.Format("update om_notes set user_id={0} where user_id is null", userid)
                    ExecuteSqlCommand(sql2)
                End If

            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try
            ' The function returns Nothing on every path, whether or not it succeeded.
            Return Nothing
        End Function


        ''' <summary>
        ''' The list's Notes objects are changed in place, and nothing is written back to the
        ''' database.
        ''' </summary>
        Private Sub UpdateCreateDateToUniversalTime(ByVal userNotes As List(Of Notes))
            For Each n As Notes In userNotes
                If n.Type = "R" Then
                    If n.CreatedDate.HasValue Then
                        ' Only type "R" notes with a date after year 1900 are converted, so a date
                        ' of 1900 or earlier is left as it is. ToUniversalTime treats an
                        ' Unspecified kind as local time; for example, 10:00 local at UTC+2
                        ' becomes 08:00.
                        If n.CreatedDate.Value.Year > 1900 Then
                            n.CreatedDate = n.CreatedDate.Value.ToUniversalTime
                        End If
                    End If
                End If
            Next
        End Sub
        Public Function GetNotesChangesFromLocalDB() As List(Of Notes)

            Try
                Using context As New OMEntities(_connectionString)
                    ' Personal notes still pending, meaning user_id above 0 with revision -1.
                    Dim query = From n In context.om_notes
                                Where n.user_id > 0 AndAlso n.revision = -1
                                Select n

                    Dim sharedNotes As List(Of Notes) = AssingNotes(query)
                    UpdateCreateDateToUniversalTime(sharedNotes)
                    Return sharedNotes

                End Using
            Catch ex As Exception
                DebugLog.LogData(ex)
                ' On failure the caller gets Nothing, while an empty list means nothing is
                ' pending.
                Return Nothing
            End Try

        End Function
        Public Function GetSharedNotesChangesFromLocalDB() As List(Of Notes)

            Try
                Using context As New OMEntities(_connectionString)
                    ' Shared notes (user_id 0) pending at revision -1, from every remote server.
                    Dim query = From n In context.om_notes
                                Where n.user_id = 0 AndAlso n.revision = -1
                                Select n

                    Dim sharedNotes As List(Of Notes) = AssingNotes(query)
                    UpdateCreateDateToUniversalTime(sharedNotes)
                    Return sharedNotes

                End Using
            Catch ex As Exception
                DebugLog.LogData(ex)
                Return Nothing
            End Try

        End Function
        Public Function GetSharedNotesChangesFromLocalDB(ByVal remoteServerID As Long) As List(Of Notes)

            Try
                Using context As New OMEntities(_connectionString)
                    ' This is the same selection as the overload above, restricted to one
                    ' remote_server_id; it pairs with the matching UpdateSharedNotesLatestRevision
                    ' overload.
                    Dim query = From n In context.om_notes
                                Where n.user_id = 0 AndAlso n.revision = -1 AndAlso n.remote_server_id = remoteServerID
                                Select n

                    Dim sharedNotes As List(Of Notes) = AssingNotes(query)
                    UpdateCreateDateToUniversalTime(sharedNotes)
                    Return sharedNotes

                End Using
            Catch ex As Exception
                DebugLog.LogData(ex)
                Return Nothing
            End Try

        End Function
#End Region


    End Class

End Namespace
