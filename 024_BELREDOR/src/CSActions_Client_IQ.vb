' Answers a client's roster request by comparing the update dates the client sends with the
' server's dates held in shared fields, then sends either the whole contact list or only the
' entries changed since then. It follows that reply with a presence message (cmd 46) and a
' chat-room list message (cmd 44). AssignServerUpdatedDates loads the shared dates from the D1, D2
' and D3 settings, so it has to run before RosterUsers can compare against them. SendPresence
' sends the same kind of presence list after a bind, without a roster. Presence entries are
' caret-separated fields joined by '|'; chat rooms are pipe-separated fields joined by commas.
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.iq
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Pool
Imports BELREDOR.OMLS
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.Plugin
Imports System.Text
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.CALTANIA.ListType
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Web.Http.Filters
Imports System.Web.Http.SelfHost
Imports Newtonsoft.Json
Imports System.Net.Http.Headers
Imports BELREDOR.PluginService
Imports System.Security.Claims
Imports System.Media
Imports BELREDOR.ValvaTec.Setting
Imports BELREDOR.ValvaTec.Util

Partial Public Class CSActions

    ''' <summary>
    ''' Handles a roster IQ in three steps: it decides between a full and an incremental list,
    ''' replies with the IQ result carrying RosterItems and the server dates, then sends the
    ''' presence message. Except on manual refresh, it then sends the chat-room list. Any exception
    ''' is logged and swallowed, so the client gets no further messages for that request.
    ''' </summary>
    Public Shared Sub RosterUsers(arg As FavoriteUserArg)
        Try
            If CObj(arg.IQ.From) Is Nothing Then Exit Sub

            Dim jf As Jid = arg.IQ.From
            Dim _userID As Integer
            ' The user ID comes from the sender JID; a missing or non-positive ID ends the request
            ' with no reply.
            Integer.TryParse(UserID(jf.ToString()), _userID)
            If _userID <= 0 Then Exit Sub

            Dim curUser As User = Nothing
            Dim favoriteUsers As List(Of User) = Nothing
            ' Fills curUser and favoriteUsers through ByRef arguments; favoriteUsers is checked
            ' for Nothing before each later use.
            gLS.GetUserAndFavoriteUsers(_userID, curUser, favoriteUsers)
            ' A client that takes the user list as a file (usersasfile) is given every active user of its company; a partner
            ' server's account only where the user is shared with that partner.
            If arg.IQ.HasAttribute("usersasfile") AndAlso curUser IsNot Nothing Then favoriteUsers = gLS.GetUserListWithPhoto(curUser.CompanyID).Where(Function(u) u.UserID <> _userID AndAlso If(u.Active, True) AndAlso
                (If(u.RemoteServerID, 0) = 0 OrElse PluginAction.GetSyncUsers(RSActions.GetRSPluginID(), u.RemoteServerID.Value).Contains(_userID))).ToList()

            ' sid is copied onto the presence and chat-room messages this request sends.
            Dim sid As String = arg.IQ.GetAttribute("sid")

            Dim data As New StringBuilder()

            'item format: UserJID^STATUS#_PRIORITY^PersonalMessage^UserPhotoKey|
            Dim userupdateddate As String = arg.IQ.GetAttribute("userupdateddate")
            Dim groupUpdatedDateText As String = arg.IQ.GetAttribute("groupupdateddate")
            Dim refreshDateText As String = arg.IQ.GetAttribute("refreshdate")
            ' 1900-01-01 marks "no date": a date attribute that is absent or empty keeps it, and
            ' all three still at 1900 forces a full refresh.
            Dim usersDateTime As DateTime = New DateTime(1900, 1, 1)
            Dim groupsDateTime As DateTime = New DateTime(1900, 1, 1)
            Dim refreshDateTime As DateTime = New DateTime(1900, 1, 1)
            ' The server-side dates come from the shared fields set by AssignServerUpdatedDates,
            ' and they are the values the reply sends back.
            Dim usersUpdatedDate As DateTime = _serverUserUpdatedDate
            Dim groupUpdatedDate As DateTime = _serverGroupUpdatedDate
            Dim refreshDate As DateTime = _serverRefreshDate
            Dim isFullRefresh As Boolean
            Dim isUserUpdated As Boolean
            Dim isGroupUpdated As Boolean
            Dim isManualRefresh As Boolean = arg.IQ.HasAttribute("manualrefresh")
            Dim isMinify As Boolean = arg.IQ.HasAttribute("minify")
            Dim isSyncPersonalMessage As Boolean = arg.IQ.HasAttribute("syncpersonalmessage")
            Dim isDownloadOfflineFile As Boolean = arg.IQ.HasAttribute("downloadofflinefile")
            ' A single snapshot of the multi-user collection, searched per user by user ID and
            ' company ID to get online status and network ID.
            Dim allUser As MultiUser() = LSUserCollection.GetMultiUsers()
            Dim isDonotFileAutoDownload As Boolean
            Dim nextUserPosition As Integer
            If arg.IQ.HasAttribute("nofiledownload") Then
                ' nofiledownload is a bit value and is only passed on to the chat-room message.
                isDonotFileAutoDownload = Func.CBitToBoolean(arg.IQ.GetAttribute("nofiledownload"))
            End If
            If arg.IQ.HasAttribute("userscount") Then
                ' userscount is the number of users the client reports holding; a mismatch with
                ' the server's list forces a full refresh below.
                Integer.TryParse(arg.IQ.GetAttribute("userscount"), nextUserPosition)
            End If

            'Manual refresh
            Dim manualrefresh As Short
            If isManualRefresh Then
                Short.TryParse(arg.IQ.GetAttribute("manualrefresh"), manualrefresh)
                ' Mode 2 forces a full refresh, yet no entries get added and the IQ result is
                ' withheld, so only the presence message reaches the client. Mode 3 skips the
                ' roster and sends just the chat-room list. Any other value is handled as an
                ' ordinary request, except that the chat-room list at the end is skipped.
                If manualrefresh = 2 Then
                    isFullRefresh = True
                ElseIf manualrefresh = 3 Then
                    'Send request to get chatrooms
                    SendChatroomRequest(arg.User, curUser.CompanyID, _userID, jf, sid, curUser, "", False, isDonotFileAutoDownload)
                    Exit Sub
                End If
            End If


            'In case client hasn't any datetime in memory
            If Not arg.IQ.HasAttribute("userupdateddate") AndAlso Not arg.IQ.HasAttribute("groupupdateddate") AndAlso Not arg.IQ.HasAttribute("refreshdate") Then
                ' The client sent none of the three dates, so there is nothing to compare against.
                isFullRefresh = True
            Else
                If Not String.IsNullOrEmpty(userupdateddate) Then usersDateTime = FromStandardDateString(userupdateddate)
                If Not String.IsNullOrEmpty(groupUpdatedDateText) Then groupsDateTime = FromStandardDateString(groupUpdatedDateText)
                If Not String.IsNullOrEmpty(refreshDateText) Then
                    refreshDateTime = FromStandardDateString(refreshDateText)
                End If

                If usersDateTime.Year = 1900 AndAlso groupsDateTime.Year = 1900 AndAlso refreshDateTime.Year = 1900 Then
                    'qua ngay 1/1/1900, ko xai nua
                    isFullRefresh = True
                ElseIf DateTime.Compare(refreshDate, refreshDateTime) <> 0 Then
                    ' Any difference in the refresh date, earlier or later, forces a full list
                    ' whatever the other two dates say.
                    isFullRefresh = True
                Else
                    If DateTime.Compare(usersUpdatedDate, usersDateTime) <> 0 Then
                        ' A changed user date turns on per-user filtering by record and photo
                        ' dates below.
                        isUserUpdated = True
                    End If
                    If DateTime.Compare(groupUpdatedDate, groupsDateTime) <> 0 Then
                        isGroupUpdated = True
                        ' If the requesting user's own group changed after the client's group
                        ' date, the whole list is resent instead of only the users whose groups
                        ' changed.
                        If favoriteUsers IsNot Nothing AndAlso curUser.GroupUpdatedDate > groupsDateTime Then isFullRefresh = True
                    End If

                    'serverDateTime < currentDateTime
                    If usersDateTime > usersUpdatedDate OrElse groupsDateTime > groupUpdatedDate Then
                        ' A client date later than the server's cannot be matched incrementally;
                        ' for example, a client user date one hour after the server's leads to a
                        ' full list rather than an empty incremental one.
                        isFullRefresh = True
                    End If
                End If

                ' For example, userscount=10 with 12 users on the server forces a full refresh;
                ' when userscount is absent or 0, this check is skipped.
                If nextUserPosition > 0 AndAlso Not isFullRefresh Then
                    If favoriteUsers IsNot Nothing AndAlso nextUserPosition <> favoriteUsers.Count Then
                        isFullRefresh = True
                    End If
                End If
            End If

            ' Replaces the request's query with an empty Roster that collects the RosterItems; the
            ' same IQ object is later turned into the result.
            arg.IQ.Query = New BELREDOR.Packet.protocol.iq.Roster()
            Dim syncPersonalMessageDataTempl As String = ""
            If favoriteUsers IsNot Nothing Then
                If isSyncPersonalMessage Then
                    ' With syncpersonalmessage, a single space follows the personal message of
                    ' each entry that also gets a RosterItem.
                    syncPersonalMessageDataTempl = " "
                End If

                For i As Short = 0 To favoriteUsers.Count - 1 Step 1
                    Dim _user As User = favoriteUsers(i)
                    Dim olUser = allUser.Where(Function(u) u.User_Id = _user.UserID AndAlso u.C_Id = _user.CompanyID).FirstOrDefault

                    ' _add decides whether the user gets a RosterItem; a presence entry is written
                    ' for every user not counted as offline, whatever _add is.
                    Dim _add As Boolean = False
                    If Not isFullRefresh Then
                        If isUserUpdated Then
                            ' Incremental case: a user is included if the user record or its photo
                            ' changed after the client's user date.
                            If (_user.UpdatedDate > usersDateTime OrElse _user.UserPhoto IsNot Nothing AndAlso _user.UserPhoto.UpdatedDate > usersDateTime) Then _add = True
                        End If

                        If Not _add AndAlso isGroupUpdated Then
                            ' Otherwise the user is included if their group changed after the
                            ' client's group date.
                            If _user.GroupUpdatedDate > groupsDateTime Then
                                _add = True
                            End If
                        End If
                    Else
                        ' A full refresh includes everyone, except manual mode 2, which sends
                        ' presence only.
                        If manualrefresh <> 2 Then
                            _add = True
                        End If
                    End If

                    ' The JID node is the UserKey when present, otherwise the numeric UserID, in
                    ' domain om; this one JID keys both the RosterItem and the presence entry.
                    Dim olJID As Jid = CreateJID(CStr(IIf(String.IsNullOrEmpty(_user.UserKey), _user.UserID, _user.UserKey)), "om")

                    Dim item As BELREDOR.Packet.protocol.iq.RosterItem
                    If _add Then
                        item = New BELREDOR.Packet.protocol.iq.RosterItem()
                        item.Name = _user.DisplayName
                        item.Subscription = SubscriptionType.both
                        item.Jid = olJID
                        If _user.UserPhoto IsNot Nothing Then
                            item.SetAttribute("pk", _user.UserPhoto.PhotoKey)
                        End If
                        If _user.IsHidden Then
                            item.SetAttribute("hd", "1") 'mark as hidden user
                        End If
                        item.AddGroup(_user.GroupName)
                        arg.IQ.Query.AddChild(item)
                    End If
                    ' A user counts as offline only when the online check says so and there is no
                    ' valid push registration. Such users get no presence entry, and their
                    ' personal message goes on the RosterItem as pmsg instead, but only when a
                    ' RosterItem was created.
                    If gOnlineUser.IsOfflineUser(olUser, _user) AndAlso (_user.PushNotifications Is Nothing OrElse Not IsValidRegisterKey(_user.UserID, _user.PushNotifications)) Then 'offline
                        If _add AndAlso Not String.IsNullOrEmpty(_user.PersonalMessage) Then
                            item.SetAttribute("pmsg", _user.PersonalMessage)
                        End If
                        Continue For
                    End If
                    'Update status
                    data.AppendFormat("{0}{1}", olJID.ToString(), "^")
                    ' Entry fields are JID^status^message^photoKey, plus ^networkId^terminalBit
                    ' when IP ranges are enabled, and the entry ends with '|'.
                    Dim stt As String = gOnlineUser.GetOnlineUserStatus(olUser, _user) 'online status
                    If Not String.IsNullOrEmpty(stt) Then
                        data.Append(stt)
                    End If
                    data.Append("^")

                    ' Without sync, every entry carries the message. With sync, only users who got
                    ' a RosterItem carry it, with the trailing space.
                    If Not isSyncPersonalMessage OrElse (isSyncPersonalMessage AndAlso _add) Then
                        data.AppendFormat("{0}{1}{2}", PresenceReplaceData(_user.PersonalMessage), syncPersonalMessageDataTempl, "^")
                    Else 'just add empty personalmessage to keep correct structure
                        data.Append("^") 'personalmessage
                    End If

                    If _user.UserPhoto IsNot Nothing Then data.Append(_user.UserPhoto.PhotoKey)

                    ' The network ID and terminal-client flag are appended only when IP ranges are
                    ' enabled, so an entry has four fields or six depending on this setting.
                    If gIsEnabledIPRange Then 'add IP range
                        Dim isTerminalClient = False
                        Dim networkId = gOnlineUser.GetNetworkId(olUser, _user, isTerminalClient)
                        data.Append("^").Append(networkId)
                        data.Append("^").Append(Func.CBit(isTerminalClient))
                    End If

                    data.Append("|")
                Next
            End If
            ' The reply returns the server's dates in UTC under the same attribute names that were
            ' read from the request, plus a bit telling whether the list is full.
            arg.IQ.SetAttribute("fullrefresh", Func.CBit(isFullRefresh))
            arg.IQ.SetAttribute("userupdateddate", ToStandardDateString(usersUpdatedDate.ToUniversalTime))
            arg.IQ.SetAttribute("groupupdateddate", ToStandardDateString(groupUpdatedDate.ToUniversalTime))
            arg.IQ.SetAttribute("refreshdate", ToStandardDateString(refreshDate.ToUniversalTime))
            If isManualRefresh Then arg.IQ.SetAttribute("manualrefresh", manualrefresh)

            If manualrefresh <> 2 Then
                ' Mode 2 withholds the IQ result; the presence message below is still sent.
                arg.User.Send(CType(arg.IQ, client.IQ).ToResult())
            End If

            ' The presence message uses mt 5 and cmd 46 and is addressed to the requester's JID.
            Dim _msg As New client.Message()
            _msg.Type = client.MessageType.iq
            _msg.To = jf
            _msg.SetAttribute("mt", 5)
            _msg.SetAttribute("cmd", 46)
            _msg.SetAttribute("sid", sid)
            If isMinify Then _msg.SetAttribute("minify", "1")
            If isSyncPersonalMessage Then _msg.SetAttribute("syncpersonalmessage", "1")

            'Update status
            data.AppendFormat("{0}{1}", jf, "^")
            ' The requester's own entry goes last with no trailing '|'. It is built like the
            ' others but always carries the personal message and never the sync space.
            Dim cUser = allUser.Where(Function(u) u.User_Id = curUser.UserID AndAlso u.C_Id = curUser.CompanyID).FirstOrDefault
            Dim cstt As String = gOnlineUser.GetOnlineUserStatus(cUser, curUser) 'online status
            If Not String.IsNullOrEmpty(cstt) Then
                data.Append(cstt)
            End If
            data.Append("^")

            data.AppendFormat("{0}{1}", PresenceReplaceData(curUser.PersonalMessage), "^")

            If curUser.UserPhoto IsNot Nothing Then data.Append(curUser.UserPhoto.PhotoKey)

            If gIsEnabledIPRange Then 'add IP range
                Dim isTerminalClient = False
                Dim networkId = gOnlineUser.GetNetworkId(cUser, curUser, isTerminalClient)
                data.Append("^").Append(networkId)
                data.Append("^").Append(Func.CBit(isTerminalClient))
            End If

            _msg.Body = data.ToString()
            arg.User.Send(_msg)

            'Load chat room (conference)
            If isManualRefresh Then
                Exit Sub
            End If
            ' The chat-room list follows the presence message, and only this path passes
            ' downloadofflinefile on.
            SendChatroomRequest(arg.User, curUser.CompanyID, _userID, jf, sid, curUser, "", isDownloadOfflineFile, isDonotFileAutoDownload)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in FavoriteUsers: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send chatroom to client
    ''' </summary>
    Private Shared Sub SendChatroomRequest(ByVal user As BELREDOR.OMUser.User, ByVal msg As client.Message)
        ' Entry point for a chat-room request sent as a message. It reads sid, cid, noofflinefile
        ' and nofiledownload and delegates to the other overload. A cid that is absent or not a
        ' number becomes company 0.
        Try
            If CObj(msg.From) Is Nothing Then Exit Sub

            Dim jf As Jid = msg.From
            Dim _userID As Integer

            Dim sid As String = msg.GetAttribute("sid")
            Dim _noOfflineFile As Boolean = msg.HasAttribute("noofflinefile")
            Dim companyId As Long
            Dim isDonotFileAutoDownload As Boolean
            Long.TryParse(msg.GetAttribute("cid"), companyId)

            Integer.TryParse(UserID(jf.ToString()), _userID)
            If _userID <= 0 Then Exit Sub

            If (msg.HasAttribute("nofiledownload")) Then
                isDonotFileAutoDownload = Func.CBitToBoolean(msg.GetAttribute("nofiledownload"))
            End If

            ' No curUser is passed, so the other overload loads the user by ID.
            SendChatroomRequest(user, companyId, _userID, jf, sid, isDonotFileAutoDownload:=isDonotFileAutoDownload, isNoOfflineFile:=_noOfflineFile)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send chatroom to client
    ''' </summary>
    Private Shared Sub SendChatroomRequest(ByVal user As BELREDOR.OMUser.User, ByVal companyID As Long, ByVal userID As Integer, ByVal userJID As Jid, ByVal sid As String, Optional ByVal curUser As User = Nothing, Optional ByVal activeDevice As String = "", Optional ByVal isDownloadOfflineFile As Boolean = False, Optional ByVal isDonotFileAutoDownload As Boolean = False, Optional ByVal isNoOfflineFile As Boolean = False)
        ' Builds and sends the cmd 44 chat-room list, then sends chat-room presence through
        ' SendOnlineUserToAll. If loading or formatting the rooms fails, the error is logged by
        ' the inner handler and the message still goes out, without a body.
        Try
            ' Callers that already hold the user record skip this lookup.
            If curUser Is Nothing Then curUser = gLS.GetUser(userID)
            Dim msg As client.Message = New client.Message()
            msg.Type = client.MessageType.iq
            msg.SetAttribute("mt", 5)
            msg.To = userJID

            msg.SetAttribute("cmd", 44)
            msg.SetAttribute("sid", sid)
            msg.SetAttribute("cid", companyID)
            If isDownloadOfflineFile Then msg.SetAttribute("downloadofflinefile", 1)
            If isDonotFileAutoDownload Then msg.SetAttribute("nofiledownload", 1)
            If isNoOfflineFile Then msg.SetAttribute("noofflinefile", 1)

            Dim lastSeenDate As String
            Try
                Dim chatrooms = gLS.GetChatRoomsByUserID(userID)
                If chatrooms IsNot Nothing AndAlso chatrooms.Count > 0 Then
                    Dim data As New StringBuilder()
                    For Each room In chatrooms
                        Dim updatedDate As DateTime = CType(room.UpdatedDate, DateTime)
                        ' lastSeenDate is reset for each room, so a room without LastSeenDate gets
                        ' an empty fourth field rather than the previous room's value.
                        lastSeenDate = String.Empty
                        If room.LastSeenDate.HasValue Then
                            lastSeenDate = BELREDOR.Packet.util.Time.ISO_8601Date(CType(room.LastSeenDate, DateTime))
                        End If
                        'item format: RoomKey|UpdatedDate|PhotoKey|LastSeenDate,
                        data.AppendFormat("{0}|{1}|{2}|{3},", room.RoomKey, BELREDOR.Packet.util.Time.ISO_8601Date(updatedDate), room.PhotoKey, lastSeenDate)
                    Next
                    If data.Length > 0 Then
                        ' Drops the trailing comma; for example, two rooms give
                        ' "A|d1|p1|s1,B|d2|p2|", where the second room has no last-seen date.
                        data.Remove(data.Length - 1, 1)
                        ' The body stays unset when the user has no rooms.
                        msg.Body = data.ToString()
                    End If
                End If
            Catch ex As Exception
                BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendChatroomRequest: ", ex)
            End Try

            ' The room list is sent before the chat-room presence, whether or not the room lookup
            ' succeeded.
            user.Send(msg)

            'send chatroom presence for chatroom
            SendOnlineUserToAll(user, userJID, curUser, "", False, "", True)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("SendChatroomRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the update dates for gCOMPANYID from settings D1 (users), D2 (groups) and D3 (refresh)
    ''' into the shared fields that RosterUsers compares against. A missing setting, a Nothing
    ''' result or a failed lookup leaves the corresponding field as it was.
    ''' </summary>
    Public Shared Sub AssignServerUpdatedDates()
        Try
            If gTrace Then TraceLog.Write("AssignServerUpdatedDates")
            ' A single lookup fetches all three settings, and each one is then picked out by its
            ' Type.
            Dim settingDates = gLS.GetSettings(gCOMPANYID, New String() {"D1", "D2", "D3"})
            If settingDates Is Nothing Then Exit Sub
            Dim setting = settingDates.Where(Function(s) s.Type = "D1").FirstOrDefault()
            If CObj(setting) IsNot Nothing Then
                _serverUserUpdatedDate = FromStandardDateString(setting.Value)
            End If
            setting = settingDates.Where(Function(s) s.Type = "D2").FirstOrDefault()
            If CObj(setting) IsNot Nothing Then
                _serverGroupUpdatedDate = FromStandardDateString(setting.Value)
            End If
            setting = settingDates.Where(Function(s) s.Type = "D3").FirstOrDefault()
            If CObj(setting) IsNot Nothing Then
                _serverRefreshDate = FromStandardDateString(setting.Value)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same lookup for one company and writes through ByRef arguments. The caller's
    ''' variables stay unchanged for any setting that is missing, or for all of them if the lookup
    ''' returns Nothing or fails.
    ''' </summary>
    Private Shared Sub AssignServerUpdatedDates(ByVal companyId As Long, ByRef serverUserUpdatedDate As DateTime, ByRef serverGroupUpdatedDate As DateTime, ByRef serverRefreshDate As DateTime)
        Try
            Dim settingDates = gLS.GetSettings(companyId, New String() {"D1", "D2", "D3"})
            If settingDates Is Nothing Then Exit Sub
            Dim setting = settingDates.Where(Function(s) s.Type = "D1").FirstOrDefault()
            If CObj(setting) IsNot Nothing Then
                serverUserUpdatedDate = FromStandardDateString(setting.Value)
            End If
            setting = settingDates.Where(Function(s) s.Type = "D2").FirstOrDefault()
            If CObj(setting) IsNot Nothing Then
                serverGroupUpdatedDate = FromStandardDateString(setting.Value)
            End If
            setting = settingDates.Where(Function(s) s.Type = "D3").FirstOrDefault()
            If CObj(setting) IsNot Nothing Then
                serverRefreshDate = FromStandardDateString(setting.Value)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After a bind, sends the online favorites' presence and the user's own entry as a cmd 46
    ''' message with the bind IQ's sid, then broadcasts the user's presence. Unlike RosterUsers, it
    ''' sends no roster, ignores the usersasfile list and the sync space, and writes four fields per
    ''' entry even with IP ranges enabled.
    ''' </summary>
    Public Shared Sub SendPresence(ByVal aServer As ApplicationServer, ByVal from As BELREDOR.Packet.Jid, ByVal curUser As User, ByVal e As BELREDOR.Packet.protocol.iq.BindIq)
        Try


            Dim jf As Jid = from
            Dim _userID As Long
            Integer.TryParse(UserID(jf.ToString()), _userID)
            ' As in RosterUsers, a missing or non-positive user ID from the JID ends the call
            ' silently.
            If _userID <= 0 Then Exit Sub

            ' The current user is supplied by the caller, so only the favorites are looked up
            ' here.
            Dim favoriteUsers As List(Of User) = gLS.GetFavoriteUsers(_userID)
            Dim sid As String = e.GetAttribute("sid")

            Dim data As New StringBuilder()

            'item format: UserJID^STATUS#_PRIORITY^PersonalMessage^UserPhotoKey|

            Dim allUser As MultiUser() = LSUserCollection.GetMultiUsers()
            If favoriteUsers IsNot Nothing Then
                For i As Short = 0 To favoriteUsers.Count - 1 Step 1
                    Dim _user As User = favoriteUsers(i)
                    Dim olUser = allUser.Where(Function(u) u.User_Id = _user.UserID AndAlso u.C_Id = _user.CompanyID).FirstOrDefault
                    ' Uses the same offline rule as RosterUsers: the user must be offline and have
                    ' no valid push registration.
                    If gOnlineUser.IsOfflineUser(olUser, _user) AndAlso (_user.PushNotifications Is Nothing OrElse Not IsValidRegisterKey(_user.UserID, _user.PushNotifications)) Then 'offline
                        Continue For
                    End If
                    data.AppendFormat("{0}{1}", CreateJID(CStr(IIf(String.IsNullOrEmpty(_user.UserKey), _user.UserID, _user.UserKey)), "om").ToString(), "^")
                    Dim stt As String = gOnlineUser.GetOnlineUserStatus(olUser, _user) 'online status
                    If Not String.IsNullOrEmpty(stt) Then
                        data.Append(stt)
                    End If
                    data.Append("^")
                    data.AppendFormat("{0}{1}", PresenceReplaceData(_user.PersonalMessage), "^")
                    If _user.UserPhoto IsNot Nothing Then data.Append(_user.UserPhoto.PhotoKey)

                    data.Append("|")
                Next
            End If
            'Update status
            data.AppendFormat("{0}{1}", jf, "^")
            Dim cUser = allUser.Where(Function(u) u.User_Id = curUser.UserID AndAlso u.C_Id = curUser.CompanyID).FirstOrDefault
            Dim cstt As String = gOnlineUser.GetOnlineUserStatus(cUser, curUser) 'online status
            If Not String.IsNullOrEmpty(cstt) Then
                data.Append(cstt)
            End If
            data.Append("^")

            data.AppendFormat("{0}{1}", PresenceReplaceData(curUser.PersonalMessage), "^")

            If curUser.UserPhoto IsNot Nothing Then data.Append(curUser.UserPhoto.PhotoKey)


            Dim _msg As New client.Message()
            _msg.Type = client.MessageType.iq
            _msg.To = jf
            _msg.SetAttribute("mt", 5)
            _msg.SetAttribute("cmd", 46)
            _msg.SetAttribute("sid", sid)

            _msg.Body = data.ToString()
            ' The message goes out through the application server rather than through a client
            ' connection.
            aServer.Send(_msg)

            ' The broadcast follows the direct message, and its last argument is False here where
            ' the chat-room path passes True.
            SendOnlineUserToAll(aServer, jf, curUser, "", False, "", False)

        Catch ex As Exception
            ' Errors are logged under the same label as RosterUsers, so log entries from the two
            ' methods look the same.
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in FavoriteUsers: ", ex)
        End Try
    End Sub

End Class
