' Reads chat rooms from the database through the Entity Framework context. Each call opens its own
' context on _connectionString and disposes it before returning. One query lists rooms with their
' member counts, and the other hands the named rooms to an overload that takes a context. Both log
' any exception and return Nothing instead of throwing, so callers must check for Nothing.
Imports System.Data.SqlTypes
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.Common.Utility
Imports System.Web
Imports BELREDOR.OMDB.API
Imports System.Data.SQLite
Imports System.Data.Entity
Imports BELREDOR.Common.DTO
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Security
Imports BELREDOR.Common
Imports BELREDOR.Common.Social
Imports BELREDOR.Common.Http

Namespace OMDB

    Partial Public Class OMRepository

        Public Function GetChatRoomsWithCount() As List(Of DTO.ChatRoom)
            Try
                Using Context As New Entity.OMEntities(_connectionString)
                    ' Group Join keeps rooms that have no om_chatroom_user rows, giving them a
                    ' count of 0. Remote rooms appear only when active: a remote, inactive room is
                    ' dropped, while a local room is kept whatever its is_active value.
                    Dim ChatRoomList = (From c In Context.om_chatroom
                                 Group Join cu In Context.om_chatroom_user On c.chatroom_id Equals cu.chatroom_id Into chatRoomUsersGroup = Group
                                 Where (c.is_remote_server <> True OrElse (c.is_remote_server = True AndAlso c.is_active = True))
                                 Select New DTO.ChatRoom With _
                                         {.ChatRoomID = c.chatroom_id, _
                                          .ChatRoomKey = c.chatroom_key, _
                                          .ChatRoomName = c.chatroom_name, _
                                          .NewChatRoomName = c.chatroom_new_name, _
                                          .NewChatRoomKey = c.chatroom_new_key, _
                                          .ChatRoomNotification = c.chatroom_Notification, _
                                          .UpdatedDate = c.updated_date, _
                                          .LeaveRoom = c.leave_room, _
                                          .AdminOnlyChat = c.admin_only_chat, _
                                          .LastMessageDate = c.last_message_date, _
                                          .PhotoKey = c.photo_key, _
                                          .IsRemoteServer = c.is_remote_server, _
                                          .RemoteServerID = c.remote_server_id, _
                                          .IsActive = c.is_active, _
                                          .LastMessageId = c.last_message_id, _
                                          .ChatRoomUsersCount = chatRoomUsersGroup.Count()
                                         }).ToList
                    ' Called after ToList, so it works on the loaded DTO list before that list is
                    ' returned.
                    ReplaceChatRoomNullValues(ChatRoomList)
                    Return ChatRoomList
                End Using
            Catch ex As Exception
                DebugLog.LogData("GetChatRooms", ex)
                ' Callers get Nothing, not an empty list, on any failure.
                Return Nothing
            End Try
        End Function


        Public Function GetChatRooms(ByVal aRooms As String()) As List(Of DTO.ChatRoom)
            Try
                Using oMContext As New OMEntities(_connectionString)
                    ' The context is disposed when this Return leaves the Using block, so the
                    ' overload's result must already be loaded rather than a deferred query.
                    Return GetChatRooms(oMContext, aRooms)
                End Using
            Catch ex As Exception
                DebugLog.LogData("GetChatRooms", ex)
                Return Nothing
            End Try
        End Function
    End Class

End Namespace
