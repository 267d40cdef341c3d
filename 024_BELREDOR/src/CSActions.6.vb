Imports System.Text
Imports Newtonsoft.Json
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.OMLS
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMUser
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.iq
Imports BELREDOR.Plugin
Imports BELREDOR.PluginService
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports BELREDOR.IOSPushNotification
Imports BELREDOR.Packet.protocol.push
Imports BELREDOR.OMLS.OMLSEnum
Imports System.Data.Common


Partial Public Class CSActions

#Region "Plugin"

    Public Shared Sub SendPluginDetails(aServer As ApplicationServer, msg As BELREDOR.Packet.protocol.client.Message)
        Try

            Dim pluginListName As String = msg.Body
            Dim requesterUserId As Long
            Dim requesterGroupId As Long

            '>Added to send Latest Plugin List to user > 
            Dim pluginList As New PluginList()
            Dim sProcessDate As DTO.Settings = gLS.GetSettingsByBigType(gCOMPANYID, "PluginProcessDate")
            Dim processDate As String = String.Empty
            Dim pluginDate As String = msg.GetAttribute("syncdate")
            Dim IsAlreadySynced As Boolean

            If sProcessDate IsNot Nothing Then
                processDate = sProcessDate.Value

                ' The client counts as synced only when it sent a "syncdate" that equals the
                ' stored process date exactly as a string; when the setting is missing,
                ' processDate stays empty and no client is ever treated as synced.
                If (Not String.IsNullOrEmpty(pluginDate) AndAlso processDate = pluginDate) Then
                    IsAlreadySynced = True
                End If

            End If

            ' A new plug-in process date (a plug-in set up, enabled or disabled beside the server): its list is loaded again.
            If processDate <> If(MainListener.PluginProcessDate, String.Empty) Then
                ' This also runs when the setting is missing but MainListener still holds a date,
                ' since the missing value is compared as an empty string.
                ConfigOpt.Reload()
                MainListener.LoadPlugins(gPLUGINPATH)
            End If

            ' A sender whose user part is not a number leaves requesterUserId at 0, which skips
            ' the filtering below, so an unsynced request gets an empty plug-in list.
            Long.TryParse(msg.From.User, requesterUserId)

            If requesterUserId > 0 AndAlso Not IsAlreadySynced Then
                Dim requesterUser As DTO.User = gLS.GetUser(requesterUserId)

                If requesterUser IsNot Nothing Then
                    requesterGroupId = requesterUser.GroupId

                    If gOutputPlugins IsNot Nothing Then
                        ' gOutputPlugins is the shared plug-in set filled by loading; each entry
                        ' is checked against the requester's ID and group.
                        For Each Item As PluginDetails In gOutputPlugins.Plugins
                            ' An explicit grant list takes precedence: when it has entries,
                            ' RestrictionType and the group list are not consulted for that
                            ' plug-in.
                            If Item.GrandUsers IsNot Nothing AndAlso Item.GrandUsers.Count > 0 Then
                                ' A list holding only -1 grants every user; otherwise the
                                ' requester's ID must be listed. For example, {-1} matches anyone,
                                ' {5, 9} matches only users 5 and 9, and {-1, 5} matches only user
                                ' 5, because -1 acts as a wildcard only when it stands alone.
                                If (Item.GrandUsers.Count = 1 AndAlso Item.GrandUsers(0) = -1) OrElse Item.GrandUsers.Contains(requesterUserId) Then
                                    ' Granted plug-ins are sent as a new entry with only these
                                    ' four fields, while group-matched plug-ins below are added as
                                    ' the stored entry itself.
                                    pluginList.Plugins.Add(New PluginDetails() With {.Name = Item.Name, .URL = Item.URL, .MoreDetails = Item.MoreDetails, .IsAppearOffline = Item.IsAppearOffline})
                                End If
                            Else
                                Select Case Item.RestrictionType
                                    ' "GG" includes the plug-in only when the requester's group is
                                    ' one of the comma-separated RestrctionGroups.
                                    Case "GG"
                                        If Item.RestrctionGroups.Split(",").Contains(requesterGroupId) Then
                                            pluginList.Plugins.Add(Item)
                                        End If
                                    ' "DG" is the reverse: the plug-in is included unless the
                                    ' requester's group is listed.
                                    Case "DG"
                                        If Not Item.RestrctionGroups.Split(",").Contains(requesterGroupId) Then
                                            pluginList.Plugins.Add(Item)
                                        End If
                                    Case Else 'for all users
                                        pluginList.Plugins.Add(Item)
                                End Select
                            End If
                        Next
                    End If
                End If
            End If

            ' When the client is already synced, the body is left as received, so no list is sent
            ' and the client only gets its own body back.
            If Not IsAlreadySynced Then
                msg.Body = ToXMLString(pluginList)
            End If


            ' The original body is copied into a "pluginname" attribute, so the reply still
            ' carries it after Body has been replaced by the list.
            If Not String.IsNullOrEmpty(pluginListName) Then
                msg.SetAttribute("pluginname", pluginListName)
            End If
            ' Returning the current process date lets the client send it back as "syncdate" next
            ' time, and a matching date then skips the list.
            If Not String.IsNullOrEmpty(processDate) Then msg.SetAttribute("syncdate", processDate)

            ' Swap reverses From and To, so the reply goes back to the requester through the same
            ' application server.
            msg.Swap() : aServer.Send(msg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in FavoriteUsers: ", ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Answers a pubsub IQ with one subscription per favourite user of the requester. The sender's
    ''' user part, read as an integer, selects the list. Each favourite is addressed in the "om"
    ''' domain by UserKey, or by UserID when the key is empty. The IQ is then turned into its result
    ''' and sent back through the given server. Any exception, such as a non-numeric sender, is
    ''' logged and no reply is sent.
    ''' </summary>
    Public Shared Sub SendClientFavouriteUsers(user As ApplicationServer, iq As PubsubIq)
        Dim ls As List(Of DTO.User)
        Dim lsuser As DTO.User
        Dim jId As Jid
        Dim sN As Short
        Try
            ls = gLS.GetClientFavoriteUsers(CInt(iq.From.User))
            ' An empty list gives sN = -1, so the loop is skipped and an empty result is still
            ' sent.
            sN = ls.Count - 1
            For i As Short = 0 To sN
                lsuser = ls(i)
                ' IIf evaluates both branches before choosing, and the chosen value is converted
                ' to a string for the JID.
                jId = CreateJID(CStr(IIf(String.IsNullOrEmpty(lsuser.UserKey), lsuser.UserID, lsuser.UserKey)), "om")
                iq.Pubsub.subscriptions.AddSubscription(New Subscriber() With {.Jid = jId})
            Next
            user.Send(iq.ToResult)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendFavouriteUsers: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes the "^" and "|" separators as "&gt;K&gt;" and "&gt;P&gt;" so that free text cannot
    ''' split a record, for example "a^b|c" becomes "a&gt;K&gt;b&gt;P&gt;c". Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function PresenceReplaceData(msg As String) As String
        If msg Is Nothing Then
            Return ""
        End If

        Return msg.Replace("^", ">K>").Replace("|", ">P>")
    End Function

    ''' <summary>
    ''' Builds one line per user in the form UserID^UserKey^DisplayName^GroupName^status, ending
    ''' each line with a line feed. The lines are passed to SendMessgeByBatch together with ";" and
    ''' 30. The numeric value of the flag becomes a single character placed before additionalData,
    ''' so a flag value of 65 gives "A". An empty user list sends nothing.
    ''' </summary>
    Private Shared Sub SendUsers(user As User, flag As Commands.CAD, destUserKey As String, users As List(Of DTO.User), additionalData As String)
        Try
            Dim listStr As New Text.StringBuilder
            Dim listStatus As String

            Dim multiUsers As MultiUser() = LSUserCollection.GetMultiUsers
            For Each lu In users
                listStatus = String.Empty
                ' The status comes from the first multi-user entry that matches by key or by ID.
                ' When none matches, Nothing is passed on to GetOnlineUserStatus.
                Dim u = multiUsers.Where(Function(ou) ou.Key = lu.UserKey OrElse ou.User_Id = lu.UserID).FirstOrDefault
                listStatus = gOnlineUser.GetOnlineUserStatus(u, lu)
                listStr.Append(lu.UserID).Append("^").Append(lu.UserKey).Append("^").Append(lu.DisplayName).Append("^").Append(lu.GroupName).Append("^").Append(listStatus).Append(vbLf)
            Next

            If listStr.Length > 0 Then SendMessgeByBatch(user, MESSAGE_TYPE.USERS, Convert.ToChar(CInt(flag)) & additionalData, destUserKey, listStr.ToString, ";", 30)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in SendUsers: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the overload above, with no additional data after the flag character.
    ''' </summary>
    Private Shared Sub SendUsers(user As User, flag As Commands.CAD, destUserKey As String, users As List(Of DTO.User))
        SendUsers(user, flag, destUserKey, users, String.Empty)
    End Sub


    ''' <summary>
    ''' Handles a presence in one of three ways. A plain client presence takes its status from Show
    ''' and updates the online status. An "api" presence, or a "profile" presence (which concerns
    ''' the user in To), instead looks up that user's current status and writes it into the
    ''' presence. In every case, a "status" tag is stored as the personal message, and the presence
    ''' is sent on through SendToOnlineUsers. Only plain presences are saved as status history.
    ''' </summary>
    Private Shared Sub ChangeStatus(user As User, p As Presence)
        Dim status As String = String.Empty
        Dim currentUserId As Long
        Dim apiStatus As Boolean
        Dim networkID As Short
        Dim deviceID As String = String.Empty
        Dim isMobile As Boolean

        Dim isUserProfile As Boolean
        Try
            apiStatus = p.HasAttribute("api")
            If p.From IsNot Nothing Then
                currentUserId = UserID(p.From)
            End If
            ' With "profile", the subject is the addressee, which overrides the sender read above.
            If p.HasAttribute("profile") Then
                currentUserId = UserID(p.To)
                isUserProfile = True
            End If

            ' No user could be resolved from the presence, so nothing is stored or sent.
            If currentUserId = 0 Then Exit Sub

            If p.HasAttribute("nid") Then Short.TryParse(p.GetAttribute("nid"), networkID)
            ' "ismob" is read only when a "deviceid" is present; otherwise the device ID stays
            ' empty and isMobile stays False.
            If p.HasAttribute("deviceid") Then deviceID = p.GetAttribute("deviceid") : isMobile = CBitToBoolean(p.GetAttribute("ismob"))
            If Not apiStatus AndAlso Not isUserProfile Then
                ' Without a "show" tag the status stays empty, and GetStatus later stores that as
                ' "Online".
                If p.HasTag("show") Then status = p.Show.ToString
                gOnlineUser.UpdateUserStatus(currentUserId, status)
            Else
                Dim lsUser As DTO.User
                lsUser = gLS.GetUser(currentUserId)
                Dim u As MultiUser = LSUserCollection.GetUserByID(currentUserId)
                status = gOnlineUser.GetOnlineUserStatus(u, lsUser)

                ' "F" is the offline code: the presence becomes unavailable, and when a push
                ' registration remains valid (see IsValidRegisterKey), it is shown as dnd instead.
                If status.Equals("F") Then
                    p.Type = PresenceType.Unavailable
                    If (lsUser.PushNotifications IsNot Nothing AndAlso IsValidRegisterKey(lsUser.UserID, lsUser.PushNotifications)) Then
                        p.Show = ShowType.dnd
                    End If
                Else
                    ' For any other status, type and show are first cleared to -1, then the status
                    ' is parsed as a ShowType name. A value that is not a ShowType name leaves
                    ' show cleared, and the parse error is ignored.
                    p.Type = -1
                    p.Show = -1
                    Try
                        If Not String.IsNullOrEmpty(status) Then
                            p.Show = [Enum].Parse(GetType(ShowType), status)
                        End If
                    Catch ex As Exception

                    End Try
                End If

            End If
            ' The personal message is stored for every kind of presence. For api presences, an
            ' unavailable type then stops processing here.
            If p.HasTag("status") Then
                gLS.UpdatePersonalMessage(currentUserId, p.Status)
                'If new xmpp based AS, then not send avaibility message, so just send presence
                If apiStatus AndAlso p.Type = PresenceType.Unavailable Then
                    Exit Sub
                End If
            End If
            ' For a profile request, Swap turns the presence back toward the requester, carrying
            ' the status that was looked up.
            If isUserProfile Then currentUserId = 0 : p.Swap()
            SendToOnlineUsers(user, currentUserId, p)

            ' A profile presence only reads another user's status, so it stores none.
            If Not apiStatus AndAlso Not isUserProfile Then
                ' No delay is given, so the row is stamped with the current UTC time.
                SaveUserStatus(currentUserId, status, , networkID, deviceID, isMobile)
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ChangeStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records an offline status for the sender. "F" is stored as "Offline", along with the network
    ''' ID, device ID and mobile flag taken from the presence.
    ''' </summary>
    Private Shared Sub UpdateOfflineStatus(user As User, p As Presence)
        Dim networkID As Short
        Dim deviceID As String = String.Empty
        Dim isMobile As Boolean
        Const status As String = "F"

        Try
            Dim currentUserId = UserID(p.From.ToString)
            If p.HasAttribute("nid") Then Short.TryParse(p.GetAttribute("nid"), networkID)
            If p.HasAttribute("deviceid") Then deviceID = p.GetAttribute("deviceid") : isMobile = CBitToBoolean(p.GetAttribute("ismob"))

            SaveUserStatus(currentUserId, status, , networkID, deviceID, isMobile)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the network ID from "nid" for the sender; a missing or non-numeric value gives 0. The
    ''' sender is then announced to everyone with the "nsid" attribute. If the user is not found
    ''' after the update, the method stops without announcing.
    ''' </summary>
    Private Shared Sub UpdateNetworkID(user As User, m As BELREDOR.Packet.protocol.client.Message)
        Dim networkID As Short
        Dim deviceID As String = String.Empty
        Try
            Dim currentUserId = UserID(m.From.ToString)
            If m.HasAttribute("nid") Then Short.TryParse(m.GetAttribute("nid"), networkID)

            gOnlineUser.UpdateNetworkID(currentUserId, networkID)
            Dim lsUser As DTO.User = gLS.GetUser(currentUserId)
            If lsUser Is Nothing Then Exit Sub

            SendOnlineUserToAll(user, m.From, lsUser, "", True, m.GetAttribute("nsid"), False)

        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ChangeStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a status row with a UTC timestamp moved back by delaySeconds. For example, a delay
    ''' of 30 at 12:00:30 UTC records 12:00:00. The status code is converted into its display word
    ''' by GetStatus before it is stored.
    ''' </summary>
    Private Shared Sub SaveUserStatus(userId As Integer, status As String, Optional delaySeconds As Integer = 0, Optional networkID As Short = 0, Optional deviceID As String = "", Optional isMobile As Boolean = False)
        Try
            Dim sTime = Now.ToUniversalTime
            If delaySeconds > 0 Then sTime = DateAdd(DateInterval.Second, delaySeconds * -1, sTime)
            status = GetStatus(status)
            Dim us As New DTO.UserStatus With {
                .UserStatusId = 0, .UserID = userId, .Status = status, .StatusDate = ToStandardDateString(sTime), .NetworkID = networkID, .DeviceID = deviceID, .IsMobile = isMobile}
            gLS.AddUserStatus(us)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in SaveUserStatus: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a presence code to the stored display word. Any code not listed, including an empty
    ''' string or Nothing, becomes "Online".
    ''' </summary>
    Private Shared Function GetStatus(status As String) As String
        Select Case status
            Case "dnd"
                status = "Busy"
            Case "away"
                status = "Idle"
            Case "lunch"
                status = "Lunch"
            Case "meet"
                status = "Meeting"
            Case "xa"
                status = "Stepped Out"
            Case "F"
                status = "Offline"
            Case "mobile"
                status = "Mobile"
            Case Else
                status = "Online"
        End Select
        Return status
    End Function

    ''' <summary>
    ''' Expects "first^second" and passes the first two fields on; extra fields are ignored, and
    ''' input with fewer than two fields does nothing.
    ''' </summary>
    Private Shared Sub UpdateClientKey(msg As String)
        Try
            Dim data() = msg.Split("^")
            If data.Length > 1 Then
                gLS.UpdateClientKey(data(0), data(1))
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("UpdateClientKey", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expects "user^password". Input without a "^" throws on parts(1), and the Catch block logs
    ''' it.
    ''' </summary>
    Private Shared Sub ChangeUserPassword(user As User, data As String)
        Try
            Dim parts = data.Split("^"c)
            gLS.UpdatePassword(UserID(parts(0)), parts(1))
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("*** Error in ChangeUserPassword: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a register IQ that carries "password" and an optional "oldpassword". An empty or
    ''' missing new password sends no reply. The old password is checked only when one is sent: a
    ''' mismatch returns an error IQ, and otherwise the password is updated, a result IQ is
    ''' returned, and inactive sessions are signed off using the IQ's "sid" attribute.
    ''' </summary>
    Private Shared Sub ChangeUserPassword(aServer As ApplicationServer, passwIQ As client.IQ)
        Try
            Dim userId As Long
            Long.TryParse(passwIQ.From.User, userId)
            Dim t = passwIQ.Query.SelectSingleElement("password")
            If t IsNot Nothing Then
                Dim pass = t.Value
                If Not String.IsNullOrEmpty(pass) Then
                    Dim oldPass = String.Empty
                    If passwIQ.Query.SelectSingleElement("oldpassword") IsNot Nothing Then oldPass = passwIQ.Query.SelectSingleElement("oldpassword").Value
                    ' The reply is swapped and gets a fresh empty query, so none of the submitted
                    ' password fields are echoed back.
                    passwIQ.Swap() : passwIQ.Query = New Element("query") With {.Namespace = "jabber:iq:register"}
                    If Not String.IsNullOrEmpty(oldPass) AndAlso Not gLS.IsUserPasswordMatched(userId, oldPass) Then
                        passwIQ.Type = client.IqType.error : aServer.Send(passwIQ)
                    Else
                        gLS.UpdatePassword(userId, pass)
                        passwIQ.Type = client.IqType.result : aServer.Send(passwIQ)

                        ' After Swap, To is the requester, so the sign-off targets the user whose
                        ' password changed.
                        SendSignoffInactiveUser(passwIQ.To, passwIQ.GetAttribute("sid"))
                    End If
                End If
            End If

        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ChangeUserPassword", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replies with the users returned for the whole message body. Records are separated by ";" and
    ''' each has the form address||name||group||photoKey||. For example, a user 7 with no key and no
    ''' photo yields "7@" followed by gASKEY, then "||Name||Group||||". The reply is sent even when
    ''' no users are found, with an empty body.
    ''' </summary>
    Private Shared Sub SendDepartmentUsers(aServer As ApplicationServer, m As client.Message)
        Dim ls As DTO.User()
        Dim lu As DTO.User
        Dim departments As String()
        Dim sN As Integer
        Try
            departments = Split(m.Body, ";")

            Dim str As New System.Text.StringBuilder
            ls = gLS.GetUserListByGroup(m.Body)
            Dim list As String = "||"
            If ls IsNot Nothing Then
                sN = ls.Length - 1
                For i = 0 To sN
                    lu = ls(i)
                    str.Append(IIf(String.IsNullOrEmpty(lu.UserKey), $"{lu.UserID}@{gASKEY}", lu.UserKey)).Append(list)
                    str.Append(lu.DisplayName).Append(list)
                    str.Append(lu.GroupName).Append(list)
                    If (lu.UserPhoto IsNot Nothing) Then
                        str.Append(lu.UserPhoto.PhotoKey).Append(list)
                    Else
                        str.Append(list)
                    End If
                    str.Append(";")
                Next
                ' Removes the trailing ";" left after the last record.
                If (str.Length > 0) Then
                    str.Remove(str.Length - 1, 1)
                End If
            End If


            m.Body = str.ToString
            m.Swap() : aServer.Send(m)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Prunes push registrations that were updated more than three days ago, both from the given
    ''' list, which is changed in place, and from the store, where SaveRegisterKey with an empty OS
    ''' records them as offline. Returns True when at least one registration remains or when the
    ''' list is Nothing. Any exception returns False.
    ''' </summary>
    Public Shared Function IsValidRegisterKey(ByVal userId As Long, ByVal osList As List(Of DTO.PushNotification)) As Boolean

        Dim isValid As Boolean = False

        Try
            Dim userList As List(Of DTO.PushNotification) = osList


            If userList Is Nothing Then
                isValid = True
                Exit Try

            End If

            ' Walking backwards lets items be removed without skipping the next one.
            For i As Short = CShort(userList.Count - 1) To 0 Step -1


                Dim pn = userList(i)

                If Not IsDBNull(pn.UpdatedDate) Then

                    ' Days counts whole days, so more than 3 means at least four. For example, an
                    ' entry updated 3 days and 23 hours ago is kept.
                    If (Now - pn.UpdatedDate).Days > 3 Then
                        userList.Remove(pn)
                        Call SaveRegisterKey(userId, pn.RegisterKey, String.Empty, "")

                    End If
                End If
            Next i
            isValid = userList.Count > 0
        Catch
        End Try

        Return isValid

    End Function

    ''' <summary>
    ''' Reads the push key from the body and the OS and voice key from the "os" and "voicekey"
    ''' attributes, with missing values becoming empty. A "clear" attribute empties the OS, so the
    ''' registration is stored as offline.
    ''' </summary>
    Private Shared Sub SaveRegisterKey(m As BELREDOR.Packet.protocol.client.Message)
        Dim registerKey As String
        Dim operatingSystem As String
        Dim voiceRegisterKey As String
        Dim userID As Long
        Try
            registerKey = m.Body
            operatingSystem = m.GetAttribute("os")
            voiceRegisterKey = m.GetAttribute("voicekey")

            Long.TryParse(m.From.User, userID)
            If String.IsNullOrEmpty(registerKey) Then registerKey = String.Empty
            If String.IsNullOrEmpty(operatingSystem) Then operatingSystem = String.Empty
            If String.IsNullOrEmpty(voiceRegisterKey) Then voiceRegisterKey = String.Empty
            If m.HasAttribute("clear") Then operatingSystem = String.Empty
            SaveRegisterKey(userID, registerKey, operatingSystem, voiceRegisterKey)

        Catch ex As Exception
            AppendFile("SaveRegisterKey", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' A registration counts as online exactly when an operating system is given.
    ''' </summary>
    Private Shared Sub SaveRegisterKey(ByVal userID As Long, ByVal registerKey As String, ByVal operatingSystem As String, Optional voiceRegisterKey As String = "")
        Try
            Dim isOnline As Boolean = Not String.IsNullOrEmpty(operatingSystem)

            gLS.AddPushNotification(New DTO.PushNotification() With {
                                                            .UserID = userID,
                                                            .RegisterKey = registerKey,
                                                            .OperatingSystem = operatingSystem,
                                                            .IsOnline = isOnline,
                                                            .VoiceRegisterKey = voiceRegisterKey
                                                        })
        Catch ex As Exception
            AppendFile("SaveRegisterKey", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Updates the online flag of the sender's push registration named in the body; only an
    ''' "online" value of exactly "1" counts as online.
    ''' </summary>
    Private Shared Sub ProcessPushNotificationState(msg As BELREDOR.Packet.protocol.client.Message)
        Try

            Dim userID As Long
            userID = msg.From.User
            Dim registerKey As String
            registerKey = msg.Body
            Dim isOnline = (msg.GetAttribute("online").Equals("1"))
            gLS.UpdateOnlinePushNotification(New DTO.PushNotification() With {.UserID = userID, .RegisterKey = registerKey, .IsOnline = isOnline})
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Message form of the broadcast; the body holds the details, and remote-server forwarding is
    ''' switched on.
    ''' </summary>
    Private Shared Sub UpdateUserToAll(user As User, m As BELREDOR.Packet.protocol.client.Message)
        Try
            UpdateUserToAll(user, m.Body, True)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("UpdateUserToAll", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Expects details as name^jid^group^photoKey, optionally followed by ^force and then ^title. A
    ''' roster "set" item with subscription "from" is sent to the user's own application server when
    ''' it is known, and then to all users. A "remove" item for the same JID goes to denied users.
    ''' With forwarding enabled, the profile or a photo vCard request is then passed on for linked
    ''' users.
    ''' </summary>
    Public Shared Sub UpdateUserToAll(user As User, details As String, Optional sendToRemoteServer As Boolean = False)
        Try
            Dim d = Split(details, "^")
            Dim isForceUpdate = False
            ' The fifth field is parsed as an integer and then as a boolean, so "1" forces a
            ' sign-off and "0" does not.
            If d.Length > 4 Then isForceUpdate = CBoolean(CInt(d(4)))

            Dim iqRosterUpdated As RosterIq = New RosterIq
            iqRosterUpdated.Type = client.IqType.set
            Dim iRosterUpdated As BELREDOR.Packet.protocol.iq.RosterItem = New BELREDOR.Packet.protocol.iq.RosterItem
            iRosterUpdated.Name = d(0)
            iRosterUpdated.Subscription = SubscriptionType.from
            iRosterUpdated.Jid = CreateJID(d(1))
            ' The JID's user part is taken as the numeric user ID, which is used for every send
            ' below.
            Dim userId As Long = iRosterUpdated.Jid.User
            iRosterUpdated.AddGroup(d(2))

            Dim isThereProfileUpdate = False
            ' A non-empty fourth field is the photo key, sent as "pk", and it marks the update as
            ' a profile change.
            If Not String.IsNullOrEmpty(d(3)) Then
                iRosterUpdated.SetAttribute("pk", d(3))
                isThereProfileUpdate = True
            End If
            If d.Length > 5 AndAlso Not String.IsNullOrEmpty(d(5)) Then iRosterUpdated.SetAttribute("title", d(5))

            iqRosterUpdated.Query.AddChild(iRosterUpdated)

            Dim asName = iRosterUpdated.Jid.Server
            ' The item is delivered to the user's own server only when the JID's server part names
            ' a registered application server; only then can a sign-off happen.
            If (Not String.IsNullOrEmpty(asName)) AndAlso ASCollection.CheckApplicationServerExists(asName) Then
                iqRosterUpdated.To = iRosterUpdated.Jid
                ASCollection.GetApplicationServer(asName).Send(XmppPack(MESSAGE_TYPE.USERS, iqRosterUpdated))


                ' The user's sessions are signed off when the user is no longer valid or when the
                ' update is forced.
                If (Not gLS.IsValidUserByUserID(userId)) OrElse isForceUpdate Then
                    SendSignoffInactiveUser(iRosterUpdated.Jid, "")
                End If
            End If

            SendToAllUsers(user, userId, iqRosterUpdated.Clone())

            'Send to denied users, so already logged in users not see removed or deivced users
            iqRosterUpdated = New RosterIq
            iqRosterUpdated.Type = client.IqType.set
            iRosterUpdated = New BELREDOR.Packet.protocol.iq.RosterItem
            iRosterUpdated.Subscription = SubscriptionType.remove
            iRosterUpdated.Jid = CreateJID(d(1))
            iqRosterUpdated.Query.AddChild(iRosterUpdated)
            SendToDeniedUsers(user, userId, iqRosterUpdated.Clone())

            'if there is a profile data send to remote server
            If sendToRemoteServer Then
                ' A profile change forwards the stored profile; otherwise, a vCard "set" with an
                ' empty Photo is sent as an internal message for the linked user.
                If isThereProfileUpdate Then
                    UserProfileHelper.SendProfileToRemoteServerInternalMessage(userId)
                Else
                    Dim iqGetVCard As BELREDOR.Packet.protocol.iq.VcardIq = New BELREDOR.Packet.protocol.iq.VcardIq
                    iqGetVCard.Type = client.IqType.set
                    iqGetVCard.Id = Id.GetNextId
                    ' iRosterUpdated now refers to the remove item, but its JID is built from the
                    ' same field, so the address is the same user.
                    iqGetVCard.To = iRosterUpdated.Jid
                    Dim photo As New Photo()
                    iqGetVCard.Vcard.AddChild(photo)
                    PluginAction.SendInternalMessageForLinkedUser(userId, iqGetVCard)
                End If
            End If

        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("UpdateUserToAll", ex)
        End Try
    End Sub

End Class
