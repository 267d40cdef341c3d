' Reads shared notes for a company (rows whose user_id is 0) from the server database and turns
' the om_notes entities into Notes or NotesList objects. GetSharedNotesList selects the
' non-deleted shared notes and passes them to AssingNotes. AssingNotes copies each entity's fields
' and then fills NotesUserList through the two AssignNotesUser overloads.
' GetSharedNotesListWithUserCount builds lighter NotesList rows with an active-user count and a
' joined owner name. Both list methods open their own ServerDbContext from _connectionString and
' finish reading inside it.
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.Utility
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Security
Imports BELREDOR.CALTANIA.Constant
Imports System.Data.Entity
Imports BELREDOR.CALTANIA.Utility.Utility

Namespace BELREDOR.CALTANIA
Partial Friend Class SyncNotes

#Region "Get Notes"

    ''' <summary>
    ''' Any exception is logged and Nothing is returned, so callers must handle Nothing as well as
    ''' an empty list.
    ''' </summary>
    Public Function GetSharedNotesList(companyID As Long) As List(Of Notes)
        Try
            Using db As New ServerDbContext(_connectionString)

                ' AssingNotes runs ToList while db is still open, so each note's NotesUser
                ' navigation is read inside the Using. isRemoteServer stays False here, so the
                ' user entries get no display or login names.
                Return AssingNotes(db.om_notes.Where(Function(n) n.company_id = companyID AndAlso n.user_id = 0 AndAlso n.is_deleted = False))
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' isDeleted chooses between deleted and live shared notes, and notes with an empty title are
    ''' left out. There is no Try here, so database errors reach the caller.
    ''' </summary>
    Public Function GetSharedNotesListWithUserCount(companyID As Integer, isDeleted As Boolean) As NotesList()
        Using db As New ServerDbContext(_connectionString)
            Dim notesUser = db.om_notes_user.Where(Function(ru) ru.role = "O")

            Dim response() = (From n In db.om_notes
                              Where n.user_id = 0 AndAlso n.company_id = companyID AndAlso n.is_deleted = isDeleted AndAlso n.title <> ""
                              Select New NotesList() With {
                    .NoteID = n.note_id,
                    .CompanyID = n.company_id,
                    .UserID = n.user_id,
                    .MessageID = n.message_id,
                    .Title = n.title,
                    .Description = n.description,
                    .MsgFormat = n.msg_format,
                    .Revision = n.revision,
                    .IsDeleted = n.is_deleted,
                    .IsStar = n.is_star,
                    .OwnerName = "",
                    .INotesUser = n.NotesUser,
                    .UserCount = n.NotesUser.Where(Function(nu) nu.is_active = True).Count()
                }).ToArray()
            ' OwnerName joins the display names of the active users with role "O", in query order.
            ' For example, two active owners A and B give "A, B", and a note with no such user
            ' gets an empty string.
            For Each c In response
                c.OwnerName = String.Join(", ", (From nu In c.INotesUser
                                                     Join u In db.om_user_master.ToList() On nu.user_id Equals u.user_id
                                                     Where nu.role = "O" And nu.is_active
                                                     Select u.display_name).ToArray())
            Next

            Return response
        End Using
    End Function

    ''' <summary>
    ''' The projection runs in memory over whatever sequence is passed in. INotesUser takes each
    ''' entity's NotesUser collection as it is. isRemoteServer and db are only passed on to
    ''' AssignNotesUser.
    ''' </summary>
    Public Function AssingNotes(om_notes As IEnumerable(Of om_notes), Optional isRemoteServer As Boolean = False, Optional db As ServerDbContext = Nothing) As List(Of Notes)

        Dim response As List(Of Notes) = (From n In om_notes
                                          Select New Notes() With {
                .NoteID = n.note_id,
                .CompanyID = n.company_id,
                .UserID = n.user_id,
                .MessageID = n.message_id,
                .Title = n.title,
                .Description = n.description,
                .MsgFormat = n.msg_format,
                .Revision = n.revision,
                .IsDeleted = n.is_deleted,
                .IsStar = n.is_star,
                .LastModifiedBy = n.last_modifiedby,
                .LastModifiedDate = n.lastmodifieddate,
                .CreatedDate = n.created_date,
                .Type = n.type,
                .Arg1 = n.arg1,
                .Arg2 = n.arg2,
                .ModuleType = n.module_type,
                .ModuleID = n.module_id,
                .INotesUser = n.NotesUser
            }).ToList()

        AssignNotesUser(response, isRemoteServer, db)
        Return response

    End Function
    ''' <summary>
    ''' A Nothing list is ignored, and each note is handled on its own by the single-note overload.
    ''' </summary>
    Private Sub AssignNotesUser(ByVal userNotes As List(Of Notes), Optional isRemoteServer As Boolean = False, Optional db As ServerDbContext = Nothing)
        If userNotes IsNot Nothing Then
            For Each item In userNotes
                AssignNotesUser(item, isRemoteServer, db)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Notes with Nothing or no user entries keep their NotesUserList unchanged.
    ''' </summary>
    Private Sub AssignNotesUser(note As Notes, Optional isRemoteServer As Boolean = False, Optional db As ServerDbContext = Nothing)

        If note IsNot Nothing AndAlso note.INotesUser IsNot Nothing AndAlso note.INotesUser.Count > 0 Then
            ' Names are added only when both isRemoteServer is True and a context is supplied.
            ' This is an inner join with om_user_master, so a user with no master row is dropped
            ' from NotesUserList.
            If isRemoteServer AndAlso db IsNot Nothing Then
                note.NotesUserList = (From u In note.INotesUser
                          Join s In db.om_user_master On u.user_id Equals s.user_id
                          Select New NotesUser() With {
                    .NoteUserID = u.note_user_id,
                    .NoteID = u.note_id,
                    .UserID = u.user_id,
                    .Role = u.role,
                    .IsActive = u.is_active,
                    .UserDisplayName = s.display_name,
                    .UserLoginName = s.login_name,
                    .IsStar = u.is_star
                        }).ToList()
            Else
                ' In this branch every user entry is kept, but UserDisplayName and UserLoginName
                ' are not set.
                note.NotesUserList = (From u In note.INotesUser
                                      Select New NotesUser() With {
                                          .NoteUserID = u.note_user_id,
                                          .NoteID = u.note_id,
                                          .UserID = u.user_id,
                                          .Role = u.role,
                                          .IsActive = u.is_active,
                                          .IsStar = u.is_star
                                          }).ToList()
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
