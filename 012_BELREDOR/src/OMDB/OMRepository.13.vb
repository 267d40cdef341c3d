' Stores and updates chat room rows through an Entity Framework context that each call opens fresh
' with _connectionString. Rooms are found by their current name or key, or by their "new" name or
' key. AddChatRoom updates a matching room or inserts a new one. The bulk updaters load the whole
' om_chatroom table into memory, match rows by id or key, mark the matches Modified with automatic
' change detection off, and save once. Six methods catch exceptions: CheckChatRoom turns one into
' False and the other five log it through DebugLog, while AddChatRoom and the single-room photo
' and pin updates let failures reach the caller.
Imports System.Data.Entity
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO

Namespace OMDB
Partial Public Class OMRepository


    '-------------------------------------- Chat Room --------------------------------------------------------

    Public Function CheckChatRoom(ByVal ChatRoom As String, ByVal ChatRoomid As Integer) As Boolean
        ' Reports whether a chat room name is already used by another room, matching either the
        ' stored name or the new name; any exception is swallowed and reported as False, meaning
        ' no conflict.
        Try
            Using dbEntity As New OMEntities(_connectionString)
                Dim chtRoom As om_chatroom
                chtRoom = (From u In dbEntity.om_chatroom Where u.chatroom_name = ChatRoom OrElse u.chatroom_new_name = ChatRoom).FirstOrDefault()
                If (chtRoom IsNot Nothing) Then
                    ' True only when the matching row has a different id and the caller passed a
                    ' positive id. For example, if the name belongs to room 7, then ChatRoomid 3
                    ' gives True, ChatRoomid 7 gives False and ChatRoomid 0 gives False, so a room
                    ' without an id never reports a conflict.
                    If Not chtRoom.chatroom_id = ChatRoomid And ChatRoomid > 0 Then
                        Return True
                    End If
                    Return False
                End If
                Return False
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates a room and returns the id of the row written, which the caller can then
    ''' store.
    ''' </summary>
    Public Function AddChatRoom(ByVal cRoom As ChatRoom) As Integer
        Using dbEntity As New OMEntities(_connectionString)
            Dim chtRoom As om_chatroom = Nothing
            ' A failed lookup is passed on to the caller, so no new row is inserted.
            Try
                ' A room matches on its old key or on its non-empty new key, so a renamed room is
                ' updated rather than added twice.
                Dim hasNewKey As Boolean = Not String.IsNullOrEmpty(cRoom.NewChatRoomKey)
                chtRoom = (From g In dbEntity.om_chatroom Where g.chatroom_key = cRoom.ChatRoomKey OrElse (hasNewKey AndAlso g.chatroom_new_key = cRoom.NewChatRoomKey)).FirstOrDefault()
            Catch
                Throw
            End Try
            ' Called before either branch, so the insert and the update both read the DTO as
            ' ReplaceChatRoomNullValues leaves it.
            ReplaceChatRoomNullValues(cRoom, False)
            If (chtRoom Is Nothing) Then
                ' Names are cut to 50 and 100 characters and chatroom_key to 50, but
                ' chatroom_new_key is stored at full length. The id is copied from the DTO and
                ' read back after SaveChanges, so the caller's object gets whatever id the saved
                ' row ends up with.
                chtRoom = New om_chatroom() With {
                     .chatroom_id = cRoom.ChatRoomID,
                    .chatroom_name = Left(cRoom.ChatRoomName, 50),
                    .chatroom_key = Left(cRoom.ChatRoomKey, 50),
                    .chatroom_new_name = Left(cRoom.NewChatRoomName, 100),
                    .chatroom_new_key = cRoom.NewChatRoomKey,
                    .photo_key = cRoom.PhotoKey,
                    .chatroom_Notification = cRoom.ChatRoomNotification,
                    .updated_date = cRoom.UpdatedDate,
                    .leave_room = cRoom.LeaveRoom,
                    .admin_only_chat = cRoom.AdminOnlyChat,
                    .is_remote_server = cRoom.IsRemoteServer,
                    .remote_server_id = cRoom.RemoteServerID,
                    .pin_message = cRoom.PinMessage,
                    .draft_message = cRoom.DraftMessage,
                    .is_active = True
                }
                dbEntity.AddToom_chatroom(chtRoom)
                dbEntity.SaveChanges()
                cRoom.ChatRoomID = chtRoom.chatroom_id
            Else
                ' The update writes only names, dates, flags, photo, pin and draft. Keys,
                ' notification and is_remote_server keep their stored values, and is_active is set
                ' True again.
                chtRoom.chatroom_name = Left(cRoom.ChatRoomName, 50)
                chtRoom.chatroom_new_name = Left(cRoom.NewChatRoomName, 100)
                chtRoom.updated_date = cRoom.UpdatedDate
                chtRoom.leave_room = cRoom.LeaveRoom
                chtRoom.admin_only_chat = cRoom.AdminOnlyChat
                chtRoom.photo_key = cRoom.PhotoKey
                ' A RemoteServerID of zero or less leaves the stored server id unchanged, so an
                ' update without a server never clears it.
                If (cRoom.RemoteServerID > 0) Then
                    chtRoom.remote_server_id = cRoom.RemoteServerID
                End If
                chtRoom.pin_message = cRoom.PinMessage
                chtRoom.draft_message = cRoom.DraftMessage
                chtRoom.is_active = True
                dbEntity.Entry(chtRoom).State = EntityState.Modified
                dbEntity.SaveChanges()
            End If
            Return CInt(chtRoom.chatroom_id)
        End Using
    End Function

    ''' <summary>
    ''' Loads every room once, matches each log to a room by id in memory and saves everything in
    ''' one call. Logs whose RoomID has no row are skipped. The function has no Return statement, so
    ''' it yields the Integer default 0 on every path.
    ''' </summary>
    Public Function UpdateChatRoomLastMessageDate(ByVal cRoomLogs As List(Of DTO.LastChatRoomLog)) As Integer
        Try
            Using dbEntity As New OMEntities(_connectionString)
                ' With automatic detection off, Entry and FirstOrDefault do not rescan all tracked
                ' rows on every pass. The explicit DetectChanges before SaveChanges is what picks
                ' up the edits.
                dbEntity.Configuration.AutoDetectChangesEnabled = False
                Dim rooms = dbEntity.om_chatroom.ToList()
                Dim rm As om_chatroom = Nothing
                For Each cLog In cRoomLogs
                    rm = rooms.FirstOrDefault(Function(z) z.chatroom_id = cLog.RoomID)
                    If (rm IsNot Nothing) Then
                        rm.last_message_date = cLog.TillDate
                        dbEntity.Entry(rm).State = EntityState.Modified
                    End If
                Next
                dbEntity.ChangeTracker.DetectChanges()
                dbEntity.SaveChanges()
                dbEntity.Configuration.AutoDetectChangesEnabled = True
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Marks every active remote-server room inactive and returns those rooms as DTOs. It returns
    ''' Nothing when none match or when an exception is logged.
    ''' </summary>
    Public Function ResetRemoteServerChatRooms() As List(Of ChatRoom)
        Try
            Using dbEntity As New OMEntities(_connectionString)
                Dim chtRooms As List(Of om_chatroom)
                Dim chatRoms As List(Of ChatRoom) = Nothing
                chtRooms = (From g In dbEntity.om_chatroom Where g.is_remote_server = True AndAlso g.is_active = True).ToList()
                If (chtRooms IsNot Nothing AndAlso chtRooms.Count > 0) Then
                    For Each rom In chtRooms
                        rom.is_active = False
                        dbEntity.Entry(rom).State = EntityState.Modified
                    Next
                    dbEntity.SaveChanges()
                    ' The mapping runs after the update, so each returned DTO has IsActive False
                    ' and reflects the row as it is now stored.
                    chatRoms = (From d In chtRooms Select New ChatRoom() With {
                                   .ChatRoomID = d.chatroom_id,
                                   .ChatRoomKey = d.chatroom_key,
                                   .ChatRoomName = d.chatroom_name,
                                   .NewChatRoomName = d.chatroom_new_name,
                                   .NewChatRoomKey = d.chatroom_new_key,
                                   .ChatRoomNotification = d.chatroom_Notification,
                                   .UpdatedDate = d.updated_date,
                                   .LeaveRoom = d.leave_room,
                                   .AdminOnlyChat = d.admin_only_chat,
                                   .LastMessageDate = d.last_message_date,
                                   .PhotoKey = d.photo_key,
                                   .IsRemoteServer = d.is_remote_server,
                                   .RemoteServerID = d.remote_server_id,
                                   .IsActive = d.is_active
                          }).ToList()
                    ReplaceChatRoomNullValues(chatRoms)
                End If
                Return chatRoms
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as UpdateChatRoomLastMessageDate but sets photo_key by ChatRoomID. Rooms
    ''' with no matching row are ignored, and the result is always 0.
    ''' </summary>
    Public Function UpdateChatRoomPhotoKeys(ByVal cRooms As List(Of DTO.ChatRoom)) As Integer
        Try
            Using dbEntity As New OMEntities(_connectionString)
                dbEntity.Configuration.AutoDetectChangesEnabled = False
                Dim rooms = dbEntity.om_chatroom.ToList()
                Dim rm As om_chatroom = Nothing
                For Each cLog In cRooms
                    rm = rooms.FirstOrDefault(Function(z) z.chatroom_id = cLog.ChatRoomID)
                    If (rm IsNot Nothing) Then
                        rm.photo_key = cLog.PhotoKey
                        dbEntity.Entry(rm).State = EntityState.Modified
                    End If
                Next
                dbEntity.ChangeTracker.DetectChanges()
                dbEntity.SaveChanges()
                dbEntity.Configuration.AutoDetectChangesEnabled = True
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Matches the room on its old or new key and returns True whether or not a room was found.
    ''' Database errors propagate to the caller.
    ''' </summary>
    Public Function UpdateChatRoomPhoto(roomkey As String, photoKey As String) As Boolean
        Using dbEntity As New OMEntities(_connectionString)
            Dim room = (From g In dbEntity.om_chatroom Where g.chatroom_key = roomkey OrElse g.chatroom_new_key = roomkey).FirstOrDefault()
            If (room IsNot Nothing) Then
                room.photo_key = photoKey
                dbEntity.Entry(room).State = EntityState.Modified
                dbEntity.SaveChanges()
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Uses the same lookup as UpdateChatRoomPhoto and also always returns True, here for the
    ''' pinned message.
    ''' </summary>
    Public Function UpdateChatRoomPinMessage(roomkey As String, pinMessage As String) As Boolean
        Using dbEntity As New OMEntities(_connectionString)
            Dim room = (From g In dbEntity.om_chatroom Where g.chatroom_key = roomkey OrElse g.chatroom_new_key = roomkey).FirstOrDefault()
            If (room IsNot Nothing) Then
                room.pin_message = pinMessage
                dbEntity.Entry(room).State = EntityState.Modified
                dbEntity.SaveChanges()
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The input is a list of entries separated by ";", each written "roomKey|lastMessageId", and
    ''' rooms are matched only on chatroom_key. For example, "A|15;B|;C" sets room A to "15" and
    ''' leaves B and C unchanged, because their id part is empty or missing.
    ''' </summary>
    Public Sub UpdateChatRoomLastMessageIDs(ByVal roomKeyWithLastMessageIDs As String)
        Try
            Using dbEntity As New OMEntities(_connectionString)
                dbEntity.Configuration.AutoDetectChangesEnabled = False
                Dim rooms = dbEntity.om_chatroom.ToList()
                Dim rm As om_chatroom = Nothing

                Dim roomWiseLastMsgIDs As String() = Split(roomKeyWithLastMessageIDs, ";")
                For Each room As String In roomWiseLastMsgIDs
                    ' An empty entry, such as one left by a trailing ";", is skipped before it is
                    ' split.
                    If (Not String.IsNullOrEmpty(room)) Then
                        Dim rmValues As String() = Split(room, "|")
                        Dim roomKey As String = rmValues(0)
                        rm = rooms.FirstOrDefault(Function(z) z.chatroom_key = roomKey)
                        If (rm IsNot Nothing AndAlso rmValues.Length > 1 AndAlso Not String.IsNullOrEmpty(rmValues(1))) Then
                            rm.last_message_id = rmValues(1)
                            dbEntity.Entry(rm).State = EntityState.Modified
                        End If
                    End If
                Next

                dbEntity.ChangeTracker.DetectChanges()
                dbEntity.SaveChanges()
                dbEntity.Configuration.AutoDetectChangesEnabled = True
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same ";" and "|" format as UpdateChatRoomLastMessageIDs but reads only the key.
    ''' Each matched room gets an empty last_message_id, so "A|15;B" clears both A and B.
    ''' </summary>
    Public Sub ClearChatRoomLastMessageIDs(ByVal roomKeyWithLastMessageIDs As String)
        Try
            Using dbEntity As New OMEntities(_connectionString)
                dbEntity.Configuration.AutoDetectChangesEnabled = False
                Dim rooms = dbEntity.om_chatroom.ToList()
                Dim rm As om_chatroom = Nothing

                Dim roomWiseLastMsgIDs As String() = Split(roomKeyWithLastMessageIDs, ";")
                For Each room As String In roomWiseLastMsgIDs
                    If (Not String.IsNullOrEmpty(room)) Then
                        Dim rmValues As String() = Split(room, "|")
                        Dim roomKey As String = rmValues(0)
                        rm = rooms.FirstOrDefault(Function(z) z.chatroom_key = roomKey)
                        If (rm IsNot Nothing) Then
                            rm.last_message_id = String.Empty
                            dbEntity.Entry(rm).State = EntityState.Modified
                        End If
                    End If
                Next

                ' As in the other bulk methods, detection runs once here because automatic
                ' detection was turned off above.
                dbEntity.ChangeTracker.DetectChanges()
                dbEntity.SaveChanges()
                dbEntity.Configuration.AutoDetectChangesEnabled = True
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

End Class
End Namespace
