Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets
Imports OM.Packet.protocol
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.stream
Imports DDay.iCal
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports BELREDOR.OMLS
Imports System.Net
Imports System.Web.Services
Imports System.Text
Imports System.Web.UI
Imports BELREDOR

Partial Public Class CSActions
    ''' <summary>
    ''' Routes traffic reaching the central server: raw bytes from connections not yet signed in are
    ''' dispatched by their first character to application-server sign-in, and parsed packets from
    ''' signed-in users are dispatched by packet type, then by presence type, IQ child element or
    ''' message attributes. The message path extracts the mt, dest and cmd attributes and hands them
    ''' to the second ProcessData, which chooses by flag and then by command. Application servers
    ''' join ASCollection through the two login functions, can ask for their peers, and leave
    ''' through Offline_Process. Each entry point logs its exceptions instead of rethrowing them.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    ''' <summary>
    ''' The three date fields start at a fixed early default, and only the user date is readable
    ''' from outside, through the read-only property below.
    ''' </summary>
    Private Shared _serverUserUpdatedDate As DateTime = New DateTime(1900, 1, 1)
    Private Shared _serverGroupUpdatedDate As DateTime = New DateTime(1900, 1, 1)
    Private Shared _serverRefreshDate As DateTime = New DateTime(1900, 1, 1)

    Public Shared ReadOnly Property ServerUserUpdatedDate As DateTime
        Get
            Return _serverUserUpdatedDate
        End Get
    End Property

    ''' <summary>
    ''' The first character of the decoded bytes is an action code and the rest is its payload: 30
    ''' signs in an application server on this connection, 49 a direct application server with no
    ''' connection of its own, and any other code is dropped with no reply.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(asConnection As XmppConnection, b As Byte())
        Dim strTemp As String = BytesToString(b)
        ' This runs before the Try, so an empty payload fails here and the exception reaches the
        ' caller instead of the log.
        Dim index As Short = Convert.ToInt32(Convert.ToChar(Left(strTemp, 1)))
        Try
            ' The code character is stripped, so the login functions receive only the payload.
            strTemp = strTemp.Substring(1)
            Select Case index
                Case 30
                    ApplicationServerLogin(New ApplicationServerLoginArg With {
                        .XConnection = asConnection,
                        .AServer = New ApplicationServer,
                        .Data = strTemp
                    })
                Case 49
                    DirectApplicationServerLogin(New DirectApplicationServerLoginArg With {
                        .AServer = New DirectApplicationServer,
                        .Data = strTemp
                    })
            End Select
        Catch ex As Exception
            AppendFile("*** Error in ProcessAnonymousData (" & strTemp & "): " & ex.Message)
        End Try
    End Sub

    Public Shared Sub ProcessData(user As User, e As Node)
        Dim flag As MESSAGE_TYPE
        Dim cmd As CAD
        Try
            ' Packets are matched on their exact runtime type with =, so a subclass of one of the
            ' listed types takes none of these branches.
            Dim ut As Type = e.GetType()
            If ut = GetType(BELREDOR.Packet.protocol.stream.Auth) Then
                ' The user is cast to ApplicationServer here; if it is not one, the cast throws
                ' and the error is only logged.
                Call Login_Process(CType(user, ApplicationServer), DirectCast(e, BELREDOR.Packet.protocol.stream.Auth))

            ElseIf ut = GetType(Presence) Then
                Dim pre As Presence = TryCast(e, Presence)
                'check chatroom 
                If pre.HasTag("x") AndAlso pre.HasAttribute("chatroom") Then
                    ChatRoom.CheckChatRoom(user, pre)
                    Exit Sub
                End If
                Select Case pre.Type
                    'delete user from list to logout
                    Case PresenceType.unavailable
                        If TRACE_LOG Then
                            AppendFile("CSAction-ProcessData: " + pre.ToString())
                        End If
                        ' Sign-outs take one of three routes: leaving a chatroom, a conference
                        ' presence that is relayed on, or otherwise a full logout.
                        If pre.HasAttribute("chatroom") Then
                            ChatRoom.ExitFromChatRoom(user, pre)
                        ElseIf (pre.To IsNot Nothing) AndAlso pre.To.Server.ToString().Contains("conference.") Then
                            pre.Swap()
                            Dim cid As Long
                            ' cid and the user part of the To address after Swap are parsed with
                            ' TryParse, so a missing or non-numeric value becomes 0, and
                            ' localserveronly is set to 1 before the presence is relayed.
                            Long.TryParse(pre.GetAttribute("cid"), cid)
                            Dim userId As Long
                            Long.TryParse(pre.To.User, userId)
                            pre.SetAttribute("localserveronly", 1)
                            SendToOnlineUsers(user, cid, userId, pre)
                        Else
                            UserLogout(user, pre)
                        End If
                    Case PresenceType.subscribe 'user add frnd
                        If pre.To Is Nothing Then
                            ' The application role's notice that a sign-in's connection went before its answer
                            ' (CSConnection.LoginSuccessUser): the user's session is freed as at a sign-out, unless he has a
                            ' connection on the application role by now (signed in again, or a sign-in let in by
                            ' Login_Process whose answer is on its way), which keeps his seat.
                            Dim signedIn = CType(LSUserCollection.GetUser(pre.From.Bare), MultiUser)
                            If (signedIn IsNot Nothing AndAlso signedIn.GetConnectionCount > 0) OrElse UnauthUserCollection.CheckUserIDExists(UserID(pre.From)) Then Exit Sub
                            ' The same presence object, retyped as unavailable, is what UserLogout
                            ' receives.
                            pre.Type = PresenceType.unavailable
                            UserLogout(user, pre)
                        Else
                            AddUserFavorite(user, pre)
                        End If
                    Case PresenceType.unsubscribe 'user remove frnd
                        RemoveUserFavorite(user, pre)
                    Case PresenceType.offline
                        UpdateOfflineStatus(user, pre)
                    ' Every presence type not matched above, including available, is treated as a
                    ' status change.
                    Case Else
                        ChangeStatus(user, pre)
                End Select

            ElseIf ut = GetType(IQ) OrElse ut = GetType(BELREDOR.Packet.protocol.iq.BindIq) OrElse ut = GetType(BELREDOR.Packet.protocol.iq.RosterIq) OrElse ut = GetType(BELREDOR.Packet.protocol.iq.PubsubIq) OrElse ut = GetType(BELREDOR.Packet.protocol.iq.VcardIq) OrElse ut = GetType(BELREDOR.Packet.protocol.advanced.SIIq) Then
                ' The child element, not the IQ subtype, picks the handler; Bind, Roster, Pubsub
                ' and Vcard are tested in that order and the first match wins, each handler
                ' getting a typed IQ built from this one.
                Dim iq As IQ = TryCast(e, IQ)
                If iq.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Bind)() IsNot Nothing Then
                    'bind connection
                    UpdateUserResource(user, New BELREDOR.Packet.protocol.iq.BindIq(iq))
                ElseIf iq.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Roster)() IsNot Nothing Then
                    'get all user detail
                    RosterUsers(user, New BELREDOR.Packet.protocol.iq.RosterIq(iq))
                ElseIf iq.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Pubsub)() IsNot Nothing Then
                    'save user favorite
                    SendClientFavouriteUsers(user, New BELREDOR.Packet.protocol.iq.PubsubIq(iq))
                ElseIf iq.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Vcard)() IsNot Nothing Then
                    Dim vcardRequest As New BELREDOR.Packet.protocol.iq.VcardIq(iq)
                    Select Case iq.Type
                        Case IqType.get
                            If vcardRequest.HasAttribute("dest") Then
                                'request other user vcard
                                SendUserProfiles(user, vcardRequest)
                            Else
                                'request user vcard
                                SendUserProfile(user, vcardRequest)
                            End If


                        Case IqType.set
                            'update user profile
                            UpdateUserProfile(user, vcardRequest)
                        Case IqType.result
                            If Not vcardRequest.Vcard.HasChildElements Then
                                'remove user profile 
                                vcardRequest.Type = IqType.get
                                ' A result with an empty vcard is turned into a get and relayed to
                                ' the online users of the cid group with user id 0, while one with
                                ' content goes to the manager client.
                                SendToOnlineUsers(user, CInt(vcardRequest.GetAttribute("cid")), 0, vcardRequest)
                            Else
                                'update user profile
                                SendToManagerClient(vcardRequest)
                            End If
                        Case Else
                    End Select

                Else
                    ' A file-transfer offer is recognised either by the SIIq type itself or by an
                    ' SI child inside a plain IQ.
                    If iq.GetType.Equals(GetType(BELREDOR.Packet.protocol.advanced.SIIq)) OrElse iq.SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.SI)() IsNot Nothing Then
                        ChatRoom.SendFileRequestToSS(user, iq)
                    ElseIf iq.Query IsNot Nothing AndAlso iq.Query.Namespace = "jabber:iq:register" Then
                        'change password
                        ChangeUserPassword(user, iq)
                    Else
                        If iq.Query IsNot Nothing AndAlso (iq.Query.GetType.Equals(GetType(BELREDOR.Packet.protocol.advanced.ByteStream)) OrElse iq.Query.SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.StreamHost)() IsNot Nothing) Then
                            ChatRoom.SendStreamHostsToOccupants(iq)
                        ElseIf iq.HasTo AndAlso iq.Query IsNot Nothing AndAlso (iq.Query.Namespace = "http://jabber.org/protocol/muc#owner") Then
                            'get form data
                            Select Case iq.Type
                                Case IqType.get
                                    ChatRoom.SendRequestChatRoomForm(user, iq)
                                Case IqType.set
                                    ' A set carrying a destroy element takes no action; only other
                                    ' sets are saved as form data.
                                    If iq.Query.SelectSingleElement("destroy") IsNot Nothing Then
                                    Else
                                        'complete form data
                                        ChatRoom.SaveCharRoomForm(user, iq)
                                    End If
                                Case Else
                            End Select
                        ElseIf TypeOf iq.Query Is BELREDOR.Packet.protocol.iq.Admin Then
                            ' An admin query removes an occupant, using the sender address of the
                            ' IQ.
                            MUC.RemoveOccupant(iq.From, iq)
                        ElseIf iq.SelectSingleElement(Of BELREDOR.Packet.protocol.client.Error)() IsNot Nothing AndAlso iq.SelectSingleElement(Of BELREDOR.Packet.protocol.client.Error)().Type = ErrorType.cancel Then
                            ChatRoom.SendCancelFileToOccupants(iq)
                        End If
                    End If
                End If

            ElseIf ut = GetType(BELREDOR.Packet.protocol.client.Message) Then
                Dim msg As BELREDOR.Packet.protocol.client.Message = DirectCast(e, BELREDOR.Packet.protocol.client.Message)
                Select Case msg.Type
                    Case MessageType.groupchat
                        ChatRoom.SendChatRoomMessage(msg, False)
                    ' data: a client's request the application role forwards here by its command (OtherProcess).
                    Case MessageType.chat, MessageType.normal, MessageType.error, MessageType.headline, MessageType.data
                        Dim dest As String = String.Empty
                        Dim sData As String = String.Empty
                        If msg.HasAttribute("mt") Then
                            flag = CType(msg.GetAttribute("mt"), MESSAGE_TYPE)
                        End If
                        If msg.HasAttribute("dest") Then
                            dest = msg.GetAttribute("dest")
                        End If
                        If msg.HasAttribute("cmd") Then
                            cmd = Convert.ToInt32(msg.GetAttribute("cmd"))
                        End If
                        ' flag is passed on as its number; for example mt="25" with no dest
                        ' attribute becomes a relay of the message to online users.
                        ProcessData(user, flag, dest, cmd, msg)
                    Case Else
                End Select

            End If
        Catch ex As Exception
            AppendLog("*** Error in CSAction-ProcessData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is checked first, and only a flag other than 17, 19, 1, 25 and 21 reaches the
    ''' command dispatch; sData stays Nothing when the message has no body, and the handlers that
    ''' take it receive that.
    ''' </summary>
    Public Shared Sub ProcessData(user As User, flag As UShort, dest As String, cmd As CAD, m As BELREDOR.Packet.protocol.client.Message)
        Dim sData As String
        Try
            If m.Body IsNot Nothing Then sData = m.Body
            Select Case flag
                Case 17
                    SaveOfflineMsg(dest, m)
                Case 19
                    StatusHistoryRequest(user, m)
                Case 1
                    'message to all users
                    If String.IsNullOrEmpty(dest) Then dest = 0
                    SendToAllUsers(dest, m)
                Case 25
                    If m.HasAttribute("dest") Then
                        'send to many users
                        SendToMultipleUsers(user, m)
                    Else
                        Dim userId As Long
                        ' The sender's user part is parsed as the relay's user id; with no From,
                        ' or a non-numeric one, it stays 0.
                        If m.From IsNot Nothing Then
                            Long.TryParse(m.From.User, userId)
                        End If
                        Select Case cmd
                            Case CAD.SendFileComplete, CAD.SendCancelFile
                                ' File-complete and cancel-file commands always relay with user id
                                ' 0, whatever the sender.
                                userId = 0
                        End Select
                        SendToOnlineUsers(user, userId, m)
                    End If
                ' Flag 21 takes no action.
                Case 21
                Case Else
                    Select Case cmd
                        Case 27
                            ' This command only writes a timestamped line to the console and sends
                            ' nothing back.
                            Console.WriteLine($"CS NOOperation - {Now}")

                        Case 28
                            ChangeUserPassword(user, sData)
                        Case 38
                            RequestApplicationServer(user, sData)
                        Case CAD.SEARCH_USER
                            SearchUser(user, sData)
                        Case 32
                            AddUserFavorite(user, sData)
                        Case 33
                            RemoveUserFavorite(user, sData)
                        Case 37
                            UserProfile(user, sData)
                        Case 39
                            CustomGroupProfile(user, sData)
                        Case CAD.OfflineMessage
                            ' The offline-message check works on an OfflineMessage built from the
                            ' requesting user and the dest value.
                            Dim flg As New OfflineMessage(user, dest)
                            CheckOfflineMsgForLU(flg)

                        Case 50
                            SendCompanyLogPath(user)

                        Case 95
                            ChatRoom.UpdateChatRoomToAll(user, m)

                        Case 96
                            ChatRoom.DeleteChatRoom(user, m)

                        Case 58
                            UpdateUserToAll(user, m)

                        Case 59
                            DeleteUserToAll(user, m)

                        Case 60
                            UpdateGroupToAll(user, m)

                        Case 251
                            UpdateClientKey(m.Body)

                        Case 42
                            SaveRegisterKey(m)

                        Case 64
                            UserLastStatus(user, m)

                        Case 72
                            Dim cid As Long
                            ' The same relay as the conference sign-out above: cid parsed as 0
                            ' when missing, then the user part of the To address after Swap is
                            ' passed as the user.
                            Long.TryParse(m.GetAttribute("cid"), cid)
                            m.Swap()
                            SendToOnlineUsers(user, cid, m.To.User, m)

                        Case 77
                            SendExpireNotification(user, m)

                        Case 79
                            ProcessPushNotificationState(m)
                        Case 86
                            ChatRoom.UpateChatroomNotification(m)
                        Case CAD.RequestChatRoom
                            SendChatroomRequest(user, m)
                        Case 87
                            SendPluginDetails(user, m)
                        Case 98
                            IPRangeHelper.SyncIPRange(user, m)
                        Case 99
                            UpdateNetworkID(user, m)
                        Case 104
                            Dim cid As Long
                            ' Commands 104 to 106 share one pattern: the cid attribute, 0 when
                            ' missing or non-numeric, is passed with the message to
                            ' CustomGroupActions.
                            Long.TryParse(m.GetAttribute("cid"), cid)
                            CustomGroupActions.CustomGroupRequest(user, cid, m)
                        Case 105
                            Dim cid As Long
                            Long.TryParse(m.GetAttribute("cid"), cid)
                            CustomGroupActions.AddCustomGroup(user, cid, m)
                        Case 106
                            Dim cid As Long
                            Long.TryParse(m.GetAttribute("cid"), cid)
                            CustomGroupActions.AddCustomGroupUsers(user, cid, m)
                        Case 107
                            IPRangeHelper.Init(False)
                        Case 114
                            ' The room is the bare To address and the sender's id is taken from
                            ' the resource of the From address, not its user part.
                            ChatRoom.SendMessageToAll(m.To.Bare, UserID(m.From.Resource), m)
                        Case 119
                            SendDepartmentUsers(user, m)
                        Case 254
                            ' The body must hold at least four fields separated by "||", as in
                            ' "a||b||c||d" giving a, b, c and d; with fewer the indexing throws
                            ' and the message is only logged, and fields after the fourth are
                            ' ignored.
                            Dim data() As String = Split(m.Body, "||")
                            APICSRouter.Process(data(0), data(1), data(2), data(3))
                        Case 135
                            SendDeviceHistory(user, m)
                        Case 142
                            ChatRoom.SendChatRoomMessage(m, True)
                        Case Else
                    End Select
            End Select

        Catch ex As Exception
            AppendLog("*** Error in CSAction-ProcessData2", ex)
        End Try
    End Sub



    ''' <summary>
    ''' Data is split on "^" into the port and a role name; when no application server is registered
    ''' yet, every user is first marked offline, then the connection is authenticated, taken off the
    ''' anonymous list, attached to the server and its push stream started before the server is
    ''' added to ASCollection and answered with character 31 and its Key.
    ''' </summary>
    Private Shared Function ApplicationServerLogin(applicationArg As ApplicationServerLoginArg) As Boolean
        Dim b = False
        Try
            Dim packet = String.Empty
            ' A Data with no "^" fails at info(1) only after the connection has been authenticated
            ' and attached above, and the function then returns False.
            Dim info = applicationArg.Data.Split("^")
            If ASCollection.GetApplicationServerCount() = 0 Then
                If gTrace Then
                    TraceLog.Write("ApplicationServerLogin-UpdateOnline False to all: " + applicationArg.AServer.Key)
                End If
                MainListener.UpdateUserToOffline()
            End If
            applicationArg.XConnection.Authenticated = True
            AnonymousConnections.Remove(applicationArg.XConnection.AnonymousConnectionId)
            applicationArg.AServer.IPAddress = applicationArg.XConnection.RemoteEndPoint().Address.ToString()
            applicationArg.AServer.Port = info(0)
            applicationArg.AServer.setConnection(applicationArg.XConnection)
            applicationArg.XConnection.StartPushStream()
            If info(1).Equals("MGR") Then
                'temp server
                applicationArg.AServer.IsTempServer = True
            End If

            ASCollection.Add(applicationArg.AServer, info(1))
            applicationArg.AServer.Send(Convert.ToChar(31) & applicationArg.AServer.Key)
            b = True
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return b
    End Function

    ''' <summary>
    ''' Follows the same registration as ApplicationServerLogin but with no connection: the address
    ''' is the local one, and the character 31 answer is fed straight into
    ''' gCSCon.ProcessAnonymousData instead of being sent over a socket.
    ''' </summary>
    Private Shared Function DirectApplicationServerLogin(applicationArg As DirectApplicationServerLoginArg) As Boolean
        Dim b = False
        Try

            Dim packet = String.Empty
            Dim info = applicationArg.Data.Split("^")
            If ASCollection.GetApplicationServerCount() = 0 Then
                If gTrace Then
                    TraceLog.Write("DirectApplicationServerLogin-UpdateOnline False to all: " + applicationArg.AServer.Key)
                End If
                MainListener.UpdateUserToOffline()
            End If
            applicationArg.AServer.IPAddress = gLOCALIPADDRESS
            applicationArg.AServer.Port = info(0)


            ASCollection.Add(applicationArg.AServer, info(1))
            Console.WriteLine($"Login New Direct AS {applicationArg.AServer.IPAddress}:{applicationArg.AServer.Port}=>{applicationArg.AServer.Key}")
            gCSCon.ProcessAnonymousData(StringToBytes(Convert.ToChar(31) & applicationArg.AServer.Key))
            b = True
        Catch ex As Exception
            AppendFile("*** Error in ApplicationServerLogin: " & ex.Message)
        End Try
        Return b
    End Function


    ''' <summary>
    ''' Replies with the other registered servers as lines of address^port^key, leaving out the
    ''' requester itself, matched by address and port, and any server whose key sorts after the
    ''' requester's: a longer key, or one of equal length that compares greater as a string.
    ''' </summary>
    Private Shared Sub RequestApplicationServer(cAServer As ApplicationServer, data As String)
        Try
            Dim serverList As User() = ASCollection.GetApplicationServers()

            Dim cs As ApplicationServer
            Dim sb As New StringBuilder()
            With sb
                Dim i As Integer = 0
                For i = LBound(serverList) To UBound(serverList)
                    Try
                        cs = TryCast(serverList(i), ApplicationServer)

                        If IsNothing(cs) Then
                            Continue For
                        End If
                        If cs.IPAddress = cAServer.IPAddress AndAlso cs.[Port] = cAServer.[Port] Then
                            Continue For
                        End If

                        ' For a requester with key "12": "9" and "11" are listed, while "13" and
                        ' "100" are skipped.
                        If cs.Key.Length = cAServer.Key.Length AndAlso cs.Key > cAServer.Key Then
                            Continue For
                        ElseIf cs.Key.Length > cAServer.Key.Length Then
                            Continue For
                        End If
                        .Append(cs.IPAddress)
                        .Append("^").Append(cs.[Port])
                        .Append("^").Append(cs.Key)
                        .Append(vbLf)
                    Catch ex As Exception
                    End Try
                Next i
            End With
            If sb.Length > 0 Then

                ' The trailing line feed is removed, and when no server qualifies nothing is sent
                ' at all.
                sb.Remove(sb.Length - 1, 1)
                cAServer.Send(XmppPack(MESSAGE_TYPE.MESSAGE_NORMAL, CType(38, CAD), sb.ToString))
            End If
        Catch ex As Exception
            AppendFile("*** Error in RequestApplicationServer: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the whole CompanyCollection, marks a non-temporary server offline in the database,
    ''' then removes the server from ASCollection by key and closes its connection.
    ''' </summary>
    Public Shared Function Offline_Process(cAServer As ApplicationServer) As Boolean
        Dim re = False
        Try
            CompanyCollection.Dispose()
            If Not cAServer.IsTempServer Then
                'update offline on db
                Try
                    gLS.UpdateOnline(cAServer.Key.ToString, False)
                Catch ex As Exception
                    AppendFile("*** Error in AS_Offline_Process: " & ex.Message)
                End Try
            End If
            ASCollection.Remove(cAServer.Key)
            cAServer.CloseConnection()
            re = True
        Catch ex As Exception
            AppendFile("*** Error in AS_Offline_Process: " & ex.Message)
        End Try
        Return re
    End Function

    Private Shared Sub SendCompanyLogPath(aServer As ApplicationServer)
        Try
            Dim path = GetCompanyLogPath()
            ' A null or empty path sends no reply; otherwise the path goes back under command 50.
            If String.IsNullOrEmpty(path) Then Return
            aServer.Send(XmppPack(MESSAGE_TYPE.MESSAGE_NORMAL, CType(50, CAD), path))
        Catch ex As Exception
            AppendFile("SendCompanyLogPath", ex)
        End Try
    End Sub
End Class
