Imports BELREDOR.CALTANIA.Helpers

Namespace BELREDOR.CALTANIA
''' <summary>
''' Chat rooms (om_chat_room, om_chat_room_user), written from the server's callers (024).
''' </summary>
Partial Public Class LSDb

    Private Shared Function ToChatRoom(r As Model.om_chat_room) As ChatRoom
        Return New ChatRoom With {.ChatRoomID = r.chat_room_id, .CompanyID = r.company_id, .RoomName = r.room_name, .RoomKey = r.room_key,
            .UpdatedDate = r.updated_date, .LeaveRoom = r.leave_room, .AdminOnlyChat = r.admin_only_chat, .PhotoKey = r.photo_key, .PinMessage = r.pin_message}
    End Function

    ''' <summary>
    ''' The active users of the rooms, with the room's key and name and the user's names and status.
    ''' </summary>
    Private Shared Function ReadChatRoomUsers(db As Entity.ServerDbContext, roomIDs As Long()) As List(Of ChatRoomUser)
        Return (From ru In db.om_chat_room_user Join r In db.om_chat_room On ru.chat_room_id Equals r.chat_room_id
                Group Join u In db.om_user_master On ru.user_id Equals u.user_id Into us = Group
                From u In us.DefaultIfEmpty()
                Where roomIDs.Contains(r.chat_room_id) AndAlso If(ru.is_active, True)
                Select New ChatRoomUser With {.ChatRoomUserID = ru.chat_room_user_id, .ChatRoomID = ru.chat_room_id, .UserID = ru.user_id,
                    .UserKey = ru.user_key, .Role = ru.role, .IsActive = ru.is_active, .IsNotify = ru.is_notify, .LastSeenDate = ru.last_seen_date,
                    .RoomKey = r.room_key, .RoomName = r.room_name, .UserDisplayName = u.display_name, .UserLoginName = u.login_name, .UserStatus = u.status}).ToList()
    End Function

    ''' <summary>
    ''' The rooms that match, each with its active users.
    ''' </summary>
    Private Function GetChatRooms(match As Linq.Expressions.Expression(Of Func(Of Model.om_chat_room, Boolean))) As ChatRoom()
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rooms = db.om_chat_room.Where(match).ToList().Select(AddressOf ToChatRoom).ToArray()
            Dim users = ReadChatRoomUsers(db, rooms.Select(Function(r) r.ChatRoomID).ToArray())
            For Each room In rooms
                Dim id = room.ChatRoomID
                room.ChatRoomUserList = users.Where(Function(u) u.ChatRoomID.GetValueOrDefault() = id).ToList()
                room.Members = room.ChatRoomUserList.Select(Function(u) u.UserID.GetValueOrDefault()).ToArray()
            Next
            Return rooms
        End Using
    End Function

    Public Function GetChatRoomByRoomKey(roomKey As String) As ChatRoom
        Return GetChatRooms(Function(r) r.room_key = roomKey).FirstOrDefault()
    End Function

    Public Function GetChatRoomByRoomID(chatRoomID As Long) As ChatRoom
        Return GetChatRooms(Function(r) r.chat_room_id = chatRoomID).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The room of this name (without case).
    ''' </summary>
    Public Function GetChatRoom(roomName As String) As ChatRoom
        Dim name = roomName.ToLower()
        Return GetChatRooms(Function(r) r.room_name.ToLower() = name).FirstOrDefault()
    End Function

    Public Function GetChatRoom(companyID As Long, roomName As String) As ChatRoom
        Dim name = roomName.ToLower()
        Return GetChatRooms(Function(r) r.company_id = companyID AndAlso r.room_name.ToLower() = name).FirstOrDefault()
    End Function

    Public Function GetChatRoomList(companyID As Long) As ChatRoom()
        Return GetChatRooms(Function(r) r.company_id = companyID)
    End Function

    Public Function GetChatRoomList(companyID As Long, roomKeys As String()) As ChatRoom()
        Return GetChatRooms(Function(r) r.company_id = companyID AndAlso roomKeys.Contains(r.room_key))
    End Function

    ''' <summary>
    ''' One page of the company's rooms, sorted by a ChatRoom property.
    ''' </summary>
    Public Function GetChatRoomList(companyID As Long, pageIndex As Integer, pageSize As Integer, sortName As String, sortOrder As String, ByRef total As Integer) As ChatRoom()
        Dim rooms = GetChatRoomList(companyID)
        total = rooms.Length
        Return rooms.AsQueryable().OrderBy(sortName, sortOrder = "asc").Skip((pageIndex - 1) * pageSize).Take(pageSize).ToArray()
    End Function

    Public Function GetChatRoomLimitedFieldsListWithUsers(companyID As Long) As ChatRoom()
        Return GetChatRoomList(companyID)
    End Function

    ''' <summary>
    ''' The rooms the user is an active member of, with the user's last-seen date.
    ''' </summary>
    Public Function GetChatRoomsByUserID(userID As Long) As List(Of ChatRoom)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From ru In db.om_chat_room_user Join r In db.om_chat_room On ru.chat_room_id Equals r.chat_room_id
                    Where ru.user_id = userID AndAlso If(ru.is_active, True) Select r, ru.last_seen_date).ToList().
                    Select(Function(x)
                               Dim room = ToChatRoom(x.r)
                               room.LastSeenDate = x.last_seen_date
                               Return room
                           End Function).ToList()
        End Using
    End Function

    Public Function GetChatRoomKeysByName(roomNames As String()) As String()
        Dim names = roomNames.Select(Function(n) n.ToLower()).ToArray()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From r In db.om_chat_room Where names.Contains(r.room_name.ToLower()) Select r.room_key).ToArray()
        End Using
    End Function

    Public Function GetChatRoomsLastUpdateDate() As Date
        Using db As New Entity.ServerDbContext(_connectionString)
            Return If(db.om_chat_room.Max(Function(r) r.updated_date), New Date(1900, 1, 1))
        End Using
    End Function

    ''' <summary>
    ''' True when another room (another key) already has this name.
    ''' </summary>
    Public Function CheckChatRoom(roomKey As String, roomName As String) As Boolean
        Dim name = roomName.ToLower()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_chat_room.Any(Function(r) r.room_key <> roomKey AndAlso r.room_name.ToLower() = name)
        End Using
    End Function

    ''' <summary>
    ''' Saves the room under its id, else its key, else as a new room; returns it as stored.
    ''' </summary>
    Public Function AddChatRoom(room As ChatRoom) As ChatRoom
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim id = room.ChatRoomID, key = room.RoomKey
            Dim row = If(db.om_chat_room.FirstOrDefault(Function(r) r.chat_room_id = id AndAlso id > 0), db.om_chat_room.FirstOrDefault(Function(r) r.room_key = key))
            If row Is Nothing Then
                row = New Model.om_chat_room With {.photo_key = String.Empty}
                db.AddToom_chat_room(row)
            End If
            row.company_id = room.CompanyID
            row.room_name = room.RoomName
            row.room_key = room.RoomKey
            row.updated_date = room.UpdatedDate
            row.leave_room = room.LeaveRoom
            row.admin_only_chat = room.AdminOnlyChat
            db.SaveChanges()
            Return ToChatRoom(row)
        End Using
    End Function

    ''' <summary>
    ''' Makes the room's users those of the list "userID|userKey|role[|notify];..." (notify 1/0):
    ''' others are removed, the listed ones added or updated.
    ''' </summary>
    Public Sub AddChatRoomUser(chatRoomID As Long, users As String)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = db.om_chat_room_user.Where(Function(ru) ru.chat_room_id = chatRoomID).ToList()
            Dim listed As New List(Of Long)
            For Each entry In users.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim f = entry.Split("|"c)
                Dim userID = CLng(f(0))
                listed.Add(userID)
                Dim row = rows.FirstOrDefault(Function(ru) ru.user_id.GetValueOrDefault() = userID)
                If row Is Nothing Then
                    row = New Model.om_chat_room_user With {.chat_room_id = chatRoomID, .user_id = userID, .is_notify = True}
                    db.AddToom_chat_room_user(row)
                End If
                row.user_key = f(1)
                row.role = f(2)
                row.is_active = True
                If f.Length > 3 Then row.is_notify = (f(3) = "1")
            Next
            For Each row In rows.Where(Function(ru) Not listed.Contains(ru.user_id.GetValueOrDefault()))
                db.om_chat_room_user.Remove(row)
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetChatRoomUser(roomKey As String) As List(Of ChatRoomUser)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return ReadChatRoomUsers(db, db.om_chat_room.Where(Function(r) r.room_key = roomKey).Select(Function(r) r.chat_room_id).ToArray())
        End Using
    End Function

    Public Function GetChatRoomUserWithDisplayname(roomKey As String) As List(Of ChatRoomUser)
        Return GetChatRoomUser(roomKey)
    End Function

    Public Function GetChatRoomUserWithStatus(roomKey As String) As List(Of ChatRoomUser)
        Return GetChatRoomUser(roomKey)
    End Function

    ''' <summary>
    ''' The ids of the active users of these rooms.
    ''' </summary>
    Public Function GetChatRoomUsers(roomKeys As String()) As Long()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From ru In db.om_chat_room_user Join r In db.om_chat_room On ru.chat_room_id Equals r.chat_room_id
                    Where roomKeys.Contains(r.room_key) AndAlso If(ru.is_active, True) Select ru.user_id.Value).Distinct().ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The user's room memberships with notification turned off.
    ''' </summary>
    Public Function GetChatRoomUserByNotification(userID As Long) As List(Of ChatRoomUser)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim roomIDs = db.om_chat_room_user.Where(Function(ru) ru.user_id = userID AndAlso Not If(ru.is_notify, True)).Select(Function(ru) ru.chat_room_id.Value).ToArray()
            Return ReadChatRoomUsers(db, roomIDs).Where(Function(ru) ru.UserID.GetValueOrDefault() = userID).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Records that the user has seen the room up to lastSeen, and gives the users who have seen it
    ''' up to then.
    ''' </summary>
    Public Function GetChatRoomLastSeenUsers(roomKey As String, lastSeen As Date, userID As Long) As List(Of Long?)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = (From ru In db.om_chat_room_user Join r In db.om_chat_room On ru.chat_room_id Equals r.chat_room_id
                        Where r.room_key = roomKey AndAlso If(ru.is_active, True) Select ru).ToList()
            For Each row In rows.Where(Function(ru) ru.user_id.GetValueOrDefault() = userID AndAlso If(ru.last_seen_date, Date.MinValue) < lastSeen)
                row.last_seen_date = lastSeen
            Next
            db.SaveChanges()
            Return rows.Where(Function(ru) If(ru.last_seen_date, Date.MinValue) >= lastSeen).Select(Function(ru) ru.user_id).ToList()
        End Using
    End Function

    Public Sub UpdateLastSeenDateInRoom(roomKey As String, userID As Long, lastSeen As Date)
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each ru In (From x In db.om_chat_room_user Join r In db.om_chat_room On x.chat_room_id Equals r.chat_room_id
                            Where r.room_key = roomKey AndAlso x.user_id = userID Select x).ToList()
                ru.last_seen_date = lastSeen
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Function DeleteChatRoomUser(roomKey As String, userID As Long) As Boolean
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = (From ru In db.om_chat_room_user Join r In db.om_chat_room On ru.chat_room_id Equals r.chat_room_id
                        Where r.room_key = roomKey AndAlso ru.user_id = userID Select ru).ToList()
            db.om_chat_room_user.RemoveRange(rows)
            Return db.SaveChanges() > 0
        End Using
    End Function

    Public Sub DeleteChatRoomByChatRoomID(chatRoomID As Long, companyID As Long)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim room = db.om_chat_room.FirstOrDefault(Function(r) r.chat_room_id = chatRoomID AndAlso r.company_id = companyID)
            If room Is Nothing Then Return
            db.om_chat_room_user.RemoveRange(db.om_chat_room_user.Where(Function(ru) ru.chat_room_id = chatRoomID))
            db.om_chat_room.Remove(room)
            db.SaveChanges()
        End Using
    End Sub

    Private Sub UpdateChatRooms(roomKeys As String(), change As Action(Of Model.om_chat_room))
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each r In db.om_chat_room.Where(Function(x) roomKeys.Contains(x.room_key)).ToList()
                change(r)
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetChatRoomPhotoKey(roomKey As String) As String
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_chat_room.Where(Function(r) r.room_key = roomKey).Select(Function(r) r.photo_key).FirstOrDefault()
        End Using
    End Function

    Public Sub UpdateChatRoomPhotoKey(roomKey As String, photoKey As String)
        UpdateChatRooms({roomKey}, Sub(r) r.photo_key = photoKey)
    End Sub

    Public Sub ClearChatRoomPhotoKey(roomKeys As String())
        UpdateChatRooms(roomKeys, Sub(r) r.photo_key = String.Empty)
    End Sub

    Public Sub UpdateChatRoomPinMessage(roomKey As String, pinMessage As String)
        UpdateChatRooms({roomKey}, Sub(r) r.pin_message = pinMessage)
    End Sub

    Public Sub UpdateChatRoomUserNotify(roomKey As String, userID As Long, notify As Boolean)
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each ru In (From x In db.om_chat_room_user Join r In db.om_chat_room On x.chat_room_id Equals r.chat_room_id
                            Where r.room_key = roomKey AndAlso x.user_id = userID Select x).ToList()
                ru.is_notify = notify
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' A room as the REST API lists it: id, name, key and its users (login name and role).
    ''' </summary>
    Private Shared Function ToExportChatRoom(r As ChatRoom) As Object
        Return New With {.id = r.ChatRoomID, .name = r.RoomName, .key = r.RoomKey,
            .users = r.ChatRoomUserList.Select(Function(u) New With {.login_name = u.UserLoginName, .role = u.Role}).ToArray()}
    End Function

    Public Function GetExportChatRoom(companyID As Long, roomName As String) As Object
        Dim room = GetChatRoom(companyID, roomName)
        Return If(room Is Nothing, Nothing, ToExportChatRoom(room))
    End Function

    Public Function GetExportChatRoomList(companyID As Long) As Object()
        Return GetChatRoomList(companyID).Select(AddressOf ToExportChatRoom).ToArray()
    End Function

End Class
End Namespace
