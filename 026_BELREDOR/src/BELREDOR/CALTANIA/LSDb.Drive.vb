Namespace BELREDOR.CALTANIA
''' <summary>
''' The drive file reads and changes of the server's drive actions (024 DriveFileActions). A file has a row per
''' uploaded version (same file_key, its own version_key); the newest row is the current file.
''' </summary>
Partial Public Class LSDb
    Private Shared Function ToDriveFile(f As Model.om_drive_files) As DTO.DriveFiles
        Return New DTO.DriveFiles With {.FileID = f.file_id, .UserID = f.user_id, .RoomKey = f.room_key, .FileKey = f.file_key, .FileName = f.file_name,
            .FilePath = f.file_path, .SubFolder = f.sub_folder, .FolderLevel = f.folder_level, .ModifiedBy = f.modified_by, .ModifiedDate = f.modified_date,
            .Versions = f.versions, .CreatedBy = f.created_by, .IsSharedAll = f.is_shared_all, .FileSize = f.file_size, .VersionKey = f.version_key}
    End Function

    ''' <summary>The current files of a user's drive (roomKey empty) or of a room's, in one folder ("" = top).</summary>
    Public Function GetDriveFiles(userID As Long, roomKey As String, subFolder As String) As List(Of DTO.DriveFiles)
        Using db As New Entity.JalriVia(_connectionString)
            Dim rows = If(String.IsNullOrEmpty(roomKey), db.om_drive_files.Where(Function(f) f.user_id = userID AndAlso (f.room_key Is Nothing OrElse f.room_key = "")),
                                                         db.om_drive_files.Where(Function(f) f.room_key = roomKey)).ToList()
            Return rows.Where(Function(f) If(f.sub_folder, "") = If(subFolder, "")).GroupBy(Function(f) f.file_key).
                        Select(Function(g) ToDriveFile(g.OrderByDescending(Function(f) f.modified_date).First())).ToList()
        End Using
    End Function

    ''' <summary>Every version of a file, newest first.</summary>
    Public Function GetDriveFileVersions(fileKey As String) As List(Of DTO.DriveFiles)
        Using db As New Entity.JalriVia(_connectionString)
            Return db.om_drive_files.Where(Function(f) f.file_key = fileKey).ToList().OrderByDescending(Function(f) f.modified_date).Select(Function(f) ToDriveFile(f)).ToList()
        End Using
    End Function

    ''' <summary>The current version of the file with this key or stored path; Nothing if none.</summary>
    Public Function GetDriveFile(fileKeyOrPath As String) As DTO.DriveFiles
        Using db As New Entity.JalriVia(_connectionString)
            Return db.om_drive_files.Where(Function(f) f.file_key = fileKeyOrPath OrElse f.file_path = fileKeyOrPath).ToList().
                OrderByDescending(Function(f) f.modified_date).Select(Function(f) ToDriveFile(f)).FirstOrDefault()
        End Using
    End Function

    Public Sub UpdateDriveFileSharedAll(fileKey As String, isSharedAll As Boolean)
        Using db As New Entity.JalriVia(_connectionString)
            For Each f In db.om_drive_files.Where(Function(x) x.file_key = fileKey).ToList()
                f.is_shared_all = isSharedAll
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>Removes every version row of the file and its sharing list.</summary>
    Public Sub DeleteDriveFile(fileKey As String)
        Using db As New Entity.JalriVia(_connectionString)
            For Each f In db.om_drive_files.Where(Function(x) x.file_key = fileKey).ToList()
                Dim id = f.file_id
                db.om_drive_shared_users.RemoveRange(db.om_drive_shared_users.Where(Function(u) u.file_id = id))
                db.om_drive_files.Remove(f)
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>Moves the file's rows to another folder of the same drive.</summary>
    Public Sub MoveDriveFile(fileKey As String, subFolder As String)
        Using db As New Entity.JalriVia(_connectionString)
            For Each f In db.om_drive_files.Where(Function(x) x.file_key = fileKey).ToList()
                f.sub_folder = subFolder
                f.folder_level = If(String.IsNullOrEmpty(subFolder), 0, subFolder.Split("\"c, "/"c).Length)
            Next
            db.SaveChanges()
        End Using
    End Sub
End Class
End Namespace
