' Looks up chat-room fields in the om_chatroom table by key or by name, and loads a notes user
' list through a raw SQL query. Each lookup opens its own short-lived OMEntities context on
' _connectionString. Key lookups match either the original key column or the new one. Some methods
' catch exceptions, log them and return Nothing, while the others let exceptions reach the caller.
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.DTO
Imports System.Data
Imports BELREDOR.OMDB

Namespace OMDB
Partial Public Class OMRepository

    Public Function GetChatRoomIdBykey(ByVal chatRoomkey As String) As String
        Try
            Using ctx As OMEntities = New OMEntities(_connectionString)
                ' Returns Nothing when no row matches either key column.
                Return (From c In ctx.om_chatroom
                          Where c.chatroom_key = chatRoomkey OrElse c.chatroom_new_key = chatRoomkey
                       Select c.chatroom_id).FirstOrDefault()
            End Using
        Catch e As Exception
            DebugLog.LogData(e)
            Return Nothing
        End Try

    End Function


    Public Function GetChatRoomPhoto(ByVal chatRoomkey As String) As String
        Using ctx As OMEntities = New OMEntities(_connectionString)
            Return (From p In ctx.om_chatroom
                         Where p.chatroom_new_key = chatRoomkey OrElse p.chatroom_key = chatRoomkey
                       Select p.photo_key).FirstOrDefault()
        End Using
    End Function

    Public Function GetChatRoomKeyByName(ByVal chatRoomname As String) As String
        Try

            Dim result = String.Empty
            ' Both sides are lowercased so the name match ignores case; a Nothing name throws here
            ' and ends in the Catch.
            Dim notesLowerName = chatRoomname.ToLower()
            Using ctx As OMEntities = New OMEntities(_connectionString)
                Dim chatRoomData = (From c In ctx.om_chatroom
                     Where c.chatroom_name.ToLower() = notesLowerName OrElse
                     (c.chatroom_new_name IsNot Nothing) AndAlso c.chatroom_new_name.ToLower() = notesLowerName
                     Select New ChatRoom With {.ChatRoomKey = c.chatroom_key, .NewChatRoomKey = c.chatroom_new_key}).FirstOrDefault()

                ' The new key is preferred, and an empty or missing one falls back to the original
                ' key; with no matching row the result stays String.Empty, unlike the Nothing
                ' returned on error.
                If chatRoomData IsNot Nothing Then
                    result = chatRoomData.NewChatRoomKey
                    If String.IsNullOrEmpty(result) Then
                        result = chatRoomData.ChatRoomKey
                    End If

                End If
                Return result
            End Using

        Catch e As Exception
            DebugLog.LogData(e)
            Return Nothing
        End Try
    End Function
    Public Function GetChatRoomRemoteServerID(chatRoomkey As String) As Long
        Using ctx As OMEntities = New OMEntities(_connectionString)
            Dim remoteServerID As Long? = (From c In ctx.om_chatroom
                        Where c.chatroom_new_key = chatRoomkey OrElse c.chatroom_key = chatRoomkey
                      Select c.remote_server_id).FirstOrDefault()
            ' Both a missing row and a null remote_server_id come back as 0.
            If Not remoteServerID.HasValue Then
                remoteServerID = 0
            End If

            Return remoteServerID.Value
        End Using
    End Function


    Public Function GetUserListDataTable(ByVal noteid As String) As DataTable
        Dim omnoteuser As New NotesUserDatabase()
        ' CInt throws on a non-numeric noteid, so only an integer literal reaches the SQL text;
        ' users with role 'O' are excluded.
        Dim str As String = "select user_id, display_name ,note_id, role, is_active, is_star from om_notes_user INNER JOIN om_user_master ON om_notes_user.user_id = om_user_master.server_user_id where note_id = " & CStr(CInt(noteid)) & " and role <> 'O'"
        Return omnoteuser.Select(str)
    End Function

End Class
End Namespace
