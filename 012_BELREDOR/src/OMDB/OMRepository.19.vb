' Reads and writes drive file records in om_drive_files, each method opening its own OMEntities
' context from _connectionString and disposing it before returning. Read methods turn entity rows
' into DriveFiles DTOs through AssignDriveFile, which gives Nothing for a missing row. The read,
' add and delete methods catch exceptions, log them through DebugLog and return the default value,
' while the update methods let exceptions reach the caller. AddDriveFile matches on room key and
' case-insensitive file key, and the other lookups filter on file_key inside the query.
Imports System.Data.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.DTO

Namespace OMDB
Partial Public Class OMRepository


    Public Function GetExpiredDriveFiles() As BELREDOR.OMDB.DTO.DriveFiles()
        Dim results As BELREDOR.OMDB.DTO.DriveFiles()
        Try
            ' DateAdd by months clamps to the end of a shorter month, so a run on 31 March gives a
            ' cutoff in late February.
            Dim cutOff As Date = DateAdd(DateInterval.Month, -1, Now)
            Using ctx As New OMEntities(_connectionString)
                ' The first ToArray runs the query in the database and loads the rows, so the
                ' Select that calls the private AssignDriveFile runs in memory, where it does not
                ' need to be translated to SQL.
                results = (From f In ctx.om_drive_files Where f.last_access_date < cutOff).ToArray.Select(Function(f) AssignDriveFile(f)).ToArray
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        ' If an exception was logged, results is still Nothing, so callers must handle a null
        ' array as well as an empty one.
        Return results
    End Function
    Public Function GetDriveFile(ByVal fileKey As String) As BELREDOR.OMDB.DTO.DriveFiles
        Dim result As BELREDOR.OMDB.DTO.DriveFiles
        Try
            Using ctx As New OMEntities(_connectionString)
                Dim rResult As om_drive_files
                ' FirstOrDefault yields Nothing when no row matches, and AssignDriveFile passes
                ' that Nothing through as the result.
                rResult = (From f In ctx.om_drive_files Where f.file_key = fileKey).FirstOrDefault
                result = AssignDriveFile(rResult)
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Runs the same lookup and mapping as GetDriveFile.
    ''' </summary>
    Public Function GetDriveFileByFileKeyOnly(ByVal fileKey As String) As BELREDOR.OMDB.DTO.DriveFiles
        Dim result As BELREDOR.OMDB.DTO.DriveFiles
        Try
            Using ctx As New OMEntities(_connectionString)
                Dim rResult As om_drive_files
                rResult = (From f In ctx.om_drive_files Where f.file_key = fileKey).FirstOrDefault
                result = AssignDriveFile(rResult)
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        Return result
    End Function
    Public Function GetDriveFileVersionKey(ByVal fileKey As String) As String
        Dim result As String
        Try
            Using ctx As New OMEntities(_connectionString)
                ' Only version_key is fetched, and the result is Nothing both when no row matches
                ' and when an exception was logged.
                result = (From f In ctx.om_drive_files Where f.file_key = fileKey Select f.version_key).FirstOrDefault
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Changes the entity itself by setting a null remote_server_id to 0 before copying, so the DTO
    ''' gets 0. No caller saves the context after mapping, so that change is not stored.
    ''' </summary>
    Private Function AssignDriveFile(ByVal f As om_drive_files) As BELREDOR.OMDB.DTO.DriveFiles
        If f Is Nothing Then
            Return Nothing
        Else
            If f.remote_server_id Is Nothing Then
                f.remote_server_id = 0
            End If

            Return New BELREDOR.OMDB.DTO.DriveFiles With {.FileID = f.file_id, .UserID = f.user_id, .RoomKey = f.room_key, .FileKey = f.file_key, .FileName = f.file_name, .FilePath = f.file_path, .ModifiedDate = f.modified_date, .FileSize = f.file_size, .VersionKey = f.version_key, .CreatedBy = f.created_by, .CreatedByName = f.created_by_name, .LastAccessDate = f.last_access_date, .Role = f.role, .RemoteServerID = f.remote_server_id}

        End If
    End Function
    Public Function AddDriveFile(ByVal dFile As BELREDOR.OMDB.DTO.DriveFiles) As Integer
        Dim result As Integer
        Try
            Dim uFiles As om_drive_files
            Using ctx As New OMEntities(_connectionString)
                ' Because files is typed as IEnumerable, the Where filters below run as LINQ to
                ' Objects on FirstOrDefault, which is what lets String.IsNullOrEmpty and an
                ' OrdinalIgnoreCase comparison apply as written.
                Dim files As IEnumerable(Of om_drive_files) = ctx.om_drive_files
                ' An empty or null RoomKey matches rows whose room_key is null or empty, so a DTO
                ' with RoomKey "" updates a row stored with a null room key rather than adding a
                ' new one.
                If Not String.IsNullOrEmpty(dFile.RoomKey) Then
                    files = files.Where(Function(f) f.room_key = dFile.RoomKey)
                Else
                    files = files.Where(Function(f) String.IsNullOrEmpty(f.room_key))
                End If
                ' A DTO key of "ABC" matches a stored "abc", which is how the lower-cased keys
                ' written on insert are found again.
                files = files.Where(Function(f) String.Equals(f.file_key, dFile.FileKey, StringComparison.OrdinalIgnoreCase))
                Dim file As om_drive_files = files.FirstOrDefault
                If file Is Nothing Then
                    ' New rows store the file key lower-cased, while the lookup above ignores
                    ' case.
                    uFiles = New om_drive_files With {.user_id = dFile.UserID, .room_key = dFile.RoomKey, .file_key = dFile.FileKey.ToLower, .file_name = dFile.FileName, .file_path = dFile.FilePath, .modified_date = Now, .file_size = dFile.FileSize, .version_key = dFile.VersionKey, .created_by = dFile.CreatedBy, .created_by_name = dFile.CreatedByName, .role = dFile.Role, .remote_server_id = dFile.RemoteServerID, .last_access_date = Now}
                    ' The new entity's file_id is read only after SaveChanges, when the context
                    ' writes the stored key back to it.
                    ctx.AddToom_drive_files(uFiles)
                Else
                    ' On the update path, user_id, room_key, file_key, created_by and
                    ' remote_server_id keep their stored values. Role is overwritten only when one
                    ' is given, and created_by_name is filled in only if it was empty.
                    file.file_name = dFile.FileName
                    file.file_path = dFile.FilePath
                    file.modified_date = Now
                    file.file_size = dFile.FileSize
                    file.version_key = dFile.VersionKey
                    If Not String.IsNullOrEmpty(dFile.Role) Then
                        file.role = dFile.Role
                    End If
                    file.last_access_date = Now
                    If String.IsNullOrEmpty(file.created_by_name) AndAlso Not String.IsNullOrEmpty(dFile.CreatedByName) Then
                        file.created_by_name = dFile.CreatedByName
                    End If
                    ctx.Entry(file).State = EntityState.Modified
                    dFile.FileID = file.file_id
                End If
                ctx.SaveChanges()
                ' uFiles is set only on the insert path, so this branch reports the new row's id,
                ' while the update path set FileID before saving.
                If uFiles IsNot Nothing Then
                    dFile.FileID = uFiles.file_id
                End If
                ' When an exception is logged, result stays at 0.
                result = dFile.FileID
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        Return result

    End Function
    ''' <summary>
    ''' Removes only the first row whose file_key matches, and does nothing when none match.
    ''' </summary>
    Public Sub DeleteDriveFile(ByVal fileKey As String)
        Try
            Using ctx As New OMEntities(_connectionString)
                Dim file As om_drive_files = (From f In ctx.om_drive_files Where f.file_key = fileKey).FirstOrDefault
                If Not file Is Nothing Then
                    ctx.om_drive_files.Remove(file)
                    ctx.SaveChanges()
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub
    Public Sub DeleteDriveFiles(ByVal fileKeys As String())
        Try
            Using ctx As New OMEntities(_connectionString)
                ' Contains on the array becomes a single set filter in the query. An empty array
                ' matches no rows, so nothing is saved.
                Dim files As om_drive_files() = (From f In ctx.om_drive_files Where fileKeys.Contains(f.file_key)).ToArray
                If Not files Is Nothing AndAlso files.Count > 0 Then
                    For Each f In files
                        ctx.om_drive_files.Remove(f)
                    Next
                    ctx.SaveChanges()
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, so database errors reach the caller. The empty default for role leaves
    ''' the stored role unchanged.
    ''' </summary>
    Public Sub UpdateDriveFileVersionKey(ByVal fileKey As String, ByVal versionKey As String, Optional ByVal role As String = "")
        Using ctx As New OMEntities(_connectionString)
            Dim file As om_drive_files = (From u In ctx.om_drive_files Where u.file_key = fileKey).FirstOrDefault
            If Not file Is Nothing Then
                file.version_key = versionKey
                file.last_access_date = Now()
                If Not String.IsNullOrEmpty(role) Then
                    file.role = role
                End If
                ctx.Entry(file).State = EntityState.Modified
                ctx.SaveChanges()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Unlike UpdateDriveFileVersionKey, this writes role even when it is empty or Nothing.
    ''' </summary>
    Public Sub UpdateDriveFileRole(ByVal fileKey As String, ByVal role As String)
        Using ctx As New OMEntities(_connectionString)
            Dim file As om_drive_files = (From u In ctx.om_drive_files Where u.file_key = fileKey).FirstOrDefault
            If Not file Is Nothing Then
                file.role = role
                ctx.Entry(file).State = EntityState.Modified
                ctx.SaveChanges()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Every matching row gets the same version key and a fresh access time in one SaveChanges
    ''' call. This overload takes no role.
    ''' </summary>
    Public Sub UpdateDriveFileVersionKey(ByVal fileKeys As String(), ByVal versionKey As String)
        Dim files As List(Of om_drive_files)
        Using ctx As New OMEntities(_connectionString)
            files = (From u In ctx.om_drive_files Where fileKeys.Contains(u.file_key)).ToList
            ' ToList never returns Nothing, so an empty match still calls SaveChanges, which has
            ' nothing to write.
            If Not files Is Nothing Then
                For Each file As om_drive_files In files
                    file.version_key = versionKey
                    file.last_access_date = Now()
                    ctx.Entry(file).State = EntityState.Modified
                Next
                ctx.SaveChanges()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Refreshing last_access_date keeps the file out of GetExpiredDriveFiles until a month has
    ''' passed without another access.
    ''' </summary>
    Public Sub UpdateDriveFileLastAccessDate(ByVal fileKey As String)
        Using ctx As New OMEntities(_connectionString)
            Dim file As om_drive_files = (From u In ctx.om_drive_files Where u.file_key = fileKey).FirstOrDefault
            If Not file Is Nothing Then
                file.last_access_date = Now()
                ctx.Entry(file).State = EntityState.Modified
                ctx.SaveChanges()
            End If
        End Using
    End Sub
End Class
End Namespace
