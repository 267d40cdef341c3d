' Keeps the member lists of notes and chat rooms in step with lists supplied by callers, and
' updates chat room roles and notification flags. Each method opens its own OMEntities context on
' _connectionString and saves before returning. Both member-sync methods run in three phases: mark
' every existing row for the note or room inactive and save, reactivate or insert rows for the
' incoming entries and save, then delete the rows still inactive. A row therefore survives only if
' the incoming list names it and leaves it active.
Imports BELREDOR
Imports System.Data
Imports System.Data.Entity
Imports System.Linq
Imports System.Collections.Generic
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports OM.EVDANIA.Utility
Imports BELREDOR.OMDB.DTO

Namespace OMDB
Partial Public Class OMRepository

#Region "Variables"
#End Region

#Region "NotesUser"

    ''' <summary>
    ''' Replaces the note's member set with notesUserList. It returns True after all three phases
    ''' finish; any exception is caught and the function falls through to the Boolean default,
    ''' False.
    ''' </summary>
    Function AddNotesUser(ByVal noteID As Long, ByVal notesUserList As List(Of BELREDOR.OMDB.DTO.NotesUser), Optional ByVal isstar As Boolean = False, Optional ByVal currentuserID As Long = 0) As Boolean
        Try
            Dim notesUserDB As BELREDOR.OMDB.Model.om_notes_user

            Using db = New BELREDOR.OMDB.Entity.OMEntities(_connectionString)

                Dim notesuserlist_db = (From u In db.om_notes_user
                        Where u.note_id = noteID).ToList()
                ' Saving here commits the inactive flags to the database. When notesUserList is
                ' empty, the save inside the loop below never runs, and the final query still has
                ' to find these rows so it can remove them.
                If notesuserlist_db IsNot Nothing AndAlso notesuserlist_db.Count > 0 Then
                    For Each usr In notesuserlist_db
                        usr.is_active = False
                        db.Entry(usr).State = EntityState.Modified
                    Next
                    db.SaveChanges()
                End If

                If notesUserList IsNot Nothing AndAlso notesUserList.Count > 0 Then

                    For Each note_user In notesUserList
                        ' A stored row matches an entry by user_id when that id is positive, or
                        ' else by a non-empty display name. This lets members without an id, such
                        ' as id 0 with a name, still be matched.
                        Dim user As BELREDOR.OMDB.Model.om_notes_user = (From g In db.om_notes_user
                        Where g.note_id = noteID AndAlso ((g.user_id > 0 AndAlso g.user_id = note_user.UserID) OrElse (String.IsNullOrEmpty(g.user_display_name) = False AndAlso g.user_display_name = note_user.UserDisplayName))).FirstOrDefault()
                        If user Is Nothing Then
                            ' Only new rows take a star value. For example, with isstar True and
                            ' currentuserID 7, the entry for user 7 is starred and the others keep
                            ' their own IsStar or False. With the default currentuserID of 0,
                            ' entries whose UserID is 0 are set to isstar.
                            If note_user.IsStar Is Nothing Then note_user.IsStar = False
                            If note_user.UserID = currentuserID Then note_user.IsStar = isstar
                            notesUserDB = New BELREDOR.OMDB.Model.om_notes_user With {.note_id = noteID, .user_id = note_user.UserID, .role = note_user.Role, .is_active = note_user.IsActive, .is_star = note_user.IsStar, .user_display_name = note_user.UserDisplayName}
                            db.AddToom_notes_user(notesUserDB)
                        Else
                            ' An existing row keeps its is_star. Its active flag comes from the
                            ' entry, so an entry with IsActive False is deleted in the last phase.
                            user.role = note_user.Role
                            user.is_active = note_user.IsActive
                        End If

                    Next
                    db.SaveChanges()
                End If

                Dim notesuserlist_db_isActive = (From u In db.om_notes_user
                        Where u.note_id = noteID And u.is_active = False).ToList()
                If notesuserlist_db_isActive IsNot Nothing AndAlso notesuserlist_db_isActive.Count > 0 Then
                    For Each usr In notesuserlist_db_isActive
                        db.om_notes_user.Remove(usr)
                    Next
                    db.SaveChanges()
                End If

                Return True
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Removes every membership row for the note. It returns True whenever no exception escapes;
    ''' with no rows, SaveChanges has nothing pending.
    ''' </summary>
    Function DeleteNotesUser(ByVal noteID As Long) As Boolean
        Using db As OMEntities = New OMEntities(_connectionString)
            Dim notesUserList As List(Of BELREDOR.OMDB.Model.om_notes_user) = (From u In db.om_notes_user
            Where u.note_id = noteID).ToList()

            If notesUserList IsNot Nothing Then
                For Each note_user In notesUserList
                    db.om_notes_user.Remove(note_user)
                Next
                db.SaveChanges()
            End If
            Return True
        End Using
    End Function
#End Region

#Region "ChatRoom"

    ''' <summary>
    ''' Matches rows by server_user_id only. The display name is read only when isRemoteServer is
    ''' True.
    ''' </summary>
    Function AddChatRoomUsers(ByVal chatRoomID As Integer, ByVal userIDs As String, Optional isRemoteServer As Boolean = False) As Boolean
        Try
            ' Entries are separated by ";" and look like "id|role" or "id|role|name". An entry
            ' without both the id and role parts, such as the empty one after a trailing ";", is
            ' skipped.
            Dim uRoleIDArr As String() = userIDs.Split(";")
            Dim chatRoomUser As BELREDOR.OMDB.Model.om_chatroom_user
            Dim _3arr() As String
            Using db = New BELREDOR.OMDB.Entity.OMEntities(_connectionString)
                Dim chatroomuserlist_db = (From g In db.om_chatroom_user
                        Where g.chatroom_id = chatRoomID).ToList()
                If chatroomuserlist_db IsNot Nothing AndAlso chatroomuserlist_db.Count > 0 Then
                    For Each usr As BELREDOR.OMDB.Model.om_chatroom_user In chatroomuserlist_db
                        usr.is_active = False
                        db.Entry(usr).State = EntityState.Modified
                    Next
                    db.SaveChanges()
                End If
                For Each uid_role_aru As String In uRoleIDArr
                    Dim serverUserId As Long = 0
                    Dim userDisplayName As String = String.Empty
                    _3arr = uid_role_aru.Split("|")
                    ' Long.TryParse leaves 0 when the id part is not a number. For example, with
                    ' isRemoteServer True, "12|admin;x|member|Ann" yields id 12 with role admin,
                    ' and id 0 with role member and name Ann. With isRemoteServer False, the
                    ' second entry has no name and is skipped.
                    If _3arr.Length < 2 Then Continue For
                    Long.TryParse(_3arr(0), serverUserId)
                    Dim role As String = _3arr(1)
                    If isRemoteServer AndAlso _3arr.Length > 2 Then userDisplayName = _3arr(2)
                    If serverUserId = 0 AndAlso String.IsNullOrEmpty(userDisplayName) Then Continue For
                    Dim existingChatRoomUser As BELREDOR.OMDB.Model.om_chatroom_user = (From g In db.om_chatroom_user
                            Where g.chatroom_id = chatRoomID AndAlso g.server_user_id = serverUserId).FirstOrDefault()
                    ' Every listed member ends up active, whether new or reactivated. Unlike
                    ' notes, there is no per-entry active flag here.
                    If existingChatRoomUser Is Nothing Then
                        chatRoomUser = New BELREDOR.OMDB.Model.om_chatroom_user With {.chatroom_id = chatRoomID, .server_user_id = serverUserId, .role = role, .is_active = True, .user_display_name = userDisplayName}
                        db.AddToom_chatroom_user(chatRoomUser)
                    Else
                        existingChatRoomUser.role = role
                        existingChatRoomUser.is_active = True
                    End If
                Next
                ' This save makes the reactivated rows active in the database, so the query below
                ' deletes only members absent from userIDs.
                db.SaveChanges()


                Dim removeUserList As List(Of BELREDOR.OMDB.Model.om_chatroom_user) = (From g In db.om_chatroom_user
                        Where g.chatroom_id = chatRoomID And g.is_active = False).ToList()
                If removeUserList IsNot Nothing AndAlso removeUserList.Count > 0 Then
                    For Each usr In removeUserList
                        db.om_chatroom_user.Remove(usr)
                    Next
                    db.SaveChanges()
                End If

                Return True
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Changes the role of one existing member only. When no row matches chatRoomID and userID,
    ''' nothing is written.
    ''' </summary>
    Function UpdateChatRoomUserRole(ByVal chatRoomID As Integer, ByVal userID As String, ByVal role As String) As Boolean
        Using db = New BELREDOR.OMDB.Entity.OMEntities(_connectionString)
            Dim chatRoomUser As BELREDOR.OMDB.Model.om_chatroom_user = (From g In db.om_chatroom_user
                Where g.chatroom_id = chatRoomID And g.server_user_id = userID).FirstOrDefault()
            If chatRoomUser Is Nothing = False Then
                chatRoomUser.role = role
                db.SaveChanges()
            End If
        End Using
    End Function

    ''' <summary>
    ''' Sets the room's notification flag. A missing room is silently ignored, and exceptions are
    ''' caught here.
    ''' </summary>
    Function UpdateChatRoomNotification(ByVal chatRoomID As Integer, ByVal notification As Boolean) As Boolean
        Try
            Using db = New BELREDOR.OMDB.Entity.OMEntities(_connectionString)
                Dim chatRoom As BELREDOR.OMDB.Model.om_chatroom = (From g In db.om_chatroom
                Where g.chatroom_id = chatRoomID).FirstOrDefault()
                If chatRoom IsNot Nothing Then
                    chatRoom.chatroom_Notification = notification
                    db.SaveChanges()
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds the room by either its current key or its new key and updates the first match. When
    ''' neither key matches, nothing changes.
    ''' </summary>
    Function UpdateChatRoomNotificationByRoomKey(ByVal roomKey As String, ByVal notification As Boolean) As Boolean
        Using db = New BELREDOR.OMDB.Entity.OMEntities(_connectionString)
            Dim chatRoom As BELREDOR.OMDB.Model.om_chatroom = (From g In db.om_chatroom
                Where g.chatroom_key = roomKey OrElse g.chatroom_new_key = roomKey).FirstOrDefault()
            If chatRoom IsNot Nothing Then
                chatRoom.chatroom_Notification = notification
                db.SaveChanges()
            End If
        End Using
    End Function
#End Region

End Class
End Namespace
