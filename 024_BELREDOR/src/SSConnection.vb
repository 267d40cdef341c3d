' Keeps an outbound link to a switching server. The base class picks a host and port from
' configuration, alternating between two option entries on successive attempts, and opens a socket
' whose events it wires to the derived class. Progress surfaces only through the status event:
' CONNECTING, then CONNECTED when the socket opens and a key prefixed with character code 30 is
' sent, then SUCCESS once the first reply begins with character code 31. After that, parsed stream
' elements go to the thread pool and are routed by type and by their mt and cmd attributes, either
' to local users, to offline handling or to a remote server. Nearly every method catches its own
' exceptions, so failures show up as log lines or not at all.
Imports BELREDOR
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMUser
Imports BELREDOR.Packet
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.OMLS.OMClientSockets
Imports BELREDOR.OMSockets
Imports BELREDOR.OMLS
Imports BELREDOR.OMOutputLogger

Public Class SSConnection
    Inherits SSBaseConnection

    ''' <summary>
    ''' Each connection attempt reports its progress through this event; the return value of
    ''' Connect only tells whether the attempt was started.
    ''' </summary>
    Event SwithcingServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)
    Private _IsDirectConnection As Boolean

    Public Overridable ReadOnly Property IsDirectConnection As Boolean
        Get
            Return _IsDirectConnection
        End Get
    End Property

    ''' <summary>
    ''' CONNECTING is raised before the base opens the socket, and CONNECTION_FAILED only when the
    ''' base setup threw. If anything here throws, the empty Catch lets the function end with its
    ''' default False and no failure event.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        Try
            RaiseEvent SwithcingServer_StatusChange(ConnectionStatus.CONNECTING, "")
            If MyBase.Connect() = False Then
                RaiseEvent SwithcingServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, "")
                Return False
            End If
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Derived classes need this wrapper because Visual Basic allows RaiseEvent only inside the
    ''' class that declares the event.
    ''' </summary>
    Protected Sub RaiseSwithcingServerStatusChange(s As ConnectionStatus, details As String)
        Try
            RaiseEvent SwithcingServer_StatusChange(s, details)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs when the socket reports Connected. The first data sent is character code 30 followed by
    ''' gASKEY, and the reply is judged in ProcessAnonymousData.
    ''' </summary>
    Protected Overrides Sub ServerConnected(sender As Object)
        Try
            RaiseEvent SwithcingServer_StatusChange(ConnectionStatus.CONNECTED, "")
            Send(Func.StringToBytes(Convert.ToChar(30) & gASKEY))
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Send(ByVal b As Byte())
        Try
            ' When no connection has been set yet, the bytes are dropped without notice.
            If Not _userConnection Is Nothing Then _userConnection.Send(b)
        Catch ex As Exception
        End Try
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        Try
            ' Unlike the byte overload there is no null check here; a missing connection throws
            ' and the exception is swallowed.
            _userConnection.Send(s)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Send(ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            ' The element is serialized with ToString and goes through the string overload.
            Send(e.ToString())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stream start, error and end raise no status change; only DISCONNECTED from onDisconnected
    ''' reports loss of the link.
    ''' </summary>
    Protected Overrides Sub OnStreamStart(ByVal sender As OMSockets.OMConnection, ByVal e As protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamError(ByVal sender As OMSockets.OMConnection, ByVal ex As System.Exception)

    End Sub

    Protected Overrides Sub OnStreamEnd(ByVal sender As OMSockets.OMConnection, ByVal e As protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamElement(ByVal sender As OMSockets.OMConnection, ByVal e As protocol.Node)
        Try
            ' Routing is moved off the socket's thread. Pool work items can run concurrently, so
            ' two elements are not guaranteed to be handled in arrival order.
            ThreadPool.QueueUserWorkItem(AddressOf ProcessData, e)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets other code feed an element in as if it had been received; the sender is passed as
    ''' Nothing, which ProcessData never reads.
    ''' </summary>
    Public Sub ProcessStreamElement(ByVal e As protocol.Node)
        Try
            OnStreamElement(Nothing, e)
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(s As OMSockets.OMConnection, b As Byte())
        Try
            ' The cast assumes the connection is an XmppConnection; if it is not, the cast throws
            ' and the handshake reply is never checked.
            CType(_userConnection, XmppConnection).StartPushStream()
            ProcessAnonymousData(b)
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnServerErrorConnecttion(s As Object, e As System.EventArgs)
        Try
            ' Reports the socket error name as details. Any EventArgs that is not a
            ' SocketAsyncEventArgs fails the cast, and then no failure event is raised.
            RaiseEvent SwithcingServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, CType(e, SocketAsyncEventArgs).SocketError.ToString)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raw bytes after the handshake are ignored; only parsed elements arriving through
    ''' OnStreamElement are routed.
    ''' </summary>
    Protected Overrides Sub OnReceived(s As OMSockets.OMConnection, b As Byte())

    End Sub

    Protected Overrides Sub onDisconnected(s As OMSockets.OMConnection, e As System.EventArgs)
        Try
            RaiseEvent SwithcingServer_StatusChange(ConnectionStatus.DISCONNECTED, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dispatch compares exact runtime types, so a subclass of Message or IQ matches none of the
    ''' branches unless it is one of the listed types. In the chat case, a missing mt or cmd
    ''' attribute leaves flag or cmd at the enum value 0, because the locals start uninitialized.
    ''' </summary>
    Private Sub ProcessData(ByVal e As BELREDOR.Packet.protocol.Node)
        Dim etype As Type
        Dim flag As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE
        Dim cmd As BELREDOR.ValvaTec.Commands.CAD
        Dim dest As String
        Dim mChatID As String
        Dim cm As BELREDOR.Packet.protocol.client.Message
        Dim ct As BELREDOR.Packet.protocol.client.MessageType
        Try
            etype = CObj(e).GetType()
            If etype = GetType(BELREDOR.Packet.protocol.client.Message) Then
                cm = CType(e, BELREDOR.Packet.protocol.client.Message)
                ct = cm.Type
                Select Case ct
                    Case BELREDOR.Packet.protocol.client.MessageType.chat
                        dest = ""
                        mChatID = ""
                        If cm.HasAttribute("mt") Then
                            ' The attribute text is converted to the enum numerically; non-numeric
                            ' text throws and the whole element is dropped by the outer Catch.
                            flag = CType(cm.GetAttribute("mt"), ValvaTec.Commands.MESSAGE_TYPE)
                        End If
                        If cm.HasAttribute("dest") Then
                            dest = cm.GetAttribute("dest")
                        End If
                        If cm.HasAttribute("cmd") Then
                            cmd = CType(Convert.ToInt32(cm.GetAttribute("cmd")), ValvaTec.Commands.CAD)
                        End If
                        ProcessData(flag, cmd, dest, cm)
                    Case BELREDOR.Packet.protocol.client.MessageType.normal
                        ' A normal message is first offered for direct delivery. Only when that
                        ' fails and the message carries an x Event child is it handed to the
                        ' offline path under REGISTER_EVENT_USER; otherwise it is dropped.
                        Dim isEvent As Boolean = cm.SelectSingleElement(GetType(BELREDOR.Packet.protocol.x.Event)) Is Nothing = False
                        If CSConnection.SendtoSingleUser(cm.To, cm) = False Then
                            If isEvent Then
                                ASActions.ProcessData(Nothing, CTF.Process_OfflineMessage, cm.To.Bare.ToString, Commands.CAD.REGISTER_EVENT_USER, cm)
                            End If
                        End If
                End Select
            ElseIf etype = GetType(BELREDOR.Packet.protocol.client.IQ) OrElse etype = GetType(BELREDOR.Packet.protocol.advanced.SIIq) OrElse etype = GetType(BELREDOR.Packet.protocol.advanced.ByteStreamIq) Then
                Dim iq As BELREDOR.Packet.protocol.client.IQ = TryCast(e, BELREDOR.Packet.protocol.client.IQ)
                Dim destU As String = iq.To.Bare
                ' IQs marked with rsmain are forwarded to a remote server keyed by the recipient's
                ' user part; all others go to the local user at the bare address.
                If iq.HasAttribute("rsmain") Then
                    Call RSActions.SendElementToRemoteServer(iq.To.User, iq)
                Else
                    SendToUser(destU, iq)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These overloads differ only in which XmppPack form builds the wrapper around the payload;
    ''' the overload that takes only an element sends it unwrapped.
    ''' </summary>
    Public Sub SendToSS(mt As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE, dest As String, e As BELREDOR.Packet.protocol.Element)
        Try

            Send(XmppPack(mt, dest, e))
        Catch ex As Exception
        End Try
    End Sub
    Public Sub SendToSS(mt As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE, e As BELREDOR.Packet.protocol.Element)
        Try
            Send(XmppPack(mt, e))
        Catch ex As Exception
        End Try
    End Sub
    Public Sub SendToSS(mt As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE, dest As String, cmd As BELREDOR.ValvaTec.Commands.CAD, msg As String)
        Try
            ' The three remaining XmppPack arguments are passed as empty strings.
            Send(XmppPack(mt, dest, cmd, msg, "", "", ""))
        Catch ex As Exception
        End Try
    End Sub
    Public Sub SendToSS(mt As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE, dest As String, cmd As BELREDOR.ValvaTec.Commands.CAD, e As BELREDOR.Packet.protocol.Element)
        Try
            Send(XmppPack(mt, dest, cmd, e))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendToSS(mt As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE, cmd As BELREDOR.ValvaTec.Commands.CAD)
        Try
            Send(XmppPack(mt, cmd))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendToSS(e As BELREDOR.Packet.protocol.Element)
        Try
            Send(e)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks the first reply after connecting. Null data closes the link. Otherwise the first
    ''' character's code decides: for example, a reply starting with character code 31 marks the
    ''' connection Authenticated and raises SUCCESS, while one starting with code 65 closes it.
    ''' Empty data makes the Convert.ToChar call throw, so the link stays open and unauthenticated.
    ''' </summary>
    Public Sub ProcessAnonymousData(ByVal bdata As Byte())
        Try
            If (bdata Is Nothing) Then
                CloseConnection()
                Return
            End If
            Dim Command As Short = Convert.ToInt32(Convert.ToChar(Strings.Left(Func.BytesToString(bdata), 1)))
            If Command = 31 Then
                _userConnection.Authenticated = True
                RaiseEvent SwithcingServer_StatusChange(ConnectionStatus.SUCCESS, "")
            Else
                CloseConnection()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Routes a chat message by its mt flag. OFFLINE_MSG_PLUGIN goes straight to the bare
    ''' recipient, chatroom and OFFLINE_MSG flags go on to Others by cmd, and the last four listed
    ''' flags are accepted and ignored. A null message closes the link.
    ''' </summary>
    Private Sub ProcessData(ByVal flag As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE, ByVal cmd As BELREDOR.ValvaTec.Commands.CAD, dest As String, e As BELREDOR.Packet.protocol.client.Message)
        Try
            If e Is Nothing Then
                CloseConnection()
                Return
            End If
            Select Case flag
                Case Commands.MESSAGE_TYPE.OFFLINE_MSG_PLUGIN
                    SendToUser(e.To.Bare, e)
                Case Commands.MESSAGE_TYPE.CHATROOM_CALL, Commands.MESSAGE_TYPE.CHATROOM_CONTROLLER
                    Others(cmd, dest, e)
                Case Commands.MESSAGE_TYPE.OFFLINE_MSG
                    Others(cmd, dest, e)
                Case Commands.MESSAGE_TYPE.COMMAND_RESULT
                Case Commands.MESSAGE_TYPE.USER_CONFIG_UPDATED
                Case Commands.MESSAGE_TYPE.SYSTEM_MESSAGE
                Case Commands.MESSAGE_TYPE.PLUGIN_MESSAGE
            End Select
        Catch ex As Exception
            ' The log line carries the numeric flag and the destination, so a failing route can be
            ' traced.
            Func.AppendFile("*** Error in Process Data From LinkServer (" & flag & "_" & dest & "): " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Most listed commands deliver to the bare recipient and pass cmd along, so that SendToUser
    ''' can build a reply for ADD_CREDIT. PLUGIN_DATA uses the full address, and
    ''' REMOVE_USER_CHATROOM, like any command not listed, is dropped.
    ''' </summary>
    Private Sub Others(ByVal flag As BELREDOR.ValvaTec.Commands.CAD, ByVal dest As String, e As BELREDOR.Packet.protocol.client.Message)
        Try
            Select Case flag
                Case Commands.CAD.INSERT_USER_INFO, Commands.CAD.CHATROOM_INVITE_R, Commands.CAD.KICKUSER_CHATROOM, Commands.CAD.ADD_CREDIT, Commands.CAD.ADD_CREDIT_REPLY
                    SendToUser(e.To.Bare, e, flag)
                Case Commands.CAD.PLUGIN_DATA
                    ASActions.SendToPluginUser(e.To, e)
                Case Commands.CAD.OFFLINE_MSG_REQUEST
                    SendOfflineRequest(e)
                Case Commands.CAD.API_NOTIFICATION_CHATROOM, Commands.CAD.SEND_E_INVITATION, Commands.CAD.NEW_CHAT_ROOM
                    'Push E-Invitation to user 1 and (15) to user 2 when users create a room
                    SendToUser(e.To.Bare, e, flag)
                Case Commands.CAD.REMOVE_USER_CHATROOM
                Case Commands.CAD.API_SEND_E_INVITATION, Commands.CAD.API_UPDATE_ROOM_PROFILE, Commands.CAD.API_UPDATE_ROOM_INVITATION, Commands.CAD.UPDATE_JDOMAIN_PUSH_TOKEN,
                     Commands.CAD.UPDATE_COLLEAGUES_GROUPS
                    SendToUser(e.To.Bare, e, flag)
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sends a request back only when the recipient is a known user with at least one connection.
    ''' The new chat message carries OFFLINE_MSG as both mt and cmd, the full recipient address as
    ''' dest, and copies cid. A user that is not a MultiUser fails the cast, and the exception is
    ''' logged.
    ''' </summary>
    Private Sub SendOfflineRequest(m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim ruser As MultiUser = CType(LSUserCollection.GetUser(m.To.Bare), MultiUser)
            If Not ruser Is Nothing Then
                If ruser.GetConnectionCount("") > 0 Then
                    Dim omsg As New BELREDOR.Packet.protocol.client.Message()
                    omsg.Type = BELREDOR.Packet.protocol.client.MessageType.chat
                    omsg.SetAttribute("mt", ValvaTec.Commands.MESSAGE_TYPE.OFFLINE_MSG)
                    omsg.SetAttribute("cmd", ValvaTec.Commands.CAD.OFFLINE_MSG)
                    omsg.SetAttribute("dest", m.To.ToString)
                    omsg.SetAttribute("cid", m.GetAttribute("cid"))
                    Send(omsg)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("SendOfflineRequest", ex)
        End Try
    End Sub
    ''' <summary>
    ''' A user counts as reachable when it exists and is exactly a PluginUser, or is a MultiUser
    ''' with connections. A tsid attribute picks the target passed to the user's Send.
    ''' </summary>
    Private Sub SendToUser(ByVal dest As String, ByVal e As BELREDOR.Packet.protocol.Element, cmd As BELREDOR.ValvaTec.Commands.CAD)
        Try
            Dim lu As MUser = CType(LSUserCollection.GetUser(dest), MUser)
            If Not lu Is Nothing AndAlso (lu.GetType.Equals(GetType(PluginUser)) OrElse CType(lu, MultiUser).GetConnectionCount("") > 0) Then
                If e.HasAttribute("tsid") Then
                    lu.Send(e.GetAttribute("tsid"), e)
                Else
                    lu.Send(e)
                End If
            Else
                ' For an unreachable ADD_CREDIT, the message is turned into an ADD_CREDIT_REPLY:
                ' Swap is called, the body is set, and esid is moved to sid. The reply is then
                ' sent to the new bare recipient through the two-argument overload, which uses
                ' CHATROOM_CALL, so an unreachable reply is dropped instead of looping.
                Select Case cmd
                    Case Commands.CAD.ADD_CREDIT
                        Dim rs As BELREDOR.Packet.protocol.client.Message = CType(e, BELREDOR.Packet.protocol.client.Message)
                        rs.Swap()
                        rs.Body = "User is not online. Please try again later"
                        rs.SetAttribute("cmd", Commands.CAD.ADD_CREDIT_REPLY)
                        If rs.HasAttribute("esid") Then
                            rs.SetAttribute("sid", rs.GetAttribute("esid"))
                            rs.RemoveAttribute("esid")
                        End If
                        SendToUser(rs.To.Bare, rs)
                End Select
            End If
        Catch ex As Exception
            Func.AppendFile("SendToUser-SSConnection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' CHATROOM_CALL has no case in the fallback Select, so elements that cannot be delivered
    ''' through this overload are silently dropped.
    ''' </summary>
    Private Sub SendToUser(ByVal dest As String, ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            SendToUser(dest, e, Commands.CAD.CHATROOM_CALL)
        Catch ex As Exception
            Func.AppendFile("SendToUser-SSConnection", ex)
        End Try
    End Sub
End Class

Public MustInherit Class SSBaseConnection
    Inherits XUser

    ''' <summary>
    ''' Alternates between 1 and 2 on every Connect. For example, attempts 1, 2 and 3 use
    ''' SwitchingServer, then SwitchingServer2, then SwitchingServer again.
    ''' </summary>
    Protected ConnectingCounter As Short = 1

    Protected MustOverride Sub ServerConnected(s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(s As OMSockets.OMConnection, bF As Byte())
    Protected MustOverride Sub OnServerErrorConnecttion(s As Object, e As System.EventArgs)
    Public Overridable Function Connect() As Boolean
        Dim x As New BELREDOR.OMLS.OMClientSockets.XmppClientSocket
        Try
            setConnection(x)
            ' Each call creates a new socket and wires its handlers before connecting, so events
            ' raised during the connect reach the derived class.
            AddHandler x.Connected, AddressOf ServerConnected
            AddHandler x.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler x.ErrorConnection, AddressOf OnServerErrorConnecttion
            Dim si As String
            If ConnectingCounter = 1 Then
                si = ConfigOpt.GetOption("SwitchingServer", "")
                ConnectingCounter = 2
            Else
                ' Configuration is reloaded only on the alternate attempt. An empty
                ' SwitchingServer2 falls back to the primary entry.
                Call ConfigOpt.Reload()
                si = ConfigOpt.GetOption("SwitchingServer2", "")
                If String.IsNullOrEmpty(si) Then si = ConfigOpt.GetOption("SwitchingServer", "")
                ConnectingCounter = 1
            End If
            LSConfigure.SwitchingServer = ServerIP(si)
            LSConfigure.SwitchingServerPort = ServerPort(si)

            Dim sip As String
            Dim sipport As String
            ' An empty host falls back to the local address, and an empty port to the listen port.
            ' The resolved port is written back so LSConfigure holds the port actually used.
            If (String.IsNullOrEmpty(LSConfigure.SwitchingServer)) Then
                sip = gLOCALIPADDRESS
            Else
                sip = LSConfigure.SwitchingServer
            End If

            If (String.IsNullOrEmpty(LSConfigure.SwitchingServerPort)) Then
                sipport = LSConfigure.ListenSwitchingServerPort
            Else
                sipport = LSConfigure.SwitchingServerPort
            End If

            LSConfigure.SwitchingServerPort = sipport
            Console.WriteLine("Connecting Switching Server: {0}:{1}", sip, sipport)

            x.Socks5Connect(sip, sipport, Nothing)
            ' True means only that Socks5Connect returned without throwing; the outcome arrives
            ' later through the Connected or ErrorConnection handlers.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Same handler wiring as the switching link, but the host and port come from fields set by the
''' derived class, there is no alternation, and a plain Connect is used instead of Socks5Connect.
''' </summary>
Friend MustInherit Class RemoteASBaseConnection
    Inherits XUser

    Protected _received As Byte()
    Protected ServerIP As String
    Protected ServerPort As Integer

    Protected MustOverride Sub ServerConnected(s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(s As OMSockets.XmppConnection, bF As Byte())
    Protected MustOverride Sub OnServerErrorConnecttion(s As Object, e As System.EventArgs)
    Public Overridable Function Connect() As Boolean
        Dim x As New BELREDOR.OMLS.OMClientSockets.XmppClientSocket
        Try
            setConnection(x)
            AddHandler x.Connected, AddressOf ServerConnected
            AddHandler x.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler x.ErrorConnection, AddressOf OnServerErrorConnecttion
            x.Connect(ServerIP, ServerPort, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
