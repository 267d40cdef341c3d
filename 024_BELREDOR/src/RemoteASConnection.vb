' Keeps one connection to a remote link server, reports its state through LinkServer_StatusChange,
' and routes the XMPP-style stanzas it receives to locally connected users. Once the stream
' starts, it sends a login command built from ServerPort and gASKEY. A later PUSH_USERDATA server
' command marks the connection authenticated. Each received element is handed to the thread pool,
' where ProcessData dispatches on its exact runtime type. Room traffic (a server name containing
' "conference.") goes through the MUC helpers. Users in LSUserCollection with at least one live
' connection get the stanza directly; others are served through gSSCon/ASActions or by the
' offline-storage path, depending on the command.
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.server
Imports BELREDOR.Packet.protocol.x
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMSockets
Imports System.Text
Imports BELREDOR.OMUser
Imports BELREDOR.CALTANIA.DTO

Friend Class RemoteASConnection
    Inherits RemoteASBaseConnection

    ''' <summary>
    ''' Raised with Connecting, Connection_Failed, Connected and Success. details is empty except
    ''' when a socket error reports its SocketError name.
    ''' </summary>
    Public Event LinkServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)

    Public Sub New()
        'No code here
    End Sub

    ''' <summary>
    ''' Connecting is raised before the base connect. Only a False result from the base raises
    ''' Connection_Failed. If an exception occurs it is swallowed, and the function falls through to
    ''' its default False without raising any failure status.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        Try
            RaiseEvent LinkServer_StatusChange(ConnectionStatus.Connecting, "")
            If Not MyBase.Connect() Then
                RaiseEvent LinkServer_StatusChange(ConnectionStatus.Connection_Failed, "")
                Return False
            End If
            Return True
        Catch ex As Exception

        Finally
        End Try
    End Function

    Protected Overrides Sub OnStreamStart(sender As OMConnection, e As Node)
        Try
            ' The login payload is the port and key joined by "^": with ServerPort 9000 the text
            ' is "9000^" followed by gASKEY.
            Send(XmppPack(Commands.MESSAGE_TYPE.SERVER, Commands.CAD.LOGIN, ServerPort & "^" & gASKEY))
        Catch ex As Exception

        Finally
        End Try
    End Sub

    Protected Overrides Sub OnStreamError(sender As OMConnection, ex As Exception)

    End Sub

    Protected Overrides Sub OnStreamEnd(sender As OMConnection, e As Node)

    End Sub

    Protected Overrides Sub OnStreamElement(sender As OMConnection, e As Node)
        Try
            ' Routing runs off the receiving thread so the next element can be parsed at once.
            ' Because each element gets its own work item, elements may be processed concurrently
            ' and not in arrival order.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub(arg) ProcessData(arg), e)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ProcessData(ByVal e As Node)
        Dim sTo As String

        Try
            ' Types are compared for exact equality, so an element whose type derives from
            ' Presence, IQ or Message matches no branch and is ignored.
            Dim t As Type = e.GetType()

            If t = GetType(Presence) Then
                Dim p As Presence = CType(e, Presence)
                If p.HasTag("x") Then
                    ' An x child in the MUC namespace means a room join by p.From. A presence with
                    ' any other x child goes straight to its addressee.
                    If p.SelectSingleElement("x").Namespace.Equals("http://jabber.org/protocol/muc") Then
                        MUC.EnterRoom(p.From, e)
                    Else
                        SendtoSingleUser(p.To, p)
                    End If
                ElseIf p.Type = protocol.client.PresenceType.unavailable Then
                    ' An unavailable presence is acted on only for room addresses, where occupants
                    ' are told the sender left. Unavailable presence to a plain user is not
                    ' forwarded here.
                    If p.To.Server.ToString.Contains("conference.") Then
                        MUC.SendExitMessageToOccupants(p.From, p)
                    End If
                End If
            ElseIf t = GetType(IQ) Then
                Dim iqPacket As IQ = TryCast(e, IQ)
                ' An admin query is treated as removing an occupant from the room.
                If iqPacket.Query IsNot Nothing AndAlso iqPacket.Query.GetType() = GetType(protocol.iq.Admin) Then
                    MUC.RemoveOccupant(iqPacket.From, iqPacket)
                ElseIf Not (iqPacket.SelectSingleElement(GetType(advanced.SI)) Is Nothing) Then
                    Dim f As File = TryCast(iqPacket.SelectSingleElement(GetType(advanced.SI)), advanced.SI).File

                    If Not f Is Nothing Then
                        ' Size is divided as a Double and rounded up, so a 1500-byte file gives
                        ' 1500/1024 = 1.46, which is shown as 2KB.
                        Dim strFileDisconnect As String = String.Format("[File: {0} - {1}KB]", f.Name, Math.Ceiling(f.Size / 1024))
                        Dim dest As String = String.Empty

                        If iqPacket.To.Server.ToString.Contains("conference.") Then
                            Dim fromU As Jid = iqPacket.From
                            ' The sender is looked up by room and bare jid, the recipient by the
                            ' full room address (its resource part).
                            Dim fromMucUser As MUCUser = MUC.GetUserFromMUC(iqPacket.To, fromU.Bare, "")
                            Dim toMucUser As MUCUser = MUC.GetUserFromMUC(iqPacket.To)
                            Dim occupantDest As String = String.Empty
                            ' Offers (set) and acceptances (result) need the sender's room entry,
                            ' because From is rewritten from it below. Without that entry they are
                            ' dropped.
                            If fromMucUser Is Nothing AndAlso (iqPacket.Type = client.IqType.set OrElse iqPacket.Type = client.IqType.result) Then Exit Sub
                            If iqPacket.Type = client.IqType.set Then
                                ' The offer's From becomes the sender's in-room address before a
                                ' clone goes to the SS side. The occupant string built from it is
                                ' later sent as the dest attribute.
                                iqPacket.From = fromMucUser.UserPresence.[To]
                                MUC.SendFileRequestToSS(fromU, iqPacket.Clone())
                                occupantDest = MUC.GetAllOccupants(fromU, iqPacket.From.Bare)
                            ElseIf iqPacket.Type = client.IqType.result Then
                                iqPacket.From = fromMucUser.UserPresence.[To]
                                If toMucUser IsNot Nothing Then
                                    iqPacket.To = toMucUser.UserJid
                                End If
                                ' iqPacket and e are the same object, so the From/To rewrites
                                ' above are part of what is forwarded.
                                ASActions.SendToSS(CType(e, Element))
                            End If
                            ' For every room file IQ that gets this far, a normal message
                            ' summarising the file is also sent to the link server. It reuses the
                            ' IQ's hash as id, marks fi=1 and copies cid.
                            Dim msg As New client.Message()
                            msg.Id = iqPacket.GetAttribute("hash")
                            msg.Type = client.MessageType.normal
                            msg.To = iqPacket.From
                            msg.From = fromU
                            msg.Body = strFileDisconnect
                            msg.SetAttribute("fi", 1)
                            If Not String.IsNullOrEmpty(occupantDest) Then
                                msg.SetAttribute("dest", occupantDest)
                            End If
                            msg.SetAttribute("cid", iqPacket.GetAttribute("cid"))
                            gLSCon.Send(msg)
                        Else
                            ' dest is still empty here, so the bare To address is always the
                            ' lookup key.
                            If String.IsNullOrEmpty(dest) Then dest = iqPacket.To.Bare.ToString
                            Dim mU As MultiUser = LSUserCollection.GetUser(dest)
                            ' Direct delivery needs a connected local recipient and a non-null
                            ' sender. Otherwise the element is passed to the SS connection
                            ' unchanged.
                            If Not mU Is Nothing AndAlso mU.GetConnectionCount() > 0 AndAlso Not (iqPacket.From Is Nothing) Then
                                mU.Send(iqPacket)
                                If iqPacket.From.ToString.Contains("conference.") Then
                                    Dim b As String = iqPacket.From.ToString
                                Else
                                    Dim u As String = UserID(iqPacket.From.ToString())
                                End If
                            Else
                                gSSCon.SendToSS(e)
                            End If
                        End If
                    Else
                        ' An SI IQ without a file element is delivered to the matching occupant if
                        ' this server owns the room. When that fails it falls back to delivery by
                        ' its To address.
                        If iqPacket.To.Server.ToString.Contains("conference.") Then
                            If SendtoMUCUser(iqPacket) Then
                                Exit Sub
                            End If
                        End If
                        SendtoSingleUser(iqPacket.To, iqPacket)
                    End If
                ElseIf (Not iqPacket.Query Is Nothing AndAlso iqPacket.Query.GetType() = GetType(ByteStream)) Then
                    ' Room bytestream IQs are fully handled inside this block and never reach the
                    ' per-user lookup below.
                    If iqPacket.To.Server.ToString.Contains("conference.") Then

                        Dim fromJid As Jid = iqPacket.From
                        Dim fromMucUser As MUCUser = MUC.GetUserFromMUC(iqPacket.To, fromJid.Bare, "")
                        Dim toMucUser As MUCUser = MUC.GetUserFromMUC(iqPacket.To)
                        If Not iqPacket.Query Is Nothing Then
                            ' A StreamHostUsed reply is rewritten to room identities, tagged
                            ' groupfile=1 and sent to the SS side. Any other bytestream query
                            ' spreads the offered stream hosts to the occupants.
                            If Not iqPacket.Query.SelectSingleElement(Of StreamHostUsed)() Is Nothing Then
                                If fromMucUser Is Nothing Then Exit Sub
                                iqPacket.From = fromMucUser.UserPresence.[To]
                                If toMucUser IsNot Nothing Then iqPacket.[To] = toMucUser.UserJid
                                iqPacket.SetAttribute("groupfile", "1")
                                ASActions.SendToSS(iqPacket)
                            ElseIf (iqPacket.Query.GetType().Equals(GetType(ByteStream))) OrElse Not iqPacket.Query.SelectSingleElement(Of StreamHost)() Is Nothing Then
                                MUC.SendStreamHostsToOccupants(fromJid, iqPacket)
                            End If

                            Exit Sub
                        End If
                    Else
                        ' Outside rooms, the recipient key is the bare To address.
                        sTo = iqPacket.To.Bare.ToString
                    End If
                    Dim mU As MultiUser = LSUserCollection.GetUser(sTo)
                    ' If the recipient is absent or has no connection, the original element goes
                    ' to the SS connection.
                    If Not mU Is Nothing AndAlso mU.GetConnectionCount() > 0 Then
                        mU.Send(iqPacket)
                    Else
                        gSSCon.SendToSS(e)
                    End If
                ElseIf Not iqPacket.SelectSingleElement(Of client.Error)() Is Nothing Then
                    ' For room errors, each end is rewritten only when its room entry exists. A
                    ' cancel error also tells occupants the transfer stopped, and every room error
                    ' is then forwarded to the SS side.
                    If iqPacket.[To].Server.ToString().Contains("conference.") Then
                        Dim fromJid As Jid = iqPacket.From
                        Dim fromMucUser As MUCUser = MUC.GetUserFromMUC(iqPacket.[To], fromJid.Bare, "")
                        Dim toMucUser As MUCUser = MUC.GetUserFromMUC(iqPacket.[To])
                        If fromMucUser IsNot Nothing Then iqPacket.From = fromMucUser.UserPresence.[To]
                        If toMucUser IsNot Nothing Then
                            iqPacket.[To] = toMucUser.UserJid
                        End If
                        If iqPacket.SelectSingleElement(Of client.Error)().Type = client.ErrorType.cancel Then
                            MUC.SendCancelFileToOccupants(fromJid, iqPacket)
                        End If
                        ASActions.SendToSS(iqPacket)

                    Else
                        SendtoSingleUser(iqPacket.To, iqPacket)
                    End If
                Else
                    SendtoSingleUser(iqPacket.To, iqPacket)
                End If
            ElseIf t = GetType(BELREDOR.Packet.protocol.client.Message) Then

                Dim m As BELREDOR.Packet.protocol.client.Message = CType(e, BELREDOR.Packet.protocol.client.Message)
                ' chat and groupchat use PRIMARY_MESSAGE, so an offline recipient triggers an
                ' offline event. none is delivered only if the recipient is online. normal to a
                ' room goes to the occupants and is logged on the pool. normal to a user uses
                ' SAVE_CHAT_MESSAGE, whose offline path stores only bodiless headlines, so nothing
                ' is stored for it.
                Select Case m.Type
                    Case client.MessageType.groupchat, client.MessageType.chat
                        SendtoSingleUser(m.To, Commands.CAD.PRIMARY_MESSAGE, m)
                    Case client.MessageType.none
                        SendtoSingleUser(m.To, e)
                    Case client.MessageType.normal
                        If m.To.Server.ToString().Contains("conference.") Then
                            MUC.SendMessageToOccupants(m.From, m)
                            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf MessageHandler.LogData, New LogUserMessage(Nothing, m, Commands.CAD.SAVE_CHAT_MESSAGE))
                        Else
                            SendtoSingleUser(m.To, Commands.CAD.SAVE_CHAT_MESSAGE, m)
                        End If
                    Case client.MessageType.headline
                        Dim dest As String = String.Empty
                        Dim txtMsg As String = String.Empty
                        Dim mt As Commands.MESSAGE_TYPE
                        Dim cm As Commands.CAD
                        ' Missing mt and cmd attributes leave the zero value of their enums. A
                        ' non-numeric value throws and ends in the error log below.
                        If m.HasAttribute("mt") Then
                            mt = CUShort(m.GetAttribute("mt"))
                        End If
                        If m.HasAttribute("dest") Then
                            dest = m.GetAttribute("dest")
                        End If

                        If m.HasAttribute("cmd") Then
                            cm = Convert.ToInt32(m.GetAttribute("cmd"))
                        End If

                        If Not m.Body Is Nothing Then
                            txtMsg = m.Body
                        End If
                        ProcessData(mt, dest, cm, m)
                End Select

            End If
        Catch ex As Exception
            ' Any failure logs only the exception message, and the stanza is dropped.
            Func.AppendFile("*** Error in Process Data From LinkServer: " & ex.Message)
        End Try
    End Sub


    Protected Overrides Sub ServerConnected(ByVal sender As Object)
        Try
            ' Connected is reported before the stream header is written. The login itself is sent
            ' from OnStreamStart.
            RaiseEvent LinkServer_StatusChange(ConnectionStatus.Connected, "")
            CType(Me._userConnection, XmppConnection).SendStreamHeader()
        Catch ex As Exception
        End Try
    End Sub


    Public Overrides Sub Send(ByVal b() As Byte)
        Try
            ' Exceptions are swallowed, so a failed send is invisible to every caller.
            If _userConnection IsNot Nothing Then
                _userConnection.Send(b)
            End If
        Catch
        End Try
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        Try
            ' There is no null check here, but the Try swallows the resulting exception when no
            ' connection exists.
            _userConnection.Send(s)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(ByVal s As XmppConnection, ByVal b() As Byte)
        ' Raw bytes are handed to the XmppConnection's stream data input.
        CType(Me._userConnection, XmppConnection).PushStreamData(b)
    End Sub


    Protected Overrides Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
        ' e must be a SocketAsyncEventArgs. There is no Try here, so a failed cast propagates to
        ' the caller.
        RaiseEvent LinkServer_StatusChange(ConnectionStatus.Connection_Failed, CType(e, System.Net.Sockets.SocketAsyncEventArgs).SocketError.ToString())
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)

    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As System.EventArgs)

    End Sub

    Private Function ValidData() As Boolean
        Try
            If _received.Length > 2048 Then _received = Nothing
        Catch ex As Exception

        End Try
    End Function


#Region "Private"

    Private Class CSMessage
        Public flag As UInt16
        Public dest As String
        Public data() As Byte
        Public decryptData() As Byte
    End Class

    Public Sub SendToLS(ByVal cmd As Int16, ByVal msg() As Byte)
        Try
            ' The command is narrowed to UInt16 and packed together with the payload by
            ' Func.SUPack. These overloads suit the raw byte framing; the ones below use XmppPack.
            Send(Func.SUPack(CUShort(cmd), msg))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendToLS(ByVal cmd As Int16, ByVal msg As String)
        Try
            Send(Func.SUPack(CType(cmd, UInt16), msg))
        Catch ex As Exception
        End Try
    End Sub


    Public Sub SendToLS(ByVal mt As Commands.MESSAGE_TYPE, ByVal cmd As Commands.CAD)
        Try
            ' These two overloads build XMPP packets from a message type, a command and an
            ' optional text, and send them through the byte Send.
            Me.Send(XmppPack(mt, cmd))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SendToLS(ByVal mt As Commands.MESSAGE_TYPE, ByVal cmd As Commands.CAD, ByVal msg As String)
        Try
            Me.Send(XmppPack(mt, cmd, msg))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessAnonymousData(ByVal bdata() As Byte)
        Try
            ' A null buffer is treated as the end of the link and closes the connection.
            If bdata Is Nothing Then
                CloseConnection()
                Exit Sub
            End If
            Dim data As String = Func.BytesToString(bdata)
            ' The flag is the character code of the first character. If it equals PUSH_USERDATA,
            ' login succeeds; any other first character closes the connection and removes this
            ' entry from RemoteASCollection by Key. Empty data makes ToChar throw, so nothing
            ' happens.
            Dim flag As Int16 = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
            If flag = Commands.CAD.PUSH_USERDATA Then
                LoginLinkserverSuccess()
            Else
                data = data.Substring(1)
                CloseConnection()
                RemoteASCollection.Remove(Me.Key)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessData(ByVal flag As Int16, ByVal dest As String, ByVal cmd As Commands.CAD, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            ' Dispatch on the headline's mt value. Binding is ignored, SERVER commands go to
            ' Others, and unknown types fall back to single-user delivery.
            Select Case flag
                Case Commands.MESSAGE_TYPE.SINGLE_USER
                    SendtoSingleUser(m.To, cmd, m)
                Case Commands.MESSAGE_TYPE.MULTI_USERS
                    SendtoMultiUsers(cmd, dest, m)
                Case Commands.MESSAGE_TYPE.SERVER
                    Others(cmd)
                Case Commands.MESSAGE_TYPE.Binding
                Case Else
                    SendtoSingleUser(m.To, cmd, m)
            End Select
        Catch ex As Exception
            Func.AppendFile("*** Error in Process Data From LinkServer (" & CStr(flag) & "_" & dest & "): " & ex.Message)
        End Try
    End Sub

    Private Sub Others(ByVal cmd As Commands.CAD)
        Try
            ' Only PUSH_USERDATA and NOOP are acted on; other server commands are ignored.
            Select Case cmd
                Case Commands.CAD.PUSH_USERDATA
                    LoginLinkserverSuccess()
                Case Commands.CAD.NOOP
                    Console.WriteLine(String.Format("Received NOOperation {0}: {1}", Me.ServerIP, Now))
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Public Sub LoginLinkserverSuccess()
        Try
            ' The connection is flagged authenticated before Success is announced, so listeners
            ' reacting to Success see it already set.
            _userConnection.Authenticated = True
            Func.AppendFile(String.Format("{0} {1} {2} - Login Success.", Me.ServerIP, Me.ServerPort, Me.Key))
            RaiseEvent LinkServer_StatusChange(ConnectionStatus.Success, "")
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function SendtoSingleUser(ByVal toU As Jid, ByVal e As Element) As Boolean
        Try
            ' Offline or unknown recipients are skipped with nothing stored. The return value is
            ' not used by ProcessData.
            Dim tUser As MultiUser = LSUserCollection.GetUser(toU.Bare.ToString)
            If tUser IsNot Nothing AndAlso tUser.GetConnectionCount() > 0 Then
                tUser.Send(e)
            End If
        Catch ex As Exception
            Func.AppendFile("*** Error in SendtoSingleUser: " & ex.Message)
        End Try

    End Function

    Private Shared Function SendtoMUCUser(ByVal iq As IQ) As Boolean
        Try
            Dim groupJid As String = iq.To.Bare
            ' Only rooms whose server key matches gASKEY are handled here. The occupant is the one
            ' whose in-room resource equals the IQ's To resource. If none matches, the null
            ' reference throws, the function returns its default False, and the caller falls back
            ' to delivery by To.
            If gASKEY.Equals(GroupServerKey(groupJid)) Then
                Dim u As MUCUser = MUCCollection.GetGroupChat(groupJid).UserList.Where(Function(g) g.UserPresence.[To].Resource = iq.To.Resource).FirstOrDefault()
                SendtoSingleUser(u.UserJid, iq)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub SendtoSingleUser(ByVal toU As Jid, ByVal cmd As Commands.CAD, ByVal m As client.Message)
        Try
            Dim tUser As MultiUser = LSUserCollection.GetUser(toU.Bare.ToString)
            ' A missing user or zero connections sends the message to offline handling, keyed by
            ' the bare To address.
            If (tUser Is Nothing OrElse tUser.GetConnectionCount() = 0) Then
                StoreOfflineMessage(cmd, m.To.Bare.ToString, m)
                Exit Sub
            Else
                tUser.Send(m)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function SendtoMultiUsers(ByVal cmd As Commands.CAD, ByVal destUsers As String, ByVal m As client.Message) As Boolean
        Try
            ' destUsers is a ";"-separated list of numeric ids, each turned into a user key with
            ' gASKEY. For "12;34" two keys are tried. A non-numeric id throws in CLng and stops
            ' the loop, but users before it have already been handled.
            Dim arrUsers() As String = destUsers.Split(";")
            Dim sb As New Text.StringBuilder()
            Dim tUser As MultiUser
            Dim key As String
            For Each u As String In arrUsers
                key = FormatUserKey(gASKEY, CLng(u))
                tUser = LSUserCollection.GetUser(key)
                If Not tUser Is Nothing AndAlso tUser.GetConnectionCount > 0 Then
                    tUser.Send(m)
                Else
                    StoreOfflineMessage(cmd, key, m)
                End If
            Next
        Catch ex As Exception
        End Try
    End Function

    Private Shared Sub StoreOfflineMessage(ByVal cmd As Commands.CAD, ByVal dest As String, ByVal msg As client.Message)
        Try
            ' PRIMARY_MESSAGE and CHAT_REQUEST with a body produce an offline event back to the
            ' sender. Other commands persist only headline messages without a body, with both ids
            ' parsed from the user parts and the time kept in UTC.
            Select Case cmd
                Case Commands.CAD.PRIMARY_MESSAGE, Commands.CAD.CHAT_REQUEST
                    If msg.Body Is Nothing Then Exit Sub
                    SendOfflineEvent(msg)
                Case Else
                    If msg.Type.Equals(client.MessageType.headline) AndAlso msg.Body Is Nothing Then
                        Dim offlineMsg As New OfflineMessage()
                        offlineMsg.FromID = CLng(msg.From.User)
                        offlineMsg.ToID = CLng(msg.To.User)
                        offlineMsg.Message = msg.ToString
                        offlineMsg.MessageDate = Now.ToUniversalTime()
                        gLS.AddOfflineMessage(offlineMsg)
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ' gui su kien offline de chuc nang push notification hoat dong
    Private Shared Sub SendOfflineEvent(ByVal msg As client.Message)
        Try
            ' From and To are swapped so the event returns to the sender, carrying the original
            ' type as "ty" and the original id. It is sent through the application server selected
            ' by the sender's bare-address key.
            Dim event_msg As New client.Message()
            event_msg.From = msg.[To]
            event_msg.[To] = msg.From
            event_msg.SetAttribute("ty", msg.Type)
            event_msg.XEvent = New [Event]()
            event_msg.XEvent.Offline = True
            event_msg.XEvent.Id = msg.Id
            RemoteASCollection.GetApplicationServer(ServerKey(msg.From.Bare)).Send(event_msg)
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
