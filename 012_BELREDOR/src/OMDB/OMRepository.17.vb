' Reads chat room membership, with each method opening its own OMEntities context from
' _connectionString and disposing it before returning. Rooms are found by numeric ID or by either
' their current or new key, and roles "O" and "A" mark owners and admins. Every method except the
' owner lookup turns a failure into Nothing.
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO
Imports System.Data.Entity

Namespace OMDB
Partial Public Class OMRepository

    Public Function GetChatRoomUsers(ByVal roomID As Integer) As List(Of ChatRoomUser)
        Try
            Using context As New OMEntities(_connectionString)
                ' Delegates to the overload that takes a context; this wrapper only supplies the
                ' context, disposes it, and logs failures.
                Return GetChatRoomUsers(context, roomID)
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)

            Return Nothing

        End Try

    End Function

    Public Function GetChatRoomOwnerUser(ByVal chatRoomID As Long) As Long
        Try
            Using context As New OMEntities(_connectionString)

                ' FirstOrDefault on a Long yields 0, not Nothing, so a room without an "O" row
                ' reports owner 0.
                Return (From u As om_chatroom_user In context.om_chatroom_user
                         Where u.chatroom_id = chatRoomID AndAlso u.role = "O"
                         Select u.server_user_id).FirstOrDefault()
            End Using
        Catch ex As Exception
            ' A failed query is logged and rethrown, so it cannot be confused with a room that
            ' has no owner row.
            DebugLog.LogData(ex)
            Throw
        End Try
    End Function

    Public Function IsChatRoomOwnerAdminUser(ByVal chatRoomKey As String, ByVal userID As Long) As Boolean
        Try
            Using context As New OMEntities(_connectionString)

                ' A key may match chatroom_key or chatroom_new_key. A user holding "A" in a room
                ' found by its old key still gives True.
                Return (From cu In context.om_chatroom_user
                         Join c In context.om_chatroom On cu.chatroom_id Equals c.chatroom_id
                         Where (c.chatroom_key = chatRoomKey OrElse
                         c.chatroom_new_key = chatRoomKey) AndAlso
                         (cu.role = "O" OrElse cu.role = "A") AndAlso
                         cu.server_user_id = userID
                         ).Count > 0
            End Using
        Catch ex As Exception
            ' Nothing in a Boolean function is False, so any failure reads as not owner or admin.
            Return Nothing
        End Try
    End Function

    Public Function GetAdminChatKeysOnly(ByVal roomKeys() As String, ByVal userID As Long) As String()
        Try
            Using context As New OMEntities(_connectionString)

                ' Keeps admin-only rooms where the user is a member without role "O" or "A". It
                ' always returns chatroom_new_key, even when the room matched by its old key.
                Return (From cu In context.om_chatroom_user
                         Join c In context.om_chatroom On cu.chatroom_id Equals c.chatroom_id
                         Where (roomKeys.Contains(c.chatroom_key) _
                         OrElse roomKeys.Contains(c.chatroom_new_key)) AndAlso
                         cu.server_user_id = userID _
                         AndAlso c.admin_only_chat AndAlso cu.role <> "O" AndAlso cu.role <> "A"
                         Select c.chatroom_new_key).ToArray()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetChatRoomUser(ByVal chatRoomID As Long, ByVal userID As Long) As ChatRoomUser
        Try
            Using context As New OMEntities(_connectionString)

                ' Gives Nothing when the user has no row in the room, just as the catch does on
                ' error.
                Return (From u As om_chatroom_user In context.om_chatroom_user
                        Where u.chatroom_id = chatRoomID AndAlso u.server_user_id = userID
                        Select New ChatRoomUser With
                            {
                                .ChatRoomUserID = u.chatroom_user_id,
                                .ChatRoomID = u.chatroom_id,
                                .ServerUserID = u.server_user_id,
                                .Role = u.role
                                }).FirstOrDefault()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
