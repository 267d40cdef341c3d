' Updates user rows in om_user_master and reads or upserts photo rows in om_user_photo. Each
' public method opens its own OMEntities context on _connectionString and disposes it before
' returning. Single-user updates find the row by server_user_id, assign length-capped values, mark
' the entity Modified and save. The list overloads load whole tables into dictionaries and switch
' off automatic change detection while editing many entities, then call DetectChanges once before
' one SaveChanges. Write methods log any exception through DebugLog.LogData, so the Boolean and
' Integer functions then fall through to False or 0, as they do when no user matches.
Imports BELREDOR
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Model
Imports System.Linq.Expressions

Namespace OMDB
Partial Public Class OMRepository

#Region "Photo"
    ''' <summary>
    ''' Left caps personal_message at 150 characters, so a 200-character message keeps its first
    ''' 150. api_personal_message gets the same value only when isApiPersonalMessage is set. Returns
    ''' True after saving, and False when serverUserID has no row or the save throws.
    ''' </summary>
    Public Function UpdatePersonalMessage(ByVal serverUserID As Long, ByVal personalMessage As String, Optional ByVal isApiPersonalMessage As Boolean = False) As Boolean
        Try
            Using context As New OMEntities(_connectionString)
                Dim user = (From u In context.om_user_master
                             Where u.server_user_id = serverUserID).FirstOrDefault

                If user IsNot Nothing Then
                    With user
                        .personal_message = Left(personalMessage, 150)
                        If isApiPersonalMessage Then
                            .api_personal_message = Left(personalMessage, 150)
                        End If
                    End With

                    ' Setting the state to Modified makes Entity Framework treat every mapped
                    ' column as changed, so the UPDATE writes the whole row, not only the edited
                    ' fields.
                    context.Entry(user).State = System.Data.Entity.EntityState.Modified
                    context.SaveChanges()

                    Return True
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Like UpdatePersonalMessage, but also stores userKey uncapped and status capped at 50
    ''' characters, and sets is_active to True. A status change therefore also marks the user
    ''' active.
    ''' </summary>
    Public Function UpdateUserStatus(ByVal serverUserID As Long, ByVal userKey As String, ByVal status As String, ByVal personalMessage As String, Optional ByVal isApiPersonalMessage As Boolean = False) As Boolean
        Try
            Using context As New OMEntities(_connectionString)
                Dim user = (From u In context.om_user_master
                             Where u.server_user_id = serverUserID).FirstOrDefault

                If user IsNot Nothing Then
                    With user
                        .user_key = userKey
                        .status = Left(status, 50)
                        .personal_message = Left(personalMessage, 150)
                        If isApiPersonalMessage Then
                            .api_personal_message = Left(personalMessage, 150)
                        End If
                        .is_active = True
                    End With

                    context.Entry(user).State = System.Data.Entity.EntityState.Modified
                    context.SaveChanges()

                    Return True
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' This batch overload loads all of om_user_master into a dictionary keyed by server_user_id.
    ''' If two rows share a server_user_id, ToDictionary throws and nothing is saved. DTOs whose
    ''' UserID has no row are skipped. Unlike the single-user overload, it never touches
    ''' api_personal_message.
    ''' </summary>
    Public Sub UpdateUserStatus(ByVal dtoUsers As List(Of User))
        Try
            Using context As New OMEntities(_connectionString)
                ' With auto detection off, each context.Entry call skips a scan of every tracked
                ' entity. That matters here because the dictionary tracks the whole table.
                context.Configuration.AutoDetectChangesEnabled = False

                Dim users = context.om_user_master.ToDictionary(Function(x) x.server_user_id)
                Dim user As om_user_master

                For Each dtoUser In dtoUsers
                    user = Nothing
                    users.TryGetValue(dtoUser.UserID, user)

                    If user IsNot Nothing Then
                        With user
                            .user_key = dtoUser.UserKey
                            .status = Left(dtoUser.Status, 50)
                            .personal_message = Left(dtoUser.PersonalMessage, 150)
                            .is_active = True
                        End With

                        context.Entry(user).State = System.Data.Entity.EntityState.Modified
                    End If
                Next

                ' One explicit DetectChanges records all property edits before the single
                ' SaveChanges writes every matched user.
                context.ChangeTracker.DetectChanges()
                context.SaveChanges()
                ' The flag is restored only after a successful save; on an exception the context
                ' is disposed without it.
                context.Configuration.AutoDetectChangesEnabled = True
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changes only status, capped at 50, and is_active. The key and personal messages stay as
    ''' stored.
    ''' </summary>
    Public Function UpdateUserStatus(ByVal serverUserID As Long, ByVal status As String) As Boolean
        Try
            Using context As New OMEntities(_connectionString)
                Dim user = (From u In context.om_user_master
                             Where u.server_user_id = serverUserID).FirstOrDefault

                If user IsNot Nothing Then
                    user.status = Left(status, 50)
                    user.is_active = True

                    context.Entry(user).State = System.Data.Entity.EntityState.Modified
                    context.SaveChanges()

                    Return True
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' chatformat is capped at 100 characters; is_active is left unchanged.
    ''' </summary>
    Public Function UpdateUserChatFormat(ByVal serverUserID As Long, ByVal chatformat As String) As Boolean
        Try
            Using context As New OMEntities(_connectionString)
                Dim user = (From u In context.om_user_master
                             Where u.server_user_id = serverUserID).FirstOrDefault

                If user IsNot Nothing Then
                    user.chatformat = Left(chatformat, 100)

                    context.Entry(user).State = System.Data.Entity.EntityState.Modified
                    context.SaveChanges()

                    Return True
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' The statement has no WHERE clause, so every user row is set to 1 or 0 at once. IIf yields
    ''' only those two numbers, so nothing else reaches the SQL text.
    ''' </summary>
    Public Sub UpdateActive(ByVal isActive As Boolean)
        Try
            Dim sql As String = String.Format("update om_user_master set is_active={0} ", IIf(isActive, 1, 0))

            ExecuteSqlCommand(sql)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first photo for serverUserID whose user_id is positive, or Nothing. Unlike the
    ''' update methods, query exceptions reach the caller.
    ''' </summary>
    Public Function GetPhoto(ByVal serverUserID As Long) As Photo
        Using context As New OMEntities(_connectionString)
            Return (From p In context.om_user_photo
                    Where p.user_id > 0 And p.server_user_id = serverUserID
                    Select New Photo With {.PhotoID = p.photo_id, .UserID = p.user_id, .ServerUserID = p.server_user_id, .PhotoKey = p.photo_key, .PhotoFormat = p.photo_format}).FirstOrDefault
        End Using
    End Function
    ''' <summary>
    ''' Contains becomes an IN filter over serverUserIDs. There is no user_id &gt; 0 check here, and
    ''' every matching row is returned, one Photo per row.
    ''' </summary>
    Public Function GetPhotos(ByVal serverUserIDs() As Long) As Photo()
        Using context As New OMEntities(_connectionString)
            Return (From p In context.om_user_photo
                     Where serverUserIDs.Contains(p.server_user_id)
                     Select New Photo With {.PhotoID = p.photo_id, .UserID = p.user_id, .ServerUserID = p.server_user_id, .PhotoKey = p.photo_key, .PhotoFormat = p.photo_format}).ToArray
        End Using
    End Function
    ''' <summary>
    ''' Projects the whole photo table into Photo objects; exceptions are not caught.
    ''' </summary>
    Public Function GetPhotos() As Photo()
        Using context As New OMEntities(_connectionString)
            Return (From p In context.om_user_photo
                    Select New Photo With {.PhotoID = p.photo_id, .UserID = p.user_id, .ServerUserID = p.server_user_id, .PhotoKey = p.photo_key, .PhotoFormat = p.photo_format}).ToArray
        End Using
    End Function
    ''' <summary>
    ''' Upserts one photo per user. It resolves user_id from ServerUserID, and the Integer
    ''' projection yields 0 when no user exists, which is returned at once. An existing photo row is
    ''' matched by user_id, not by photo id. The resulting id is also written back into
    ''' photo.PhotoID.
    ''' </summary>
    Public Function AddPhoto(ByVal photo As Photo) As Integer
        Try
            Dim userPhoto As om_user_photo
            Using context As New OMEntities(_connectionString)
                Dim userID As Integer = (From u In context.om_user_master
                                         Where u.server_user_id = photo.ServerUserID
                                         Select u.user_id).FirstOrDefault

                If userID = 0 Then
                    Return 0
                End If

                Dim item = (From p In context.om_user_photo
                            Where p.user_id = userID
                            Select p).FirstOrDefault

                If item Is Nothing Then
                    ' photo_id starts at 0, and the id is read back from userPhoto after
                    ' SaveChanges.
                    userPhoto = New om_user_photo With {.photo_id = 0, .user_id = userID, .server_user_id = photo.ServerUserID, .photo_key = photo.PhotoKey, .photo_format = photo.PhotoFormat}
                    context.AddToom_user_photo(userPhoto)
                    context.SaveChanges()

                    photo.PhotoID = userPhoto.photo_id
                Else
                    item.photo_key = photo.PhotoKey
                    ' A null or empty PhotoFormat keeps the stored format, so a caller can replace
                    ' only the key.
                    If Not String.IsNullOrEmpty(photo.PhotoFormat) Then
                        item.photo_format = photo.PhotoFormat
                    End If

                    context.Entry(item).State = System.Data.Entity.EntityState.Modified
                    context.SaveChanges()

                    photo.PhotoID = item.photo_id
                End If

                Return CInt(photo.PhotoID)
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This batch upsert builds two lookups: server_user_id to user_id, and user_id to the photo
    ''' row. A duplicate key in either table makes ToDictionary throw, so no photos are saved.
    ''' Photos with an unknown server_user_id, or one mapped to user_id 0, are skipped.
    ''' </summary>
    Public Sub AddPhotos(ByVal photos As List(Of Photo))
        Try
            Dim userPhoto As om_user_photo
            Using context As New OMEntities(_connectionString)
                context.Configuration.AutoDetectChangesEnabled = False

                Dim users = context.om_user_master.ToDictionary(Function(u) u.server_user_id, Function(u) u.user_id)
                Dim photoRepository = context.om_user_photo.ToDictionary(Function(p) p.user_id)

                For Each photo In photos
                    Dim userID As Integer = 0

                    If users.TryGetValue(photo.ServerUserID, userID) AndAlso userID <> 0 Then
                        Dim item As om_user_photo
                        item = Nothing
                        photoRepository.TryGetValue(userID, item)

                        If item Is Nothing Then
                            userPhoto = New om_user_photo With {.photo_id = 0, .user_id = userID, .server_user_id = photo.ServerUserID, .photo_key = photo.PhotoKey, .photo_format = photo.PhotoFormat}
                            context.AddToom_user_photo(userPhoto)
                            ' The pending row is stored in the lookup, so a later photo for the
                            ' same user in this list updates it instead of adding a second row.
                            photoRepository(userID) = userPhoto
                        Else
                            item.photo_key = photo.PhotoKey
                            If Not String.IsNullOrEmpty(photo.PhotoFormat) Then
                                item.photo_format = photo.PhotoFormat
                            End If

                            ' A row added earlier in this loop must stay Added. Switching it to
                            ' Modified would make Entity Framework issue an UPDATE for a row that
                            ' is not yet in the database.
                            If context.Entry(item).State <> System.Data.Entity.EntityState.Added Then
                                context.Entry(item).State = System.Data.Entity.EntityState.Modified
                            End If
                        End If
                    End If
                Next

                ' Picks up edits made while auto detection was off, so all inserts and updates go
                ' out in one SaveChanges.
                context.ChangeTracker.DetectChanges()
                context.SaveChanges()
                context.Configuration.AutoDetectChangesEnabled = True
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
