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
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = If(String.IsNullOrEmpty(roomKey), db.om_drive_files.Where(Function(f) f.user_id = userID AndAlso (f.room_key Is Nothing OrElse f.room_key = "")),
                                                         db.om_drive_files.Where(Function(f) f.room_key = roomKey)).ToList()
            Return rows.Where(Function(f) If(f.sub_folder, "") = If(subFolder, "")).GroupBy(Function(f) f.file_key).
                        Select(Function(g) ToDriveFile(g.OrderByDescending(Function(f) f.modified_date).First())).ToList()
        End Using
    End Function

    ''' <summary>The current files shared with the user (an active entry of their sharing list), with the user's role.</summary>
    Public Function GetDriveSharedFiles(userID As Long) As List(Of DTO.DriveFiles)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim shares = (From s In db.om_drive_shared_users Join f In db.om_drive_files On s.file_id Equals f.file_id
                          Where s.user_id = userID AndAlso s.is_active Select f.file_key, s.role).ToList()
            Dim keys = shares.Select(Function(s) s.file_key).ToList()
            Return db.om_drive_files.Where(Function(f) keys.Contains(f.file_key)).ToList().GroupBy(Function(f) f.file_key).
                        Select(Function(g)
                                   Dim d = ToDriveFile(g.OrderByDescending(Function(f) f.modified_date).First())
                                   d.Role = shares.First(Function(s) s.file_key = g.Key).role
                                   Return d
                               End Function).ToList()
        End Using
    End Function

    ''' <summary>The active entries of a file's sharing list (any of its versions).</summary>
    Public Function GetDriveSharedUsers(fileKey As String) As List(Of DTO.DriveSharedUsers)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From s In db.om_drive_shared_users Join f In db.om_drive_files On s.file_id Equals f.file_id
                    Where f.file_key = fileKey AndAlso s.is_active
                    Select New DTO.DriveSharedUsers With {.FileID = s.file_id, .UserID = s.user_id, .Role = s.role, .Department = s.department, .IsActive = True}).ToList()
        End Using
    End Function

    ''' <summary>Renames every version of the file; gives each version's stored path before and after.</summary>
    Public Function RenameDriveFile(fileKey As String, fileName As String) As Dictionary(Of String, String)
        Dim paths As New Dictionary(Of String, String)
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each f In db.om_drive_files.Where(Function(x) x.file_key = fileKey).ToList()
                Dim renamed = f.file_path.Substring(0, f.file_path.Length - f.file_name.Length) & fileName
                paths(f.file_path) = renamed
                f.file_path = renamed
                f.file_name = fileName
            Next
            db.SaveChanges()
        End Using
        Return paths
    End Function

    ''' <summary>
    ''' Renames a folder of a drive (a row without a stored file, named in its parent folder and keyed by its path);
    ''' the files and folders inside it follow.
    ''' </summary>
    Public Sub RenameDriveFolder(userID As Long, roomKey As String, folder As String, folderName As String)
        Dim parent = If(folder.Contains("\"), folder.Substring(0, folder.LastIndexOf("\"c)), "")
        Dim renamed = If(parent = "", folderName, parent & "\" & folderName)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = If(String.IsNullOrEmpty(roomKey), db.om_drive_files.Where(Function(f) f.user_id = userID AndAlso (f.room_key Is Nothing OrElse f.room_key = "")),
                                                         db.om_drive_files.Where(Function(f) f.room_key = roomKey)).ToList()
            For Each f In rows
                Dim inside = Function(p As String) p = folder OrElse p.StartsWith(folder & "\")
                If String.IsNullOrEmpty(f.file_path) AndAlso f.file_key = folder Then f.file_name = folderName
                If String.IsNullOrEmpty(f.file_path) AndAlso inside(f.file_key) Then f.file_key = renamed & f.file_key.Substring(folder.Length)
                If inside(If(f.sub_folder, "")) Then f.sub_folder = renamed & f.sub_folder.Substring(folder.Length)
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>Every version of a file, newest first.</summary>
    Public Function GetDriveFileVersions(fileKey As String) As List(Of DTO.DriveFiles)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_drive_files.Where(Function(f) f.file_key = fileKey).ToList().OrderByDescending(Function(f) f.modified_date).Select(Function(f) ToDriveFile(f)).ToList()
        End Using
    End Function

    ''' <summary>The current version of the file with this key or stored path; Nothing if none.</summary>
    Public Function GetDriveFile(fileKeyOrPath As String) As DTO.DriveFiles
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_drive_files.Where(Function(f) f.file_key = fileKeyOrPath OrElse f.file_path = fileKeyOrPath).ToList().
                OrderByDescending(Function(f) f.modified_date).Select(Function(f) ToDriveFile(f)).FirstOrDefault()
        End Using
    End Function

    Public Sub UpdateDriveFileSharedAll(fileKey As String, isSharedAll As Boolean)
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each f In db.om_drive_files.Where(Function(x) x.file_key = fileKey).ToList()
                f.is_shared_all = isSharedAll
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>Removes every version row of the file and its sharing list.</summary>
    Public Sub DeleteDriveFile(fileKey As String)
        Using db As New Entity.ServerDbContext(_connectionString)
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
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each f In db.om_drive_files.Where(Function(x) x.file_key = fileKey).ToList()
                f.sub_folder = subFolder
                f.folder_level = If(String.IsNullOrEmpty(subFolder), 0, subFolder.Split("\"c, "/"c).Length)
            Next
            db.SaveChanges()
        End Using
    End Sub
End Class
End Namespace
