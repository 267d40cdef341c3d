' Runs the link to the contact server: it connects, authenticates with a short control-character
' handshake, and then routes every element the server pushes to locally held users, remote servers
' or sibling connections. On connect it sends character 30 with the listening port and the stored
' key. The first anonymous reply must start with character 31; that sets the shared gCSCONNECTED
' flag and gASKEY and asks the server to JoinTo. Later stream elements are handed to the thread
' pool and dispatched on their exact runtime type, then on the "mt" and "cmd" attributes of
' messages. The shared Sendto* helpers then look recipients up in LSUserCollection. Status changes
' reach listeners through the ContactServer_StatusChange event.
Imports BELREDOR
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.Packet.protocol.stream
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser

''' <summary>
''' Overrides the base connection's connect, send and stream callbacks; nearly every handler wraps
''' its body in Try/Catch, so a malformed element is logged or dropped rather than thrown back into
''' the socket layer.
''' </summary>
Public Class CSConnection
    Inherits CSBaseConnection
    Private Class CSMessage
        Public flag As UShort
        Public dest As String
        Public data() As Byte
        Public decryptData() As Byte
    End Class
    ''' <summary>
    ''' Raised with CONNECTING, CONNECTION_FAILED, CONNECTED, SUCCESS or DISCONNECTED; details is
    ''' empty except on a socket failure, where it carries the SocketError name.
    ''' </summary>
    Public Event ContactServer_StatusChange(s As ConnectionStatus, details As String)
    Private _IsDirectConnection As Boolean
    Public Overridable ReadOnly Property IsDirectConnection As Boolean
        Get
            Return _IsDirectConnection
        End Get
    End Property
    ''' <summary>
    ''' CONNECTING is raised before the base connect is attempted, and CONNECTION_FAILED only when
    ''' the base returns False; an exception is logged and returns False without raising any further
    ''' status.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        Try
            RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTING, "")

            If Not MyBase.Connect() Then
                RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            AppendFile("CSConnection-Connect", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A VB event can only be raised by its declaring class, so derived classes use this wrapper;
    ''' exceptions thrown by listeners are swallowed here.
    ''' </summary>
    Protected Sub RaiseContactServerStatusChange(s As ConnectionStatus, details As String)
        Try
            RaiseEvent ContactServer_StatusChange(s, details)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' First frame of the handshake: character 30, the listening port, "^" and the stored key. For
    ''' example, port 5222 with no key sends chr(30) &amp; "5222^". The reply is parsed by
    ''' ProcessAnonymousData.
    ''' </summary>
    Protected Overloads Overrides Sub ServerConnected(sender As Object)
        Try
            RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTED, "")
            ' A missing key is normalised to empty so the frame always has the "port^key" shape.
            If String.IsNullOrEmpty(gASKEY) Then gASKEY = String.Empty
            Send(StringToBytes(Convert.ToChar(30) & LSConfigure.ListenApplicationServerPort & "^" & gASKEY))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Bytes are dropped silently when there is no underlying user connection yet or after it has
    ''' been cleared.
    ''' </summary>
    Public Overrides Sub Send(b() As Byte)
        Try
            If _userConnection IsNot Nothing Then
                _userConnection.Send(b)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Elements go out as their XML string converted to bytes; with TRACE_LOG on, each one is also
    ''' written to the log first.
    ''' </summary>
    Public Overrides Sub Send(ByVal el As BELREDOR.Packet.protocol.Element)
        Try
            If TRACE_LOG Then AppendFile("Send << " & el.ToString() & vbNewLine)
            Send(StringToBytes(el.ToString()))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stream start, error and end callbacks do nothing here; only individual elements are acted
    ''' on.
    ''' </summary>
    Protected Overrides Sub OnStreamStart(sender As OMConnection, e As BELREDOR.Packet.protocol.Node)

    End Sub
    Protected Overrides Sub OnStreamError(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal ex As System.Exception)

    End Sub

    Protected Overrides Sub OnStreamEnd(sender As OMConnection, e As BELREDOR.Packet.protocol.Node)

    End Sub
    ''' <summary>
    ''' Each element is queued to the thread pool so the parsing thread is not blocked. As a result,
    ''' elements can be processed concurrently and need not finish in arrival order.
    ''' </summary>
    Protected Overrides Sub OnStreamElement(sender As OMConnection, e As BELREDOR.Packet.protocol.Node)
        Try
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessData, e)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Lets other code feed a node through the same queued path; the Nothing sender is never read
    ''' by OnStreamElement.
    ''' </summary>
    Public Sub ProcessStreamElement(e As BELREDOR.Packet.protocol.Node)
        Try
            OnStreamElement(Nothing, e)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles the handshake reply that arrives before authentication; the connection is switched
    ''' to its push stream before the reply is parsed.
    ''' </summary>
    Protected Overrides Sub OnReceived_Anonymous(s As OMConnection, b() As Byte)
        Try
            CType(_userConnection, BELREDOR.OMSockets.XmppConnection).StartPushStream()
            ProcessAnonymousData(b)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Assumes the event args are SocketAsyncEventArgs; any other type throws inside the Try, so
    ''' the flag is still cleared but no status event is raised.
    ''' </summary>
    Protected Overrides Sub OnServerErrorConnecttion(s As Object, e As System.EventArgs)
        Try
            gCSCONNECTED = False
            RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, CType(e, System.Net.Sockets.SocketAsyncEventArgs).SocketError.ToString())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raw bytes after authentication are ignored; all post-login traffic is handled as parsed
    ''' elements in OnStreamElement.
    ''' </summary>
    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)

    End Sub
    ''' <summary>
    ''' Clears the shared connected flag before listeners are told, so handlers of DISCONNECTED
    ''' already see it as False.
    ''' </summary>
    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
        Try
            gCSCONNECTED = False
            RaiseEvent ContactServer_StatusChange(ConnectionStatus.DISCONNECTED, "")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Select Case on GetType compares exact Type objects, so a subclass that is not listed here
    ''' matches no case and the node is dropped without a log entry.
    ''' </summary>
    Private Sub ProcessData(ByVal e As Node)
        Try
            Select Case e.GetType()
                Case GetType(client.Presence)
                    Dim x As Presence = TryCast(e, Presence)
                    ' A "dest" attribute holds ";"-separated user ids to fan the presence out to;
                    ' without it, the presence goes only to the bare To user.
                    If x.HasAttribute("dest") Then
                        SendtoMultiUsers(x.[To].ToString(), x.GetAttribute("dest"), x)
                    Else
                        SendtoSingleUser(CType(e, Presence).[To], e)
                    End If

                ' IQs are routed in a fixed order: "thirduser" goes to the plug-in path, an SI
                ' child goes to the SS side, "dest" fans out, and anything else goes to the single
                ' To user. An IQ without To is dropped.
                Case GetType(client.IQ), GetType(BELREDOR.Packet.protocol.iq.RosterIq), GetType(BELREDOR.Packet.protocol.iq.VcardIq), GetType(BELREDOR.Packet.protocol.iq.PubsubIq), GetType(BELREDOR.Packet.protocol.iq.BindIq)
                    Dim iqEx As IQ = TryCast(e, IQ)
                    If iqEx.[To] IsNot Nothing Then
                        If iqEx.HasAttribute("thirduser") Then
                            PluginAction.SendInternalMessage(iqEx)
                            Return
                        End If
                        ' File-transfer style IQs with an SI child are passed to the SS side whole
                        ' and skip the user lookup.
                        If iqEx.SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.SI)() IsNot Nothing Then
                            ASActions.SendToSS(e)
                            Return
                        End If
                        If iqEx.HasAttribute("dest") Then
                            SendtoMultiUsers(iqEx.[To].ToString(), iqEx.GetAttribute("dest"), iqEx)
                        Else
                            ' A vCard IQ marked "iname2" is given a "useronline" bit saying
                            ' whether the sender's bare JID has a local user, before it is
                            ' delivered.
                            If iqEx.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Vcard)() IsNot Nothing Then
                                If iqEx.HasAttribute("iname2") Then
                                    Dim userExist As Boolean = ASActions.CheckUserExists(iqEx.From.Bare)
                                    iqEx.SetAttribute("useronline", CBit(userExist))
                                End If

                            End If
                            SendtoSingleUser(iqEx.[To], e)
                        End If
                    End If
                ' SIIq elements always go to the SS side, whatever their addressing.
                Case GetType(advanced.SIIq)
                    ASActions.SendToSS(e)
                Case GetType(client.Message)
                    Dim m As Message = CType(e, Message)
                    Select Case m.Type
                        ' Group chat is always fanned out over the "dest" id list, with To
                        ' supplying the server part of each user key.
                        Case BELREDOR.Packet.protocol.client.MessageType.groupchat
                            SendtoMultiUsers(m.[To].ToString(), m.GetAttribute("dest"), CType(e, Message))
                            Exit Select
                        ' For these message types the routing data comes from attributes. If an
                        ' attribute is missing, mt stays 0, cmd stays at its default and dest
                        ' stays "".
                        Case MessageType.chat, MessageType.normal, MessageType.chatlog, MessageType.ChatWithInternalUsers
                            Dim dest As String = ""
                            Dim mt As MESSAGE_TYPE
                            Dim cmd As CAD
                            If CType(e, Message).HasAttribute("mt") Then
                                ' A non-numeric "mt" throws here; the outer Catch logs it and the
                                ' message is not routed.
                                mt = CUShort(CType(e, Message).GetAttribute("mt"))
                            End If
                            If CType(e, Message).HasAttribute("dest") Then
                                dest = CType(e, Message).GetAttribute("dest")

                            End If
                            If CType(e, Message).HasAttribute("cmd") Then
                                cmd = CType(Convert.ToInt32(CType(e, Message).GetAttribute("cmd")), CAD)
                            End If

                            ' For a delayed message the "fdname" attribute is always removed
                            ' before routing; failures inside this block are swallowed so the
                            ' message still reaches ProcessData.
                            If CType(e, Message).SelectSingleElement("delay") IsNot Nothing Then
                                Try
                                    Dim fdn As String = ""
                                    Dim Form_nId As Integer = modCommon.UserID(CType(e, Message).From.ToString())
                                    Dim frUser As MUser = DirectCast(LSUserCollection.GetUser(IIf(String.IsNullOrEmpty(dest), CType(e, Message).To.Bare.ToString(), dest)), MUser)
                                    If CType(e, Message).HasAttribute("fdname") Then fdn = CType(e, Message).GetAttribute("fdname")
                                    If String.IsNullOrEmpty(fdn) Then fdn = Form_nId
                                    CType(e, Message).RemoveAttribute("fdname")
                                Catch ex As Exception

                                End Try

                            End If

                            ' Passes the message to the overload that branches on the mt value
                            ' read above.
                            ProcessData(mt, dest, cmd, CType(e, Message))
                            Exit Select
                        Case MessageType.Login
                            If CType(e, Message).HasAttribute("dest") Then
                                SendtoMultiUsers(m.[To].ToString(), m.GetAttribute("dest"), CType(e, Message))
                            Else
                                ' When no local user matches To, a login message carrying an x
                                ' Event child is stored through the offline-message path for the
                                ' bare To address instead.
                                If Not SendtoSingleUser(m.[To], e) Then

                                    If CType(e, Message).SelectSingleElement(GetType(BELREDOR.Packet.protocol.x.Event)) IsNot Nothing Then

                                        ASActions.ProcessData(Nothing, CTF.Process_OfflineMessage, CType(e, Message).To.Bare.ToString(), 0, CType(e, Message))

                                    End If

                                End If
                            End If
                            Exit Select
                    End Select

            End Select

        Catch ex As Exception
            AppendFile("CSConnection-ProcessData: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each SendToCS overload builds the frame with XmppPack and sends it; failures are swallowed,
    ''' so callers get no signal that nothing was sent.
    ''' </summary>
    Public Sub SendToCS(ByVal mt As MESSAGE_TYPE, ByVal e As Element)
        Try
            Send(XmppPack(mt, e))
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SendToCS(ByVal e As Element)
        Try
            Send(e)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SendToCS(ByVal mt As MESSAGE_TYPE, ByVal dest As String, ByVal e As Element)
        Try
            Send(XmppPack(mt, dest, e))
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SendToCS(ByVal mt As MESSAGE_TYPE, ByVal dest As String, ByVal msg As String)
        Try
            Send(XmppPack(mt, dest, msg))
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SendToCS(ByVal mt As MESSAGE_TYPE, ByVal cmd As CAD)
        Try
            Send(XmppPack(mt, cmd))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Parses the handshake reply. The first character's code is the flag, and the rest up to the
    ''' first ";" is split on "^". For example, chr(31) &amp; "K1^x;y" gives flag 31 and key "K1". A
    ''' Nothing payload or any other flag closes the connection.
    ''' </summary>
    Public Sub ProcessAnonymousData(ByVal bdata() As Byte)
        Try
            If bdata Is Nothing Then
                CloseConnection()
                Return
            End If
            Dim data As String = BytesToString(bdata)
            ' Convert.ToChar of a one-character string yields that character, and ToInt32 turns it
            ' into its character code. An empty payload throws here and is logged.
            Dim flag As Short = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
            Dim dataEx As String = data.Substring(1)
            dataEx = dataEx.Split(";")(0)
            If flag = 31 Then
                Dim spd As String() = dataEx.Split("^")
                ' Marks the socket authenticated and publishes the key; ServerConnected sends this
                ' key on any later reconnect.
                If _userConnection IsNot Nothing Then _userConnection.Authenticated = True
                gCSCONNECTED = True
                gASKEY = spd(0)
                Console.WriteLine(String.Format("Login Success to CS {0}=>{1}", LSConfigure.ListenApplicationServerPort, gASKEY))
                ' Asks the server for JoinTo; Others handles an incoming JoinTo command by
                ' connecting to the remote servers listed in its body.
                SendToCS(BELREDOR.ValvaTec.Commands.MESSAGE_TYPE.Information, CAD.JoinTo)
                RaiseEvent ContactServer_StatusChange(ConnectionStatus.SUCCESS, "")

            Else
                gCSCONNECTED = False
                CloseConnection()
            End If

        Catch ex As Exception
            AppendFile("ProcessAnonymousData-CSConnection", ex)

        End Try
    End Sub
    ''' <summary>
    ''' Second-stage routing on the message's mt value. Unlisted values, and Login, do nothing; only
    ''' Information goes on to the per-command handlers in Others.
    ''' </summary>
    Private Sub ProcessData(ByVal flag As UShort, ByVal dest As String, ByVal cmd As CAD, ByVal m As Message)
        Try
            Dim data As String = String.Empty
            ' A message without a body is treated as having empty data, so the command handlers
            ' can split it safely.
            If m.Body IsNot Nothing Then data = m.Body

            Select Case flag

                Case MESSAGE_TYPE.ChatWithInternalUsers

                    SendtoSingleUser(MESSAGE_TYPE.ChatWithInternalUsers, dest, m)
                Case MESSAGE_TYPE.ChatWithMultiInternalUsers

                    ' Here dest holds full user keys separated by ";", not numeric ids, so the
                    ' key-based overload is used.
                    SendtoMultiUsers(MESSAGE_TYPE.ChatWithInternalUsers, dest, m)

                Case MESSAGE_TYPE.Login

                Case MESSAGE_TYPE.ChatWithMultiInternalUsersWithLogFile

                    ' Despite the name, delivery is left entirely to
                    ' MessageHandler.ProcessElement, which is given the whole message.
                    SendtoMultiUsersWithLog(MESSAGE_TYPE.ChatWithInternalUsers, dest, m)
                Case MESSAGE_TYPE.ChatWithMultiInternalUsersWithDestAttribute

                    SendtoMultiUsers(m.[To].ToString(), m.GetAttribute("dest"), m)
                ' This flag delivers only to the single user named by dest, and only if that user
                ' has a live connection.
                Case MESSAGE_TYPE.ChatWithMultiInternalUsersWithActivityLog

                    SendtoSingleUser(MESSAGE_TYPE.Information, dest, m)

                Case MESSAGE_TYPE.Information
                    Others(dest, cmd, data, m)
            End Select
        Catch ex As Exception
            AppendFile("*** Error in Process Data From Chatserver (" & flag & "_" & dest & "): " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches Information messages on their "cmd" value; commands not listed are ignored, and
    ''' any handler exception is logged here.
    ''' </summary>
    Private Sub Others(ByVal dest As String, ByVal cmd As CAD, ByVal data As String, ByVal m As Message)
        Try
            Select Case cmd
                Case CAD.UserLoginSucceed
                    LoginSuccessUser(dest, data, m)
                Case CAD.PresenceUserLogin
                    ProcessUserPresence(dest, data, m)
                Case CAD.UserLoginFail
                    ' Login failures pass up to three extra "arg" attributes along to the waiting
                    ' connection.
                    LoginFailUser(dest, data, m.GetAttribute("arg1"), m.GetAttribute("arg2"), m.GetAttribute("arg3"))
                Case CAD.JoinTo
                    ConnecToRemoteApplicationServers(data)

                Case CAD.DeleteGroup
                    RequestDeleteChatRoom(m)
                ' These commands are forwarded unchanged to the bare To user (46: the statuses of the roster's users,
                ' 87: the plug-ins granted to the user).
                Case CAD.IQVcard, CAD.IQGroups, CAD.IQCreateGroup, CAD.IQPrivacy, CAD.IQBlock, CAD.IQSignup, CAD.IQPresence, CAD.JoinGroup, CAD.IQRoster, 46, 87
                    SendtoSingleUser(m.[To], m)
                Case CAD.RequestChatRoom
                    RequestChatRoom(m)
                Case CAD.UpdateConfig
                    ' Configuration updates are forwarded unchanged to both sibling connections,
                    ' LS first and then SS.
                    gLSCon.Send(m)
                    gSSCon.Send(m)
                ' Presence-style online and offline notices are delivered to connected users, and
                ' the rest go to the log server.
                Case CAD.UserOnline, CAD.UserOffline
                    SendtoMultiUsersWithActivityLog(m)

                ' A JoinedGroup notice makes this server sign off its own copy of the user named
                ' by To, limited to the session in "sid".
                Case CAD.JoinedGroup
                    SignoffInactiveUser(m)
                Case CAD.PresenceUpdate, CAD.GroupPresenceUpdate, CAD.StatusUpdate
                    SendtoMultiUsers(m.[To].ToString(), m.GetAttribute("dest"), m)
                ' Completes the stream login of a connection still waiting under dest; if no such
                ' connection exists the cast yields Nothing, the call throws and the error is
                ' logged.
                Case CAD.LoginSuccessToUser
                    DirectCast(UnauthUserCollection.GetUser(dest), UnauthUser).Send(New BELREDOR.Packet.protocol.stream.Success())

                Case CAD.ServerSwitchOver
                    RemoteServerLogin(dest, data, m)
            End Select

        Catch ex As Exception
            AppendFile("CS Connection-Others", ex)

        End Try
    End Sub
    ''' <summary>
    ''' A dest containing "@" names an already registered user key; otherwise it names a connection
    ''' still waiting in UnauthUserCollection, which also receives the three extra args.
    ''' </summary>
    Private Sub LoginFailUser(ByVal dest As String, ByVal data As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "", Optional ByVal arg3 As String = "")
        Try
            If dest.Contains("@") Then
                DirectCast(LSUserCollection.GetUser(dest), MultiUser).UserAuthenticatedFail(data)
            Else
                DirectCast(UnauthUserCollection.GetUser(dest), UnauthUser).UserAuthenticatedFail(data, arg1, arg2, arg3)

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Promotes a waiting connection to a registered user. The body is "^"-separated: field 0 is
    ''' the cid, 1 the user id, 2 the register key, and 4, 14 and 22 are used when the user is
    ''' created. Field 48, when present, is the device id.
    ''' </summary>
    Private Sub LoginSuccessUser(ByVal dest As String, ByVal data As String, ByVal m As Message)
        Try
            Dim splData As String() = data.Split("^")
            Dim splLen As Int16 = splData.Length
            Dim isSync As Boolean = m.HasAttribute("sync")
            ' Needs at least three fields; a shorter body throws here and is logged by the outer
            ' Catch before any state changes.
            Dim RegisterKey As String = splData(2)
            Dim MobileKey As String = String.Empty
            Dim MessageOfflineCount As Short
            Dim NetworkID As Short
            If m.HasAttribute("mobilekey") Then
                MobileKey = m.GetAttribute("mobilekey")
            End If
            If TRACE_LOG Then AppendFile("*** LoginSuccessUser: " & splData(1) & ", " & splData(4) & ", " & dest)

            ' Sync logins use a separate key space: register key "abc" becomes "Tabc".
            If isSync Then
                RegisterKey = String.Format("T{0}", RegisterKey)
            End If
            Dim usr As UnauthUser
            usr = DirectCast(UnauthUserCollection.GetUser(dest), UnauthUser)
            Dim mulUser As MultiUser = DirectCast(LSUserCollection.GetUser(RegisterKey), MultiUser)
            ' If the waiting connection is gone, an existing user with zero connections has its
            ' signout timer stopped and runs the offline process. When no user exists at all, the
            ' server is sent a subscribe presence carrying the cid.
            If usr Is Nothing Then
                If TRACE_LOG Then AppendFile("*** LoginSuccessUser-UnauthUserCollection Nothing: " & dest)
                If mulUser IsNot Nothing Then
                    If TRACE_LOG Then AppendFile("*** LoginSuccessUser-mulUser.GetConnectionCount: " & dest & ", " & mulUser.GetConnectionCount)
                    If mulUser.GetConnectionCount = 0 Then
                        mulUser.StopSignoutTimer()
                        ASActions.Offline_Process(mulUser, False, 0, mulUser.NetworkID, mulUser.IsMobileClient, mulUser.DeviceID)
                    End If
                Else
                    Dim p As New BELREDOR.Packet.protocol.client.Presence With {.From = CreateJID(RegisterKey), .Type = BELREDOR.Packet.protocol.client.PresenceType.subscribe}
                    p.SetAttribute("cid", splData(0))
                    Send(p)

                End If
                Return

            End If
            ' From here on the same XmppConnection object moves from the unauthenticated holder
            ' into the MultiUser.
            Dim xUser As XmppConnection = usr.GetConnection
            Try
                If mulUser Is Nothing Then
                    ' A new user needs at least 23 fields, because field 22 is compared with "1";
                    ' an exception in this block is logged, and the second block still runs.
                    mulUser = LSUserCollection.Add(CLng(Val(splData(0))), isSync, CLng(Val(splData(1))), RegisterKey, splData(4), splData(14), splData(22).Equals("1"))
                Else
                    mulUser.C_Id = CInt(Val(splData(0)))
                    mulUser.User_Id = CLng(Val(splData(1)))
                    mulUser.Key = RegisterKey

                    ' When a mobile key is given, the matching push-notification connection's
                    ' pending message count is carried into UserAuthenticated; if there is no
                    ' match the count stays 0.
                    If Not String.IsNullOrEmpty(MobileKey) Then
                        Dim connections As XmppConnection() = mulUser.GetAllConnections()
                        For Each conn As XmppConnection In connections
                            Select Case conn.GetType()
                                Case GetType(IOSPushNotificationConnection), GetType(AndroidPushNotificationConnection), GetType(AndroidPushNotificationConnectionNew)
                                    Dim pconn As PushNotificationConnection = DirectCast(conn, PushNotificationConnection)
                                    If (pconn.MobileKey = MobileKey) Then
                                        MessageOfflineCount = pconn.MessageCount
                                        Exit For
                                    End If
                            End Select

                        Next
                    End If

                End If
                mulUser.UserStatus = ShowType.NONE

                If m.HasAttribute("rsid") Then
                    ' Long.TryParse writes 0 back to RemoteServerID when "rsid" is not a number.
                    Long.TryParse(m.GetAttribute("rsid"), mulUser.RemoteServerID)
                End If
                If m.HasAttribute("ismob") Then
                    xUser.IsMobileClient = CBitToBoolean(m.GetAttribute("ismob"))
                    m.RemoveAttribute("ismob")
                End If

            Catch ex As Exception
                AppendFile(ex)
            End Try

            Try


                ' NetworkID stays 0 unless an "nid" attribute parses; "tclient" is set only when
                ' "nid" is present.
                If m.HasAttribute("nid") Then
                    Short.TryParse(m.GetAttribute("nid"), NetworkID)
                    m.SetAttribute("tclient", CBitToBoolean(CStr(xUser.IsTerminalClient)))
                End If

                xUser.NetworkID = NetworkID
                If splLen > 48 Then
                    xUser.DeviceID = splData(48)
                End If
                xUser.SetLastActiveTime()
                ' The connection is detached from the waiting holder before it is attached to the
                ' user, so it is never owned by both.
                usr.RemoveConnection(xUser)
                mulUser.setConnection(xUser)
                mulUser.IsTerminalClient = xUser.IsTerminalClient

                mulUser.SetNetworkID(NetworkID, xUser.SessionId, , , xUser.DeviceID, xUser.IsMobileClient, xUser.IsTerminalClient)

                If TRACE_LOG Then AppendFile("LoginSuccessUser-Connection Key: " & mulUser.User_Id & "," & mulUser.Display_Name & ", Count: " & mulUser.GetConnectionCount & ", SID: " & xUser.SessionId)
                ' The waiting entry is removed only after the connection has moved; Remove is
                ' keyed by the same dest used in the lookup.
                UnauthUserCollection.Remove(dest)
                usr = Nothing
                ' Field 14 is blanked in the string handed to UserAuthenticated; it was needed
                ' only when creating the user above.
                splData(14) = String.Empty
                mulUser.UserAuthenticated(xUser, String.Join("^", splData), MessageOfflineCount)
            Catch ex As Exception
                AppendFile(ex)
            End Try
        Catch ex As Exception
            AppendFile("LoginSuccessUser", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Signs off the user named by the bare To address, limited to the session in the "sid"
    ''' attribute.
    ''' </summary>
    Private Sub SignoffInactiveUser(ByVal m As Message)
        Try
            SignoffInactiveUser(m.[To].Bare, m.GetAttribute("sid"))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An unknown key is ignored. Otherwise the register key is cleared and connections are closed
    ''' for sessionID, which defaults to empty.
    ''' </summary>
    Public Shared Sub SignoffInactiveUser(ByVal key As String, Optional ByVal sessionID As String = "")
        Try
            Dim multiUser As MultiUser = DirectCast(LSUserCollection.GetUser(key), MultiUser)
            If multiUser Is Nothing Then Return

            multiUser.RegisterKey = String.Empty
            multiUser.CloseConnections(sessionID)
        Catch ex As Exception
            AppendFile(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Unpacks a batched presence list for the bare To user. Entries are "|"-separated, and each
    ''' has "^" fields: JID, show, escaped status, photo hash, then optional nid and tclient. With
    ''' "minify" set, the message is forwarded as is.
    ''' </summary>
    Private Shared Sub ProcessUserPresence(ByVal dest As String, ByVal data As String, ByVal m As Message)
        Try

            Dim splData As String() = data.Split("|")
            Dim sp As String()
            Dim sID As String = m.GetAttribute("sid")
            Dim isMinify As Boolean = m.HasAttribute("minify")
            Dim p As Presence
            ' Presence for a user not held in LSUserCollection is dropped.
            Dim toUser As BELREDOR.OMUser.User = LSUserCollection.GetUser(m.[To].Bare.ToString())
            If toUser Is Nothing Then Return
            If isMinify Then

                toUser.Send(m)
            Else


                For Each pData As String In splData
                    sp = pData.Split("^")
                    p = New Presence()

                    p.From = CreateJID(sp(0))
                    p.[To] = m.[To]
                    ' A show of "Available" or "F" becomes a subscribe presence shown as
                    ' Available. Any other value gives an available presence whose show is parsed
                    ' by name; an unknown or empty value leaves it NONE.
                    If sp(1) = BELREDOR.Packet.protocol.client.ShowType.Available.ToString() OrElse sp(1).Equals("F") Then
                        p.Type = BELREDOR.Packet.protocol.client.PresenceType.subscribe
                        p.Show = BELREDOR.Packet.protocol.client.ShowType.Available
                    Else
                        p.Type = BELREDOR.Packet.protocol.client.PresenceType.available
                        p.Show = BELREDOR.Packet.protocol.client.ShowType.NONE
                        Try

                            If Not String.IsNullOrEmpty(sp(1)) Then
                                p.Show = System.Enum.Parse(GetType(BELREDOR.Packet.protocol.client.ShowType), sp(1))
                            End If
                        Catch ex As Exception
                            'Do nothing.
                        End Try

                    End If
                    ' Needs at least four fields per entry; a short entry throws and the outer
                    ' Catch abandons the remaining entries.
                    p.Status = PresenceReverseReplaceData(sp(2))
                    If Not String.IsNullOrEmpty(sID) Then p.SetAttribute("sid", sID)
                    ' A non-empty photo field adds a vCard update child carrying that hash.
                    If Not String.IsNullOrEmpty(sp(3)) Then
                        Dim vCardUpdate As New x.VcardUpdate()
                        vCardUpdate.Photo = sp(3)
                        p.AddChild(vCardUpdate)
                    End If
                    ' Network id and terminal flag are copied only when the IP-range feature is on
                    ' and the entry has the extra fields.
                    If gIsEnabledIPRange AndAlso sp.Length > 4 Then
                        p.SetAttribute("nid", sp(4))
                        If sp.Length > 5 Then
                            p.SetAttribute("tclient", sp(5))
                        End If
                    End If

                    toUser.Send(p)

                Next
            End If

        Catch ex As Exception
            AppendFile("ProcessUserPresence", ex)

        End Try
    End Sub
    ''' <summary>
    ''' Reverses the escaping that lets status text contain the list separators: "&gt;K&gt;" becomes
    ''' "^" and "&gt;P&gt;" becomes "|", so "a&gt;P&gt;b" gives "a|b". A Nothing input returns "".
    ''' </summary>
    Private Shared Function PresenceReverseReplaceData(ByVal msg As String) As String
        Try
            If msg Is Nothing Then Return ""

            Return msg.Replace(">K>", "^").Replace(">P>", "|")
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds a chatlog request for offline messages addressed to To, carrying the cid and sid and
    ''' copying the two file-download flags when present.
    ''' </summary>
    Public Shared Sub RequestOfflineMessage(ByVal m As client.Message)
        Try

            Dim lsMsg As New Message() With {.Type = MessageType.chatlog}
            lsMsg.SetAttribute("mt", CInt(MESSAGE_TYPE.Information))
            lsMsg.SetAttribute("cmd", CInt(CAD.OfflineMessage))
            lsMsg.SetAttribute("dest", m.[To].ToString())
            lsMsg.SetAttribute("cid", m.GetAttribute("cid"))
            lsMsg.SetAttribute("sid", m.GetAttribute("sid"))

            If m.HasAttribute("downloadofflinefile") Then
                lsMsg.SetAttribute("downloadofflinefile", 1)

            End If
            If m.HasAttribute("nofiledownload") Then
                lsMsg.SetAttribute("nofiledownload", 1)

            End If

            ' While the LS connection exists but has not authenticated, the request is parked
            ' under the "LSCON_AUTH" task key. Otherwise it is sent now, which includes the case
            ' where there is no LS connection at all.
            If (gLSCon.GetConnection() IsNot Nothing AndAlso Not gLSCon.GetConnection.Authenticated) Then
                ToDoTask.Add("LSCON_AUTH", lsMsg, Nothing, Nothing, False)
            Else
                ASActions.SendToLS(lsMsg)
            End If
        Catch ex As Exception
            AppendFile("RequestOfflineMessage", ex)

        End Try
    End Sub
    Private Shared Sub RequestChatRoom(ByVal m As Message)
        Try

            ' Unless "noofflinefile" is set, offline messages are requested under OfflineLock, so
            ' this request is serialised with other code holding that lock.
            If Not m.HasAttribute("noofflinefile") Then
                SyncLock ASActions.OfflineLock
                    RequestOfflineMessage(m)
                End SyncLock
                ' And the files the server keeps for the user (SSActions.AcceptOfflineFile).
                SSActions.SendOfflineFiles(m.[To])


            End If
            ' The cid attribute is removed before the message is forwarded to the bare To user.
            m.RemoveAttribute("cid")
            SendtoSingleUser(m.[To], m)

        Catch ex As Exception
            AppendFile("RequestChatRoom", ex)

        End Try
    End Sub
    Private Shared Sub RequestDeleteChatRoom(ByVal m As Message)
        Try
            ASActions.SendToLS(m)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The body holds one remote server per LF-separated line as three "^"-separated fields, the
    ''' second being an integer. Each server is registered under its Key and then connected.
    ''' </summary>
    Private Shared Sub ConnecToRemoteApplicationServers(ByVal data As String)
        Try

            Dim dataArr() As String = Split(data, vbLf)
            Console.WriteLine("Remote LS: " & data)
            Dim singleData() As String
            Dim rLS As BELREDOR.VelneLix.RemoteAS
            For Each d As String In dataArr
                singleData = d.Split("^")
                ' A malformed line throws out of the loop, so the lines after it are not
                ' processed.
                rLS = New BELREDOR.VelneLix.RemoteAS(singleData(0), CInt(singleData(1)), singleData(2))

                RemoteASCollection.Add(rLS.Key, rLS)
                rLS.Connect()
            Next

        Catch ex As Exception
            AppendFile("*** Error in ConnecToRemoteApplicationServers: " & ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Looks the user up by full key and sends only when the user has at least one live connection;
    ''' mType is not read.
    ''' </summary>
    Public Shared Function SendtoSingleUser(ByVal mType As MESSAGE_TYPE, ByVal destUser As String, ByVal m As Message) As Boolean
        Try
            Dim usr As MultiUser = DirectCast(LSUserCollection.GetUser(destUser), MultiUser)
            If usr IsNot Nothing Then
                If usr.GetConnectionCount > 0 Then
                    usr.Send(m)
                End If
            End If

        Catch ex As Exception
            AppendFile("*** Error in SendtoSingleUser: " & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Looks the user up by bare JID and sends regardless of connection count. It returns True only
    ''' when the user exists; the Login branch in ProcessData relies on False to fall back to
    ''' offline storage.
    ''' </summary>
    Public Shared Function SendtoSingleUser(ByVal toU As Jid, ByVal e As BELREDOR.Packet.protocol.Element) As Boolean
        Try
            If toU Is Nothing Then Return False
            Dim usr As MultiUser = DirectCast(LSUserCollection.GetUser(toU.Bare.ToString), MultiUser)
            If usr IsNot Nothing Then

                usr.Send(e)
                Return True
            End If
            Return False
        Catch ex As Exception
            Console.WriteLine("SendtoSingleUser-Error send: " & ex.Message)
            AppendFile("*** Error in SendtoSingleUser: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Fans out to ";"-separated numeric ids under serverKey. "dest" and "to" are removed first, so
    ''' each recipient gets the same cleaned element.
    ''' </summary>
    Public Shared Function SendtoMultiUsers(ByVal serverKey As String, ByVal destUsers As String, ByVal e As Element) As Boolean
        Try
            Dim arr As String() = destUsers.Split(";")
            e.RemoveAttribute("dest")
            e.RemoveAttribute("to")
            Dim userID As Int64
            For Each uid As String In arr
                userID = Nothing
                Int64.TryParse(uid, userID)
                ' Non-numeric ids leave userID at 0, so they are skipped along with 0 itself; for
                ' example, "12;abc;0;7" reaches users 12 and 7 only.
                If userID <> Nothing Then


                    SendtoSingleUser(CreateJID(FormatUserKey(serverKey, userID)), e)

                End If
            Next


        Catch ex As Exception
            AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Each ";"-separated entry is already a full user key. Only users with a live connection
    ''' receive the message, and a failure for one user does not stop the rest.
    ''' </summary>
    Public Shared Function SendtoMultiUsers(ByVal mType As MESSAGE_TYPE, ByVal destUsers As String, ByVal m As Message) As Boolean
        Try

            Dim arr As String() = destUsers.Split(";")
            Dim usr As MultiUser

            For Each uid As String In arr
                Try


                    usr = DirectCast(LSUserCollection.GetUser(uid), MultiUser)
                    If usr IsNot Nothing Then
                        If usr.GetConnectionCount > 0 Then
                            usr.Send(m)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Delivery is left entirely to MessageHandler.ProcessElement; neither mType nor destUsers is
    ''' read.
    ''' </summary>
    Public Shared Function SendtoMultiUsersWithLog(ByVal mType As MESSAGE_TYPE, ByVal destUsers As String, ByVal m As Message) As Boolean
        Try
            MessageHandler.ProcessElement(Nothing, Nothing, m)

        Catch ex As Exception
            AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With "dest", ids come from that attribute and the bare To gives the key prefix. Without it,
    ''' ids come from To's user part and its server. For example, To "5;9@srv" targets the keys
    ''' built from ("srv", 5) and ("srv", 9).
    ''' </summary>
    Public Shared Function SendtoMultiUsersWithActivityLog(ByVal m As Message) As Boolean
        Try
            Dim dest As String() = Nothing
            Dim destBare As String
            Dim userKey As String
            If m.HasAttribute("dest") Then
                dest = m.GetAttribute("dest").Split(";")
                destBare = m.[To].Bare
                m.RemoveAttribute("dest")
                m.RemoveAttribute("to")
            Else
                dest = m.[To].User.Split(";")
                destBare = m.[To].Server
            End If

            Dim usr As MultiUser
            For Each d As String In dest
                Try

                    ' CLng throws on a non-numeric id; the inner Catch skips just that recipient.
                    userKey = FormatUserKey(destBare, CLng(d))
                    usr = DirectCast(LSUserCollection.GetUser(userKey), MultiUser)
                    ' To is rewritten for each recipient, so every send and log entry carries that
                    ' recipient's own address.
                    m.[To] = CreateJID(userKey)
                    If usr IsNot Nothing AndAlso usr.GetConnectionCount > 0 Then

                        usr.Send(m)
                    Else
                        ' Recipients that are absent or have no connection are handed to the log
                        ' server instead.
                        SendToLogServer(m)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Same addressing rules as SendtoMultiUsersWithActivityLog; recipients who cannot be reached
    ''' go through the offline-message path tagged UserOnline, with usr possibly Nothing.
    ''' </summary>
    Public Shared Sub UpdateClient(ByVal m As Message)
        Try
            Dim dest As String() = Nothing
            Dim destBare As String
            Dim userKey As String
            If m.HasAttribute("dest") Then
                dest = m.GetAttribute("dest").Split(";")
                destBare = m.[To].Bare
                m.RemoveAttribute("dest")
                m.RemoveAttribute("to")
            Else
                dest = m.[To].User.Split(";")
                destBare = m.[To].Server
            End If

            Dim usr As MultiUser
            For Each d As String In dest
                Try

                    userKey = FormatUserKey(destBare, CLng(d))
                    usr = DirectCast(LSUserCollection.GetUser(userKey), MultiUser)
                    ' To is rewritten for each recipient before it is sent or passed to the
                    ' offline path.
                    m.[To] = CreateJID(userKey)
                    If usr IsNot Nothing AndAlso usr.GetConnectionCount > 0 Then
                        usr.Send(m)
                    Else
                        ASActions.ProcessData(usr, CTF.Process_OfflineMessage, userKey, BELREDOR.ValvaTec.Commands.CAD.UserOnline, m)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in UpdateClient", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a waiting connection into an authenticated remote server link. Field 0 of the body is
    ''' the identification name and field 1 the access key, which is also its key in RSCollection.
    ''' </summary>
    Private Sub RemoteServerLogin(ByVal dest As String, ByVal data As String, ByVal m As Message)
        Try
            Dim msg As String = String.Empty
            Dim splData As String() = data.Split("^")
            Dim usr As UnauthUser = DirectCast(UnauthUserCollection.GetUser(dest), UnauthUser)
            ' A dest with no waiting connection is ignored.
            If usr Is Nothing Then Return
            Dim xUser As XmppConnection = usr.GetConnection
            xUser.Authenticated = True
            usr.RemoveConnection(xUser)
            UnauthUserCollection.Remove(dest)

            Dim rsUser As RemoteServer = New RemoteServer() With {.IPAddress = GetIPV4Address(xUser.RemoteEndPoint.Address), .IdenticationName = splData(0), .AccessKey = splData(1), .Key = splData(1), .Authenticated = True}
            rsUser.setConnection(xUser)
            RSCollection.Add(rsUser, splData(1))
            ' The parser is reset before Success is sent, so whatever the peer sends after Success
            ' is parsed as a fresh XMPP stream rather than a continuation of the old one.
            xUser.ResetStreamParser()
            xUser.Send(New BELREDOR.Packet.protocol.stream.Success)

        Catch ex As Exception
            AppendFile(ex)

        End Try
    End Sub
End Class
