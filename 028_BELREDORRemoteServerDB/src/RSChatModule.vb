' Bridges this chat server's plug-in host to the remote-server connections, implementing
' IChatModule. The host calls Init first; it stores the host and plug-in ID in shared fields and
' starts the remote-server connections. After that, OnReceived routes a local user's message or
' presence to that user's LocalUser on one remote-server connection, and OnInternalReceived runs
' internal commands named by "cmd"/"rscmd" attributes and forwards the user's own requests. Both
' find a user through RemoteServerConnectionCollection.GetUser by server ID and user ID. Every
' public method catches and logs its own exceptions, so callers get a default value instead of an
' error.
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.RemoteServer
Imports BELREDOR.RemoteServer.DB.SQLite

Public Class RSChatModule
    Implements IChatModule

    ''' <summary>
    ''' The shared fields are set before ModCommon.Init and ConnectRemoteServers run. If a later
    ''' step throws, the earlier assignments stay in place and the error is only logged.
    ''' </summary>
    Public Sub Init(ByVal pluginHost As IPluginServiceHost, ByVal pluginID As String) Implements IChatModule.Init
        Try
            PLUGIN_SERVICE_HOST = pluginHost
            PLUGIN_ID = pluginID
            ModCommon.Init()
            RActions.ConnectRemoteServers(False)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A user is valid only when the SQLite RSUser table holds a row for this OM user ID. A
    ''' database exception makes the answer False.
    ''' </summary>
    Public Function ValidateUser(ByVal serverUserID As Long) As Boolean Implements IChatModule.ValidateUser
        Try
            Dim d As New DB.SQLite.RSUser
            Return d.CheckUserExistsByOMUserID(serverUserID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Passes the name and the OM user ID unchanged to the RSUser lookup. Any exception gives
    ''' False.
    ''' </summary>
    Public Function CheckUserExistsByIdentificationName(identicationName As String, omUserID As Long) As Boolean Implements IChatModule.CheckUserExistsByIdentificationName
        Try
            Dim d As New DB.SQLite.RSUser
            Return d.CheckUserExistsByIdentificationName(identicationName, omUserID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return False
    End Function
    Public Sub Connect(ByVal companyID As Long, ByVal serverUserID As Long, ByVal serverUserJid As BELREDOR.Packet.Jid) Implements IChatModule.Connect
        Try
            TraceLog.Write("###### Connect-User by Login: " & serverUserID)
            RActions.Connect(companyID, serverUserID, serverUserJid)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls Disconnect for this user once per remote-server connection in the current snapshot
    ''' array, with True as the third argument. With no connections, nothing happens. Because one
    ''' Try wraps the loop, an exception on one server skips the servers after it.
    ''' </summary>
    Public Sub Disconnect(ByVal serverUserID As Long) Implements IChatModule.Disconnect
        Try
            TraceLog.Write("Disconnect-Plugin: " & serverUserID)
            Dim arr() As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnections
            For Each s As RemoteServerConnection In arr
                RActions.Disconnect(s.ServerID, serverUserID, True)
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the sender on the given server. If there is no LocalUser for serverUserID, it tries
    ''' parentServerUserID, unless the two IDs are equal. If neither lookup finds one, the element
    ''' is dropped.
    ''' </summary>
    Public Sub OnReceived(pluginID As String, groupChatKey As String, serverUserID As Long, parentServerUserID As Long, serverID As Long, ele As Element) Implements IChatModule.OnReceived
        Try
            Dim U As LocalUser = RemoteServerConnectionCollection.GetUser(serverID, serverUserID)
            If IsNothing(U) AndAlso serverUserID <> parentServerUserID Then
                U = RemoteServerConnectionCollection.GetUser(serverID, parentServerUserID)
            End If
            If IsNothing(U) Then Return
            ' The Select compares exact runtime types, so a subclass matches only if it is listed.
            ' This is why SIIq appears beside IQ. Any other element type is ignored.
            Select Case ele.GetType
                Case GetType(protocol.client.Message)
                    ProcessMessage(ele, U, groupChatKey, serverUserID, parentServerUserID, serverID)
                Case GetType(protocol.client.IQ), GetType(advanced.SIIq)
                    ProcessIQ(ele, U)
                Case GetType(protocol.client.Presence)
                    ProcessPresence(ele, U)
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ProcessPresence(ByVal pres As protocol.client.Presence, ByVal U As LocalUser)
        Try
            ' Only available and unavailable presences are handled; other presence types do
            ' nothing. For unavailable, the "chatroom" attribute decides between leaving a chat
            ' room and removing a third user from a MUC.
            Select Case pres.Type
                Case PresenceType.available
                    SActions.CreateGroupChatInRemoteServer(U, pres)
                Case PresenceType.unavailable
                    If pres.HasAttribute("chatroom") Then
                        SendChatRoomPresence(pres, U)
                    Else
                        SActions.SendMUCThirdUserRemoveMessage(U, pres)
                    End If
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ProcessMessage(ByVal msg As protocol.client.Message, ByVal U As LocalUser, ByVal groupChatKey As String, ByVal serverUserID As Long, ByVal parentServerUserID As Long, serverID As Long)
        Try
            Dim opposite_user_identity As String = String.Empty
            If Not IsNothing(msg) Then opposite_user_identity = msg.Body

            ' The message type picks the route. Chat types go straight to the remote user. Group
            ' chat is split three ways by its attributes. Local messages match a case with no
            ' body, so they are dropped. Custom messages are passed on with all the routing IDs.
            Select Case msg.Type
                Case MessageType.chat, MessageType.chatconfirm
                    SActions.MessageToRemoteUser(U, msg)
                Case MessageType.groupchat, MessageType.groupchatconfirm
                    If msg.HasAttribute("chatroom") Then
                        SendChatRoomMessage(msg, U)
                    ElseIf msg.HasAttribute("rssinglechat") Then 'Single chat with remote server user
                        SActions.MessageToRemoteUser(U, msg)
                    Else 'SR-Sync
                        SActions.SendMUCMessage(U, msg)
                    End If
                Case MessageType.local
                Case MessageType.custom
                    ProcessCustomMessage(msg, U, groupChatKey, serverUserID, parentServerUserID, serverID)
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub ProcessCustomMessage(ByVal msg As protocol.client.Message, ByVal U As LocalUser, ByVal groupChatKey As String, ByVal serverUserID As Long, ByVal parentServerUserID As Long, serverID As Long)
        Try
            Dim cmdType As Commands.CAD
            ' A missing or non-numeric "cmd" leaves cmdType at its default of 0.
            Integer.TryParse(msg.GetAttribute("cmd"), cmdType)
            Select Case cmdType
                Case Commands.CAD.Send_G_File_FILE
                    SActions.SendFile(U, groupChatKey, msg)
                Case Commands.CAD.GroupChat, Commands.CAD.SingleChat
                    SActions.SendMessage(U, msg)
                Case Commands.CAD.CreateRoom
                    'In msg.body there is logged user local identification names
                    Dim array() As String = Split(msg.Body, ";")
                    ' Takes the first entry ending in "||". For example, the body
                    ' "alice;bob||;carol" gives "bob||", and splitting on "||" gives "bob". If no
                    ' entry ends that way, the name stays Nothing.
                    Dim remoteServerUserLocalName As String = array.Where(Function(user) user.EndsWith("||")).FirstOrDefault
                    If Not String.IsNullOrEmpty(remoteServerUserLocalName) Then
                        'It is enough to take one user from group chat for identify the Remote Server
                        remoteServerUserLocalName = Split(remoteServerUserLocalName, "||")(0)
                    End If
                    ' Uses the same parent-user fallback as OnReceived. tmpU can still be Nothing
                    ' here, and it is passed on as is.
                    Dim tmpU As LocalUser = RemoteServerConnectionCollection.GetUser(serverID, serverUserID)
                    If IsNothing(tmpU) AndAlso serverUserID <> parentServerUserID Then
                        tmpU = RemoteServerConnectionCollection.GetUser(serverID, parentServerUserID)
                    End If

                    ' If no remote user is found for the name, reading RemoteServerUserID throws.
                    ' The catch below logs it, and no room is created.
                    Dim remoteServerU As RemoteUser = RemoteServerCollection.GetRemoteUserByLocalName(serverID, remoteServerUserLocalName)
                    ' Replaces the incoming groupChatKey with a new key built from the local user,
                    ' the remote user's ID and the sender's bare JID. The parameter is ByVal, so
                    ' the caller's value does not change.
                    groupChatKey = RActions.CreateGroupChatKey(tmpU, remoteServerU.RemoteServerUserID, msg.From.Bare)

                    SActions.CreateGroupChatInRemoteServerByUsers(tmpU, remoteServerU, groupChatKey, msg)
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub OnInternalReceived(e As Element) Implements IChatModule.OnInternalReceived
        Dim U As LocalUser
        Try
            Select Case e.GetType
                Case GetType(protocol.client.Message)
                    Dim msg As protocol.client.Message = e
                    Dim mt As Commands.MESSAGE_TYPE
                    Dim cmdType As Commands.CAD
                    Dim rscmd As RemoteServerCmd
                    ' A missing attribute leaves the value at 0. A non-numeric "cmd" or "rscmd"
                    ' makes Convert.ToInt32 throw, and the outer catch drops the whole element.
                    If msg.HasAttribute("cmd") Then cmdType = Convert.ToInt32(msg.GetAttribute("cmd"))
                    If msg.HasAttribute("rscmd") Then rscmd = Convert.ToInt32(msg.GetAttribute("rscmd"))
                    If msg.HasAttribute("mt") Then mt = msg.GetAttribute("mt")

                    ' A view-log request is forwarded and nothing else runs, whatever its "cmd"
                    ' says.
                    If mt = Commands.MESSAGE_TYPE.ViewLog_Request Then ProcessViewLogRequest(msg) : Return

                    Select Case cmdType
                        Case Commands.CAD.RemoteServerActions
                            Select Case rscmd
                                ' The body carries an access key. An unknown key is ignored. If a
                                ' connection exists and "checkconnect" is set while its server
                                ' user is already connected, nothing is done. Otherwise the stored
                                ' key and name are copied onto the server user before it handles
                                ' the message. If there is no connection yet, one is opened from
                                ' the database record.
                                Case RemoteServerCmd.CheckRSExists
                                    Dim srv As New DB.SQLite.RSServer
                                    Dim r As DB.SQLite.RSServerArgs = srv.GetServerByAccessKey(msg.Body)
                                    If Not IsNothing(r) Then
                                        Dim c As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnection(r.RemoteServerID)
                                        If Not IsNothing(c) Then
                                            If Not IsNothing(c.ServerUser) Then
                                                If msg.HasAttribute("checkconnect") AndAlso c.ServerUser.isConnected Then Return
                                                c.ServerUser.RemoteAccessKey = r.AccessKey
                                                c.ServerUser.RemoteIdentificationName = r.IdentificationName
                                                c.ServerUser.ProcessMessage(msg)
                                            End If
                                        Else
                                            RActions.ConnectRemoteServer(r)
                                        End If
                                    End If
                                Case RemoteServerCmd.RemoteServerDetails
                                    RActions.ProcessRemoteServerDetails(msg)
                                Case RemoteServerCmd.GetLocalUsers
                                    ' Val reads the leading number of Id, so "7" selects
                                    ' connection 7 and a non-numeric Id gives 0. The presence of
                                    ' "saveonly" is passed on as a flag.
                                    Dim rs As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnection(Val(msg.Id))
                                    If Not IsNothing(rs) Then RActions.SendLocalUsers(rs.ServerUser, RemoteServerCmd.RemoteServerDetails, msg.HasAttribute("saveonly"))
                                Case RemoteServerCmd.GetLocalUsersReturn
                                    Dim rsid As Long
                                    ' If Id does not parse, rsid is 0 and is still passed on.
                                    Long.TryParse(msg.Id, rsid)
                                    RActions.SendLocalUsersReturn(rsid, RemoteServerCmd.SendLocalUsersReturn, msg.HasAttribute("saveonly"))
                                Case RemoteServerCmd.SendLocalUsers
                                    Dim rs As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnection(Val(msg.Id))
                                    If Not IsNothing(rs) Then
                                        ' The same message object is changed in place: its command
                                        ' becomes SyncLocalUsers and its Id becomes our
                                        ' ACCESS_KEY. This fits the SyncLocalUsers case below,
                                        ' which finds the sender by the access key in Id.
                                        msg.SetAttribute("rscmd", CInt(RemoteServerCmd.SyncLocalUsers))
                                        msg.Id = ACCESS_KEY
                                        rs.ServerUser.Send(msg)
                                    End If
                                Case RemoteServerCmd.RefreshRemoteServerDetails
                                    ' Id is "<partner server ID>^<its key>" (Val reads the ID). The partner is asked
                                    ' for its details under our ACCESS_KEY; it answers with its users (SyncLocalUsers).
                                    Dim rs As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnection(Val(msg.Id))
                                    If Not IsNothing(rs) Then
                                        msg.SetAttribute("rscmd", CInt(RemoteServerCmd.RemoteServerDetails))
                                        msg.Id = ACCESS_KEY
                                        rs.ServerUser.Send(msg)
                                    End If
                                Case RemoteServerCmd.SyncLocalUsers
                                    Dim srv As New RSServer
                                    ' Id holds the sender's access key. If no stored server has
                                    ' that key, the user list in the body is ignored.
                                    Dim server As RSServerArgs = srv.GetServerByAccessKey(msg.Id)
                                    If Not IsNothing(server) Then
                                        RActions.ProcessRSDetailsResponse(server.RemoteServerID, msg.Body)
                                    End If
                                Case RemoteServerCmd.RemoteServerDetails_ResponseConfirm
                                    Dim srv As New RSServer
                                    Dim value As Long
                                    Long.TryParse(msg.Id, value)
                                    ' Id holds a numeric server ID. Only a positive value updates
                                    ' the IsNew flag.
                                    If value > 0 Then srv.UpdateIsNew(value, True)
                                Case RemoteServerCmd.RemoveRemoteServer
                                    Dim value As Long
                                    Long.TryParse(msg.Id, value)
                                    ' An Id of 0, or one that does not parse, deletes nothing.
                                    If value = 0 Then Return
                                    RemoteServerConnectionCollection.DeleteRemoteServer(value)
                                Case RemoteServerCmd.RemoveRemoteServers
                                    ' When the body converts to True, the connections are kept.
                                    ' Otherwise the whole connection collection is disposed.
                                    Dim isRemoteServerDeleteLocal As Boolean = Func.CBitToBoolean(msg.Body)
                                    If isRemoteServerDeleteLocal Then Return
                                    RemoteServerConnectionCollection.Dispose()
                                Case RemoteServerCmd.CheckRSExistsForDelete
                                    Dim srv As New RSServer
                                    ' Finds the server by the access key in Id and deletes it only
                                    ' when found.
                                    Dim server As RSServerArgs = srv.GetServerByAccessKey(msg.Id)
                                    If Not IsNothing(server) Then
                                        RemoteServerConnectionCollection.DeleteRemoteServer(server.RemoteServerID)
                                    End If
                                Case RemoteServerCmd.GetUserProfileFile
                                    SActions.SendProfileAsFile(msg)
                            End Select
                        Case Commands.CAD.RequestChatRoom, Commands.CAD.AddGroupChatUsers, Commands.CAD.ActivityLog,
                                Commands.CAD.SyncSharedNotes,
                                Commands.CAD.DownloadRoomProfile,
                                Commands.CAD.SyncTask,
                                Commands.CAD.DownloadCalendarFile,
                                Commands.CAD.DriveFileAction, Commands.CAD.DriveFiles, Commands.CAD.DeleteDriveFile,
                                Commands.CAD.DriveFileVersions,
                                Commands.CAD.DriveFileAllowedShare, Commands.CAD.DriveFileMove, Commands.CAD.DriveTrashFiles, Commands.CAD.PinMessage
                            ' These commands are sent as the sender's own request to the single
                            ' server named by "rsid".
                            SendToRemoteServerForSelf(e)
                        Case Commands.CAD.Leave
                            ' Leave goes to the "rsid" server if that attribute is present,
                            ' otherwise to every connected server.
                            SendToAllRemoteServersForSelf(e)

                        Case Commands.CAD.DownloadFile
                            ' A drive-file download goes through the user-conversion path. A plain
                            ' download is forwarded as the sender's own request.
                            If e.HasAttribute("drivefile") Then ConvertUserAndSendToRemoteServerForSelf(msg) Else SendToRemoteServerForSelf(msg)

                        Case Commands.CAD.DriveFileVersionKey
                            msg = e
                            ' A target that is not a conference address takes the conversion path.
                            ' A missing target or a conference target is forwarded unchanged as
                            ' the sender's own request.
                            If Not IsNothing(msg.To) AndAlso Not msg.To.Bare.Contains("conference.") Then ConvertUserAndSendToRemoteServerForSelf(msg) Else SendToRemoteServerForSelf(msg)

                        Case Commands.CAD.UserLoggedInAnotherDevice
                            SActions.ProcessUserLoggedInAnotherDevice(msg)

                        Case Commands.CAD.PluginUserFile
                            Dim rsid As Long
                            Long.TryParse(e.GetAttribute("rsid"), rsid)
                            ' The server ID comes from "rsid", and 0 if it is missing or
                            ' non-numeric. The user comes from the sender's JID.
                            LocalUser.SendFile(rsid, UserID(msg.From), msg)
                    End Select
                Case GetType(protocol.client.IQ), GetType(advanced.SIIq), GetType(BELREDOR.Packet.protocol.iq.VcardIq)
                    Dim rsid As Long
                    Long.TryParse(e.GetAttribute("rsid"), rsid)
                    Dim iq As protocol.client.IQ = e
                    ' Counts as a vCard update only for a VcardIq whose type is set. This flag
                    ' controls both the swap below and the broadcast.
                    Dim vCardMember As Boolean = iq.GetType.Equals(GetType(BELREDOR.Packet.protocol.iq.VcardIq)) AndAlso iq.Type = protocol.client.IqType.[set]
                    Dim iqUserID As Long
                    ' For an IQ sent to a conference address, the user ID comes from the sender,
                    ' and Swap is called once. Otherwise the user ID comes from the recipient.
                    If iq.To.Bare.Contains("conference.") Then
                        iqUserID = iq.From.User
                        iq.Swap()
                    Else
                        iqUserID = iq.To.User
                    End If
                    ' Counts the Swap calls. A conference IQ without a muc#owner query gets two
                    ' calls in total. A non-conference one gets one. With a muc#owner query and a
                    ' non-vCard IQ, only the conference case gets its single call.
                    If iq.HasTo AndAlso Not IsNothing(iq.Query) AndAlso iq.Query.Namespace = "http://jabber.org/protocol/muc#owner" Then
                        If vCardMember Then iq.Swap()
                    Else
                        iq.Swap()
                    End If
                    ' Before sending, the internal "rsid" routing attribute is replaced by the
                    ' remoteserver marker.
                    iq.RemoveAttribute("rsid")
                    iq.SetAttribute("remoteserver", 1)
                    ' A vCard update with no "rsid" goes to every server where the user has a
                    ' LocalUser. Any other IQ goes only to the "rsid" server, and is dropped if
                    ' the user is not found there.
                    If rsid = 0 AndAlso vCardMember Then
                        Dim arr() As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnections
                        For Each c As RemoteServerConnection In arr
                            U = RemoteServerConnectionCollection.GetUser(c.ServerID, iqUserID)
                            If IsNothing(U) Then Continue For
                            U.Send(iq)
                        Next
                    Else
                        U = RemoteServerConnectionCollection.GetUser(rsid, iqUserID)
                        If IsNothing(U) Then Return

                        U.Send(iq)
                    End If
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub SendChatRoomMessage(ByVal msg As protocol.client.Message, ByVal U As LocalUser)
        Try
            ' Rewrites the target as the bare room address with U.RemoteDisplayName, so the room
            ' on the remote side sees the user's remote name. The "from" and "remoteserver"
            ' attributes are removed before sending.
            msg.To = CreateJID(msg.To.Bare, U.RemoteDisplayName)
            msg.RemoveAttribute("from")
            msg.RemoveAttribute("remoteserver")
            U.Send(msg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub SendChatRoomPresence(ByVal pres As protocol.client.Presence, ByVal U As LocalUser)
        Try
            ' Addresses the presence to the room under U.RemoteDisplayName, and removes the
            ' internal "rsid" attribute.
            pres.To = CreateJID(pres.To.Bare, U.RemoteDisplayName)
            pres.RemoveAttribute("rsid")
            U.Send(pres)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ProcessIQ(ByVal iq As protocol.client.IQ, ByVal U As LocalUser)
        Try

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same presence object to each server where the user has a LocalUser, setting From
    ''' to that server's MyJid first. After the loop, From holds the last user's JID.
    ''' </summary>
    Public Sub UserStatusChange(ByVal serverUserID As Long, ByVal e As protocol.client.Presence) Implements IChatModule.UserStatusChange
        Try
            Dim arr() As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnections
            For Each c As RemoteServerConnection In arr
                Dim U As LocalUser = RemoteServerConnectionCollection.GetUser(c.ServerID, serverUserID)
                If IsNothing(U) Then Continue For
                e.From = U.MyJid
                U.Send(e)
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>The host's plug-in change (ReConnect, or the server's plug-in list loaded again after 029 changed the store).</summary>
    Public Sub Reset() Implements IChatModule.Reset
        Try
            ' Both steps share one Try, so if CollectClusterUsers throws, SyncRemoteServers does
            ' not run.
            CollectClusterUsers()
            RActions.SyncRemoteServers()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function GetIdentificationName() As String Implements IChatModule.GetIdentificationName
        Try
            ' Returns Nothing if the lookup throws.
            Return GetMyIdentificationName()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Function GetRemoteServerDetails() As RemoteServerDetails Implements IChatModule.GetRemoteServerDetails
        Try
            Dim d As New DB.SQLite.RSSettings

            Dim r As New RemoteServerDetails
            ' Pairs this server's identification name with the "access_key" setting from SQLite.
            ' The result is Nothing if either read throws.
            r.IdentificationName = GetMyIdentificationName()
            r.AccessKey = d.GetSettingValue("access_key")
            Return r
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Function IsRemoteServerExists(ByVal identificationName As String, ByVal accessKey As String)
        Try
            Dim srv As New DB.SQLite.RSServer
            ' Existence is decided by the access key alone; identificationName is not consulted.
            Dim r As DB.SQLite.RSServerArgs = srv.GetServerByAccessKey(accessKey)
            If Not IsNothing(r) Then Return True
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return False
    End Function

    Public Function GetSyncUsers(ByVal serverID As Long) As Long() Implements IChatModule.GetSyncUsers
        Try
            Dim d As New DB.SQLite.RSUser
            Dim arr As List(Of RSUserArgs) = d.GetUsers(serverID)
            If Not IsNothing(arr) Then
                ' Maps each synced user record to its OM user ID. A Nothing list gives an empty
                ' array, while an exception gives Nothing.
                Return arr.Select(Function(u) u.OMUserID).ToArray
            Else
                Return {}
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Function IsUserConnected(ByVal serverID As Long, ByVal userID As Long) As Boolean Implements IChatModule.IsUserConnected
        Try
            ' A user counts as connected exactly when a LocalUser exists for this server and user
            ' pair. An exception gives False.
            Return Not IsNothing(RemoteServerConnectionCollection.GetUser(serverID, userID))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Private Sub ProcessViewLogRequest(ByVal msg As protocol.client.Message)
        Try
            SendToRemoteServerForSelf(msg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ConvertUserAndSendToRemoteServerForSelf(ByVal msg As protocol.client.Message)
        Try
            ' Needs a sender and a non-zero "rsid". The LocalUser is found by the sender's user
            ' part on that server.
            If IsNothing(msg.From) OrElse Not msg.HasAttribute("rsid") Then Return
            Dim rsid As Long
            Long.TryParse(msg.GetAttribute("rsid"), rsid)
            If rsid = 0 Then Return

            Dim U As LocalUser = RemoteServerConnectionCollection.GetUser(rsid, msg.From.User)
            If IsNothing(U) Then Return
            ' A target other than the user's own server JID is sent as a message to that remote
            ' user by ID. A missing target, or one equal to that JID, is forwarded as the user's
            ' own request.
            If Not IsNothing(msg.To) AndAlso msg.To.Bare <> U.ServerUserJid.Bare Then
                SActions.MessageToRemoteUserByID(U, msg)
            Else
                SendToRemoteServerForSelf(U, msg)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub SendToRemoteServerForSelf(ByVal msg As protocol.client.Message)
        Try
            ' Uses the same gate as the conversion path: a sender and a non-zero "rsid". It never
            ' rewrites the target.
            If IsNothing(msg.From) OrElse Not msg.HasAttribute("rsid") Then Return
            Dim rsid As Long
            Long.TryParse(msg.GetAttribute("rsid"), rsid)
            If rsid = 0 Then Return

            Dim U As LocalUser = RemoteServerConnectionCollection.GetUser(rsid, msg.From.User)
            If IsNothing(U) Then Return
            SendToRemoteServerForSelf(U, msg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub SendToAllRemoteServersForSelf(ByVal msg As protocol.client.Message)
        Try
            If IsNothing(msg.From) Then Return
            Dim rsids() As Long
            ' A present "rsid" limits the send to that one server, and if it parses to 0, nothing
            ' is sent. Otherwise every connection's server ID is used. Servers where the sender
            ' has no LocalUser are skipped.
            If msg.HasAttribute("rsid") Then
                Dim rsid As Long
                Long.TryParse(msg.GetAttribute("rsid"), rsid)
                If rsid = 0 Then Return
                rsids = {rsid}
            Else
                Dim arr() As RemoteServerConnection = RemoteServerConnectionCollection.GetRemoteServerConnections
                rsids = arr.Select(Function(s) s.ServerID).ToArray
            End If
            Dim user_id As Long = msg.From.User
            For Each id As Long In rsids
                Dim u As LocalUser = RemoteServerConnectionCollection.GetUser(id, user_id)
                If IsNothing(u) Then Continue For
                SendToRemoteServerForSelf(u, msg)
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub SendToRemoteServerForSelf(ByVal U As LocalUser, ByVal msg As protocol.client.Message)
        Try
            If IsNothing(U) Then Return
            ' Changes the message in place. From becomes the user's JID on the remote side, "rsid"
            ' is dropped and remoteserver=1 is set. In the all-servers loop, later sends therefore
            ' get the already-changed object.
            msg.From = U.MyJid
            msg.RemoveAttribute("rsid")
            msg.SetAttribute("remoteserver", 1)
            U.Send(msg)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
