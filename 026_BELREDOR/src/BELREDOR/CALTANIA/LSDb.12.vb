' Keeps a drive file's sharing rows in om_drive_shared_users in step with a caller's list, opening
' a new ServerDbContext on _connectionString for each call. AddDriveSharedUsers finds the file by
' key plus owner or room. It then flags, updates or inserts, and sweeps the sharing rows, all
' within one context. DeleteDriveSharedUser clears a file's sharing rows by file id. Both methods
' log exceptions through DebugLog and then return the default False.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.DTO
Imports System.Transactions
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA

#Disable Warning
    Partial Public Class LSDb

#Region "Drive"
    ''' <summary>
    ''' Replaces a file's sharing list: listed entries are kept or added as active, and all other
    ''' rows are deleted. Any exception is logged and the result is False.
    ''' </summary>
    Public Function AddDriveSharedUsers(fileKey As String, driveFileUserList() As DriveSharedUsers, Optional userID As Long = 0, Optional roomKey As String = "") As Boolean
        Try
            Dim retVal As Boolean = False

            Using db As New ServerDbContext(_connectionString)
                ' Owner match needs user_id above 0 and room match a non-empty room_key, so the
                ' defaults 0 and "" never match alone. With no match, nothing is changed and False is returned.
                Dim fileID As Long = (From f In db.om_drive_files Where f.file_key = fileKey AndAlso ((f.user_id > 0 AndAlso f.user_id = userID) OrElse (Not String.IsNullOrEmpty(f.room_key) AndAlso f.room_key = roomKey))).Select(Function(f) f.file_id).FirstOrDefault
                If fileID = 0 Then Return False
                Dim lst As List(Of om_drive_shared_users) = (From u In db.om_drive_shared_users Where u.file_id = fileID).ToList
                ' Every current row is flagged inactive and saved first, so rows still inactive
                ' after the loop below are the ones the caller no longer lists. The save matters
                ' because the later inactive query filters on is_active in the database, not in
                ' memory.
                If lst IsNot Nothing AndAlso lst.Count > 0 Then
                    For Each usr As om_drive_shared_users In lst
                        usr.is_active = False
                        db.Entry(usr).State = System.Data.Entity.EntityState.Modified
                    Next
                    db.SaveChanges()
                End If
                If driveFileUserList IsNot Nothing AndAlso driveFileUserList.Count > 0 Then
                    For Each usr As DriveSharedUsers In driveFileUserList
                        ' An entry matches a row by a positive UserID or by an equal, non-empty
                        ' department; an entry with UserID 0 and an empty department never
                        ' matches, so it is always inserted as a new row.
                        Dim usrRow As om_drive_shared_users = (From g In db.om_drive_shared_users Where g.file_id = fileID AndAlso ((g.user_id = usr.UserID AndAlso usr.UserID > 0) OrElse (g.department <> "" AndAlso g.department = usr.Department))).FirstOrDefault
                        If usrRow Is Nothing Then
                            Dim fu As New om_drive_shared_users With {.file_id = fileID,
                                                         .user_id = usr.UserID,
                                                         .role = usr.Role,
                                                         .department = usr.Department,
                                                         .is_active = True}
                            db.AddToom_drive_shared_users(fu)
                        Else
                            ' A reactivated row keeps its user_id and department; only role is
                            ' taken from the entry.
                            usrRow.role = usr.Role
                            usrRow.is_active = True
                        End If
                    Next
                    db.SaveChanges()
                End If
                ' Example: the rows are user 5 and department "Sales", and the list holds user 5
                ' and user 7. Both rows go inactive, user 5 is reactivated with the new role, user
                ' 7 is inserted, and this sweep deletes the "Sales" row.
                Dim inActiveList As List(Of om_drive_shared_users) = (From u In db.om_drive_shared_users Where u.file_id = fileID AndAlso u.is_active = False).ToList
                If inActiveList IsNot Nothing AndAlso inActiveList.Count > 0 Then
                    For Each u As om_drive_shared_users In inActiveList
                        db.om_drive_shared_users.Remove(u)
                    Next
                    db.SaveChanges()
                End If
                ' Reaching here means the file was found; an empty or Nothing list deletes all of
                ' the file's sharing rows and still returns True.
                retVal = True
            End Using
            Return retVal
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    Public Function DeleteDriveSharedUser(fileID As Long) As Boolean
        Try
            Dim retVal As Boolean = False

            Using db As New ServerDbContext(_connectionString)
                ' Matches on file_id alone, with no owner or room filter, and returns True even
                ' when no rows exist.
                Dim lst As List(Of om_drive_shared_users) = (From u In db.om_drive_shared_users Where u.file_id = fileID).ToList
                If lst IsNot Nothing Then
                    For Each l In lst
                        db.om_drive_shared_users.Remove(l)
                    Next
                    db.SaveChanges()
                End If
                retVal = True
            End Using

            Return retVal
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Function

#End Region

    End Class

#Enable Warning

End Namespace
