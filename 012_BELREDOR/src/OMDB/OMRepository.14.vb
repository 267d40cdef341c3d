' Reads, checks, resets and deletes chat room records through the Entity Framework context
' OMEntities, opening a new context from _connectionString in each method, so no tracked entity
' outlives a call. Both GetChatRooms overloads project om_chatroom rows into DTO.ChatRoom objects
' and then pass the list to ReplaceChatRoomNullValues. That method fills unset fields with
' defaults and HTML-encodes the two name fields. Names returned by GetChatRooms are therefore
' already encoded. DeleteChatRoom removes a room's users through DeleteChatRoomUsers before it
' removes the room row.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Web
Imports System.Security.Cryptography
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO

Namespace OMDB
    Partial Public Class OMRepository

#Region "Chat Room"

        ''' <summary>
        ''' Sets last_message_id to an empty string on every chat room row. Any exception is logged
        ''' and not rethrown, so the caller cannot tell from the call whether the reset happened.
        ''' </summary>
        Public Sub ClearChatRoomLastMessageIDs()

            Try

                Using _dbEntity As New OMEntities(_connectionString)

                    ' Loads the whole table into memory, and this context tracks each loaded row.
                    Dim chatrooms = _dbEntity.om_chatroom.ToList()

                    For Each chatRoom In chatrooms

                        'clear the last message id
                        chatRoom.last_message_id = String.Empty
                        ' Marking the whole entity Modified makes the update write every mapped
                        ' column of the row, not only last_message_id.
                        _dbEntity.Entry(chatRoom).State = EntityState.Modified

                    Next

                    ' A single SaveChanges covers all rows. Entity Framework 6 runs it in one
                    ' transaction, so a failure leaves no row reset.
                    _dbEntity.SaveChanges()

                End Using

            Catch ex As Exception

                DebugLog.LogData(ex)

            End Try

        End Sub

        ''' <summary>
        ''' Fills defaults in place. Notification, LeaveRoom and IsActive become True; AdminOnlyChat
        ''' and IsRemoteServer become False; RemoteServerID becomes 0; PhotoKey, LastMessageId and
        ''' DraftMessage become empty strings. Values that are already set are kept, so a LeaveRoom
        ''' of False stays False. Fields not listed here, such as PinMessage and the dates, are not
        ''' touched. A Nothing room returns at once, and exceptions are swallowed without logging.
        ''' </summary>
        Public Sub ReplaceChatRoomNullValues(cRoom As DTO.ChatRoom, Optional encodeConvert As Boolean = True)

            Try
                If cRoom Is Nothing Then Exit Sub

                If cRoom.ChatRoomNotification Is Nothing Then
                    cRoom.ChatRoomNotification = True
                End If

                If cRoom.LeaveRoom Is Nothing Then
                    cRoom.LeaveRoom = True
                End If

                If cRoom.AdminOnlyChat Is Nothing Then
                    cRoom.AdminOnlyChat = False
                End If

                If cRoom.PhotoKey Is Nothing Then
                    cRoom.PhotoKey = String.Empty
                End If

                If cRoom.IsRemoteServer Is Nothing Then
                    cRoom.IsRemoteServer = False
                End If

                If cRoom.RemoteServerID Is Nothing Then
                    cRoom.RemoteServerID = 0
                End If

                If cRoom.IsActive Is Nothing Then
                    cRoom.IsActive = True
                End If

                If cRoom.LastMessageId Is Nothing Then
                    cRoom.LastMessageId = String.Empty
                End If

                If cRoom.DraftMessage Is Nothing Then
                    cRoom.DraftMessage = String.Empty
                End If

                ' Encoding is not idempotent. Running it twice turns "a&b" into "a&amp;b" and then
                ' "a&amp;amp;b", so names passed through this method must not be encoded again.
                ' HtmlEncode returns Nothing for a Nothing name.
                If encodeConvert Then
                    ' For example, a name of "<b>Team</b>" becomes "&lt;b&gt;Team&lt;/b&gt;".
                    cRoom.ChatRoomName = HttpUtility.HtmlEncode(cRoom.ChatRoomName)
                    cRoom.NewChatRoomName = HttpUtility.HtmlEncode(cRoom.NewChatRoomName)
                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Applies the single-room defaults to each entry, with encoding always on. A Nothing list
        ''' makes the For Each throw, and that exception is caught and ignored. Nothing entries in
        ''' the list return early in the other overload.
        ''' </summary>
        Public Sub ReplaceChatRoomNullValues(cRooms As List(Of DTO.ChatRoom))

            Try

                For Each cRoom In cRooms

                    ReplaceChatRoomNullValues(cRoom, True)

                Next

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Returns True when any row's current key or new key equals chatRoomKey. A key therefore
        ''' counts as present even if it only appears as another room's new key. Exceptions
        ''' propagate to the caller.
        ''' </summary>
        Public Function CheckChatRoom(chatRoomKey As String) As Boolean

            Dim count As Integer

            Using _dbEntity As New OMEntities(_connectionString)

                ' Count runs as a database COUNT, so no rows are loaded into memory.
                count = _dbEntity.om_chatroom.Where(Function(u) u.chatroom_key = chatRoomKey OrElse u.chatroom_new_key = chatRoomKey).Count

            End Using

            Return count > 0

        End Function

        ''' <summary>
        ''' An ID with no matching row does nothing. Exceptions propagate to the caller.
        ''' </summary>
        Public Sub DeleteChatRoom(chatRoomID As Long)

            Using _dbEntity As New OMEntities(_connectionString)

                Dim chatRoom = _dbEntity.om_chatroom.FirstOrDefault(Function(u) u.chatroom_id = chatRoomID)

                If chatRoom IsNot Nothing Then

                    ' DeleteChatRoomUsers does not receive this local context, so its work is not
                    ' part of the SaveChanges below. If that save then fails, the room row stays
                    ' while its users may already be gone.
                    DeleteChatRoomUsers(chatRoom.chatroom_id)

                    _dbEntity.om_chatroom.Remove(chatRoom)
                    _dbEntity.SaveChanges()

                End If

            End Using

        End Sub

        ''' <summary>
        ''' Returns every room with defaults filled and names encoded. On any error it logs and
        ''' returns Nothing, so callers must tell Nothing apart from an empty list.
        ''' </summary>
        Public Function GetChatRooms() As List(Of DTO.ChatRoom)

            Try

                Using _dbEntity As New OMEntities(_connectionString)

                    ' The projection runs in the database, so the DTOs are not tracked.
                    ' DraftMessage is not mapped, so it starts as Nothing and comes back as an
                    ' empty string after defaulting.
                    Dim chatRooms As List(Of DTO.ChatRoom) = _dbEntity.om_chatroom.Select(Function(c) New DTO.ChatRoom() With { _
                                                                                                       .ChatRoomID = c.chatroom_id,
                                                                                                       .ChatRoomKey = c.chatroom_key,
                                                                                                       .ChatRoomName = c.chatroom_name,
                                                                                                       .NewChatRoomName = c.chatroom_new_name,
                                                                                                       .NewChatRoomKey = c.chatroom_new_key,
                                                                                                       .ChatRoomNotification = c.chatroom_Notification,
                                                                                                       .UpdatedDate = c.updated_date,
                                                                                                       .LeaveRoom = c.leave_room,
                                                                                                       .AdminOnlyChat = c.admin_only_chat,
                                                                                                       .LastMessageDate = c.last_message_date,
                                                                                                       .PhotoKey = c.photo_key,
                                                                                                       .IsRemoteServer = c.is_remote_server,
                                                                                                       .RemoteServerID = c.remote_server_id,
                                                                                                       .IsActive = c.is_active,
                                                                                                       .LastMessageId = c.last_message_id,
                                                                                                       .PinMessage = c.pin_message
                                                                                                      }).ToList()

                    ' Encodes ChatRoomName and NewChatRoomName. Callers must not pass these DTOs
                    ' through ReplaceChatRoomNullValues again with encoding on.
                    ReplaceChatRoomNullValues(chatRooms)

                    Return chatRooms

                End Using

            Catch ex As Exception

                DebugLog.LogData("GetChatRooms", ex)
                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Same mapping and defaulting as the parameterless overload, limited to rows whose
        ''' remote_server_id equals the argument.
        ''' </summary>
        Public Function GetChatRooms(remoteServerID As Long) As List(Of DTO.ChatRoom)

            Try

                Using _dbEntity As New OMEntities(_connectionString)

                    ' If remote_server_id can be NULL, such rows never match, even a request for
                    ' 0. Their DTO still reports 0 after defaulting.
                    Dim chatRooms As List(Of DTO.ChatRoom) = _dbEntity.om_chatroom.Where(Function(c) c.remote_server_id = remoteServerID).Select(Function(c) New DTO.ChatRoom() With { _
                                                                                                       .ChatRoomID = c.chatroom_id,
                                                                                                       .ChatRoomKey = c.chatroom_key,
                                                                                                       .ChatRoomName = c.chatroom_name,
                                                                                                       .NewChatRoomName = c.chatroom_new_name,
                                                                                                       .NewChatRoomKey = c.chatroom_new_key,
                                                                                                       .ChatRoomNotification = c.chatroom_Notification,
                                                                                                       .UpdatedDate = c.updated_date,
                                                                                                       .LeaveRoom = c.leave_room,
                                                                                                       .AdminOnlyChat = c.admin_only_chat,
                                                                                                       .LastMessageDate = c.last_message_date,
                                                                                                       .PhotoKey = c.photo_key,
                                                                                                       .IsRemoteServer = c.is_remote_server,
                                                                                                       .RemoteServerID = c.remote_server_id,
                                                                                                       .IsActive = c.is_active,
                                                                                                       .LastMessageId = c.last_message_id,
                                                                                                       .PinMessage = c.pin_message
                                                                                                      }).ToList()

                    ' Defaulting happens after the filter, so it cannot change which rows were
                    ' selected.
                    ReplaceChatRoomNullValues(chatRooms)

                    Return chatRooms

                End Using

            Catch ex As Exception

                DebugLog.LogData("GetChatRooms", ex)
                ' A failure returns Nothing, the same as in the parameterless overload, not an
                ' empty list.
                Return Nothing

            End Try

        End Function

#End Region

    End Class

End Namespace
