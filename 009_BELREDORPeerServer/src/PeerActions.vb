Imports BELREDOR.Common
Imports BELREDOR.Packet
Imports BELREDOR.Common.Commands
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client.Presence
Imports System.Threading
Imports BELREDOR.Plugin
Imports System.Text
Imports BELREDOR.Packet.protocol.x
Imports System.Net

''' <summary>
''' Shared handlers for the peer server that take parsed stanzas from a connection and route them to
''' other peers, to MUC rooms, or to SSActions and LSActions. Users are looked up in
''' PeerUserCollection: first under the session id, and from authentication onward under User_Id.
''' Chat and file traffic is logged on thread-pool threads so the caller's receive path is not held
''' up.
''' </summary>
Friend Class PeerActions

#Region "PeerProtocolActions"

    ''' <summary>
    ''' Turns an anonymous connection into a peer session. A PeerUser is registered under a newly
    ''' created session id and the connection leaves the anonymous set. The bytes already received
    ''' are then replayed into the stream. Any exception is only logged, and the connection stays
    ''' wherever the failure left it.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(uConnection As XmppConnection, b As Byte())
        Try

            Dim pUser = New PeerUser()
            ' The session id must exist before the Add below, because it is the collection key
            ' that ProcessAuthElement later uses to find this placeholder user.
            uConnection.SessionId = uConnection.CreateSessionId()
            uConnection.Authenticated = True

            AnonymousConnections.Remove(uConnection.AnonymousConnectionId)

            pUser.setConnection(uConnection)

            PeerUserCollection.Add(uConnection.SessionId, pUser)

            ' The buffered bytes are pushed only after the user is registered, so stanzas parsed
            ' from them already find a user for this session.
            uConnection.PushStreamData(b)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers a client's stream header with a server header and a features block. The header's id
    ''' is the session id and its from is the domain the client asked for. Unauthenticated sessions
    ''' are offered the custom SASL mechanism, registration and, when possible, STARTTLS.
    ''' Authenticated sessions are offered resource binding and session establishment.
    ''' </summary>
    Public Shared Sub ProcessStreamElement(u As XUser, c As XmppConnection, e As protocol.client.Stream)
        Try

            Dim enT As New BELREDOR.Packet.protocol.client.Stream()
            enT.Id = c.SessionId
            enT.Prefix = "stream"
            enT.DefaultNamespace = "jabber:client"
            enT.From = e.To

            enT.Features = New BELREDOR.Packet.protocol.stream.Features() With {.Prefix = "stream"}

            Dim stream = enT

            ' ProcessAuthElement sets this flag and resets the parser on success, so the client's
            ' second stream header, sent after authentication, takes the Else branch.
            If u.Authenticated = False Then
                ' The connection records the domain the client addressed; other handlers compare
                ' addresses against server JIDs.
                c.Jid = e.To
                stream.Features.Mechanisms = New BELREDOR.Packet.protocol.stream.Mechanisms()

                stream.Features.Mechanisms.AddChild(New BELREDOR.Packet.protocol.stream.Mechanism(BELREDOR.Packet.protocol.stream.MechanismType.CUSTOM_AUTH))


                stream.Features.Register = New BELREDOR.Packet.protocol.stream.Register()

                ' STARTTLS is offered only when the connection supports SSL and TLS has not
                ' already been negotiated, so it is never advertised twice.
                If c.SslSupport AndAlso c.TLSStarted = False Then
                    stream.Features.StartTls = New BELREDOR.Packet.protocol.stream.StartTls()
                End If

            Else
                stream.Features.AddChild(New BELREDOR.Packet.protocol.iq.Bind())
                stream.Features.AddChild(New BELREDOR.Packet.protocol.iq.Session())
            End If

            c.Send(stream.ToString)

        Catch ex As Exception
            ' On failure nothing is sent to the client; only the remote address and the message
            ' are logged.
            Func.LogData("Error-ProcessStreamElement: " & c.RemoteEndPoint.Address.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only the custom mechanism is accepted. Its decoded payload is split on NUL characters, and
    ''' fields 1 to 3 give the JID, the display name and the group name; field 0 is not read. For
    ''' example, "a\0u1@host\0Name\0Team" yields the JID u1@host, the display name Name and the
    ''' group Team. The placeholder user keyed by session id is replaced by a new PeerUser keyed by
    ''' User_Id.
    ''' </summary>
    Public Shared Sub ProcessAuthElement(u As XUser, c As XmppConnection, e As protocol.stream.Auth)
        Try
            Select Case e.MechanismType
                Case protocol.stream.MechanismType.CUSTOM_AUTH
                    ' Both flags are raised before the payload is parsed, so a malformed payload
                    ' still reaches the Catch with the flags already set.
                    u.Authenticated = True
                    c.Authenticated = True

                    Dim auth As String() = Split(e.TextBase64, vbNullChar)

                    ' The placeholder created in ProcessAnonymousData is found under the session
                    ' id; without one the connection has no registered session and is closed.
                    Dim peer = CType(PeerUserCollection.GetUser(c.SessionId), PeerUser)

                    If peer Is Nothing Then
                        c.CloseConnection()
                        Return
                    End If

                    ' The connection is detached from the placeholder before the placeholder
                    ' leaves the collection, so it ends up owned only by the new user.
                    peer.RemoveConnection(c)

                    PeerUserCollection.Remove(c.SessionId)

                    Dim pUser = New PeerUser With {
.Authenticated = True,
.JID = New Jid(auth(1)),
.Display_Name = auth(2),
.GroupName = auth(3)
}
                    pUser.setConnection(c)

                    ' From here on the user is keyed by User_Id. SendToUser, Offline_Process and
                    ' the IQ routing all look users up by that key or by the user part of a JID.
                    PeerUserCollection.Add(pUser.User_Id, pUser)

                    'Send SASL success.

                    c.ResetStreamParser()

                    Dim success = New protocol.stream.Success()

                    ' The success reply goes out after the parser reset, so the client's fresh
                    ' stream header is parsed as a new stream and gets bind and session features.
                    c.Send(success)

                ' Any other mechanism is refused with temporary-auth-failure and the connection is
                ' closed at once.
                Case Else
                    Dim fe = New protocol.stream.SASLFailure(protocol.stream.SASLFailureType.temporary_auth_failure)

                    c.Send(fe)
                    c.CloseConnection()
            End Select
        Catch ex As Exception
            ' A payload without its user, name and group fields is refused as another mechanism is.
            c.Send(New protocol.stream.SASLFailure(protocol.stream.SASLFailureType.temporary_auth_failure))
            c.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Completes resource binding. The requested resource is applied to both the connection and the
    ''' user's JID, and the request is answered with a result carrying the full JID. A "sync"
    ''' attribute marks the connection valid. The request's from and sid are stamped before the
    ''' reply is built from it. Exceptions are logged and no result is sent.
    ''' </summary>
    Public Shared Sub ProcessBindElement(u As XUser, c As XmppConnection, e As protocol.iq.BindIq)
        Try
            Dim rs = e.Query.Resource

            Dim pUser = CType(u, PeerUser)

            If e.HasAttribute("sync") = True Then
                c.ValidConnection = True
            End If

            e.From = pUser.JID

            e.SetAttribute("sid", c.SessionId)

            c.Resource = rs
            ' The resource is set on the user before the Bind reply is built, so the reply's JID
            ' already includes it.
            pUser.SetJID(rs)

            If e.Query IsNot Nothing AndAlso e.Query.Resource IsNot Nothing Then
                ' Binded is set only when the request actually named a resource.
                c.Binded = True
            End If

            ' The request's own query is replaced with a Bind holding the updated JID, so ToResult
            ' returns that JID to the client.
            CType(e, protocol.client.IQ).Query = New protocol.iq.Bind(pUser.JID)
            c.Send(e.ToResult)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A session request is acknowledged with an empty result; no state changes.
    ''' </summary>
    Public Shared Sub ProcessSessionElement(u As XUser, c As XmppConnection, e As protocol.iq.SessionIq)
        c.Send(e.ToResult)
    End Sub

    ''' <summary>
    ''' Answers a disco#items request by reversing the addresses and listing two services, the
    ''' conference service and the file-transfer relay. Their JIDs come from ServiceDiscoItems.
    ''' There is no Try here, so errors reach the caller.
    ''' </summary>
    Public Shared Sub ProcessServiceDiscoItemsElement(u As XUser, c As XmppConnection, e As protocol.iq.DiscoItemsIq)

        e.Swap()
        e.Type = protocol.client.IqType.result
        Dim xElment As BELREDOR.Packet.protocol.Element
        xElment = New protocol.Element("item")
        xElment.Attributes.Add("jid", ServiceDiscoItems.Conference)
        xElment.Attributes.Add("name", "Chatroom Service")
        e.Query.AddChild(xElment)

        xElment = New protocol.Element("item")
        xElment.Attributes.Add("jid", ServiceDiscoItems.Streamer)
        xElment.Attributes.Add("name", "File Transfer Relay")
        e.Query.AddChild(xElment)


        c.Send(e)
    End Sub

    ''' <summary>
    ''' Answers disco#info only for addresses without an "@", that is, service or server JIDs;
    ''' requests aimed at users get no reply at all. The bare JID, lower-cased, picks the identity
    ''' and features to add.
    ''' </summary>
    Public Shared Sub ProcessServiceDiscoInfoElement(u As XUser, c As XmppConnection, iq As protocol.iq.DiscoInfoIq)
        Dim toStr = iq.To.Bare.ToString()
        If (toStr.IndexOf("@") < 0) Then
            ' -------------------------- Build Response --------------------------
            Select Case toStr.ToLower()
                ' The match is on the lower-cased bare JID, so ServiceDiscoItems values only match
                ' if they are lowercase.
                Case ServiceDiscoItems.Conference
                    ' ------------------------------- muc service ------------------------------
                    ' -------------------------------- Identity --------------------------------
                    Dim xElm As BELREDOR.Packet.protocol.Element
                    xElm = New packet.protocol.Element("identity")
                    xElm.Attributes.Add("type", "text")
                    xElm.Attributes.Add("category", "conference")
                    iq.Query.AddChild(xElm)


                    xElm = New packet.protocol.Element("feature")
                    xElm.Attributes.Add("var", "vcard-temp")
                    iq.Query.AddChild(xElm)

                    xElm = New packet.protocol.Element("feature")
                    xElm.Attributes.Add("var", "http://jabber.org/protocol/muc")
                    iq.Query.AddChild(xElm)

                    xElm = New packet.protocol.Element("feature")
                    xElm.Attributes.Add("var", "http://jabber.org/protocol/disco#items")
                    iq.Query.AddChild(xElm)

                    xElm = New packet.protocol.Element("feature")
                    xElm.Attributes.Add("var", "http://jabber.org/protocol/disco#info")
                    iq.Query.AddChild(xElm)


                ' The relay advertises itself as a bytestreams proxy; ProcessIQElement answers its
                ' stream-host queries with the local address and port.
                Case ServiceDiscoItems.Streamer
                    ' ------------------------------- bytestream service ------------------------------


                    Dim xElm As BELREDOR.Packet.protocol.Element
                    xElm = New protocol.Element("identity")
                    xElm.Attributes.Add("type", "bytestreams")
                    xElm.Attributes.Add("category", "proxy")
                    xElm.Attributes.Add("name", "File Transfer Relay")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "http://jabber.org/protocol/bytestreams")
                    iq.Query.AddChild(xElm)


                ' Any other server-level address gets the main server identity and its full
                ' feature list.
                Case Else
                    ' ------------------------------- xmpp service ------------------------------
                    ' -------------------------------- Identity --------------------------------
                    Dim xElm As BELREDOR.Packet.protocol.Element
                    xElm = New protocol.Element("identity")
                    xElm.Attributes.Add("type", "im")
                    xElm.Attributes.Add("category", "server")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:xmpp:time")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "jabber:iq:roster")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "jabber:iq:version")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "jabber:iq:last")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:ietf:params:xml:ns:xmpp-session")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:ietf:params:xml:ns:xmpp-bind")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:ietf:params:xml:ns:xmpp-sasl#c2s")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:ietf:params:xml:ns:xmpp-sasl")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:ietf:params:xml:ns:xmpp-stanzas")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "urn:ietf:params:xml:ns:xmpp-streams")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "msgoffline")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "vcard-temp")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "http://jabber.org/protocol/disco#items")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "http://jabber.org/protocol/disco#info")
                    iq.Query.AddChild(xElm)

                    xElm = New protocol.Element("feature")
                    xElm.Attributes.Add("var", "jabber:client")
                    iq.Query.AddChild(xElm)

            End Select

            ' ToResult turns the request, with the added identity and feature children, into the
            ' reply sent back on the same connection.
            c.Send(iq.ToResult)
        End If
    End Sub

    ''' <summary>
    ''' Routes IQs that are not handled by a more specific method. IQs with a query go to MUC admin,
    ''' to server-side answers or to peers. IQs without a query of type set, result or error are
    ''' forwarded to peers or to SSActions. Address rewriting depends on whether the target server
    ''' contains "groupfile." or "conference.", or is a plain user. Exceptions are logged and the IQ
    ''' is dropped.
    ''' </summary>
    Public Shared Sub ProcessIQElement(u As XUser, c As XmppConnection, iq As protocol.client.IQ)
        Dim toUserKey As String

        Try


            If iq.Query IsNot Nothing Then

                Dim chkType = iq.Query.[GetType]()

                ' MUC admin queries are handed to the room logic whatever their address.
                If chkType = GetType(packet.protocol.iq.Admin) Then

                    MUC.RemoveOccupant(u.JID, iq)

                ElseIf Not iq.HasTo OrElse iq.To.IsServer Then

                    ' After Swap the original recipient is in From, which is why From.Server is
                    ' tested next to see whether the relay was addressed.
                    iq.Swap()

                    ' A query to the relay is answered with one stream host. Its host is
                    ' Constants.LOCAL_IP_ADDRESS, so SetLocalIP must have run first for clients to
                    ' receive a usable address.
                    If iq.From.Server = ServiceDiscoItems.Streamer Then
                        iq.Type = protocol.client.IqType.result
                        iq.To = u.JID
                        Dim host As New protocol.advanced.StreamHost()
                        host.Host = Constants.LOCAL_IP_ADDRESS
                        host.Jid = New Jid(ServiceDiscoItems.Streamer)
                        host.Port = Constants.PEER_FILE_SERVER_PORT

                        iq.Query.AddChild(host)
                    Else
                        ' Every other server-addressed query gets a cancel error with
                        ' service-unavailable in the stanzas namespace, sent back to the
                        ' requester.
                        iq.To = u.JID
                        iq.Type = protocol.client.IqType.error
                        Dim er As New protocol.client.[Error]()
                        er.Type = protocol.client.ErrorType.cancel
                        Dim sun As New protocol.Element("service-unavailable")
                        sun.Namespace = "urn:ietf:params:xml:ns:xmpp-stanzas"

                        er.AddChild(sun)


                        iq.AddChild(er)
                    End If


                    c.Send(iq)
                Else
                    ' Only set, result and error IQs are forwarded between peers here; get
                    ' requests addressed to a peer fall through without a reply.
                    If iq.HasTo AndAlso (iq.Type = protocol.client.IqType.set OrElse iq.Type = protocol.client.IqType.result OrElse iq.Type = protocol.client.IqType.error) Then
                        Dim toUser As XUser = Nothing
                        Dim sendToUserKey = False
                        If iq.[To] IsNot Nothing Then

                            ' An "offline" attribute sends the IQ straight to SSActions with the
                            ' sender's JID as From, skipping all peer lookups.
                            If iq.HasAttribute("offline") Then
                                iq.From = u.JID

                                SSActions.ProcessData(u, iq)
                                Return
                            End If

                            If Not sendToUserKey Then
                                ' For group file transfers the target member's key travels as the
                                ' resource of the groupfile JID.
                                If iq.[To].Server.ToString().Contains("groupfile.") Then
                                    toUserKey = iq.[To].Resource
                                    ' From becomes the group's bare JID with the sender's key as
                                    ' resource, so the receiver can tell which member sent it.
                                    iq.From = ModCommon.CreateJID(iq.[To].Bare, u.Key)

                                    ' A StreamHostUsed reply goes to the single member who offered
                                    ' the file, through SSActions with groupfile set to "1".
                                    ' Offers of bytestreams or stream hosts are fanned out to
                                    ' every member named in the dest attribute. Either way the
                                    ' method returns here.
                                    Dim xhost = iq.Query.SelectSingleElement(Of advanced.StreamHostUsed)()

                                    If xhost IsNot Nothing Then
                                        iq.[To] = ModCommon.CreateJID(toUserKey)
                                        iq.SetAttribute("groupfile", "1")
                                        SSActions.ProcessData(u, iq)
                                    ElseIf iq.Query.[GetType]().Equals(GetType(advanced.ByteStream)) OrElse iq.Query.SelectSingleElement(Of advanced.StreamHost)() IsNot Nothing Then
                                        SendMessageToOccupants(iq)
                                    End If

                                    Return

                                ElseIf iq.[To].Server.ToString().Contains("conference.") Then
                                    ' In rooms, sender and target are mapped to their room
                                    ' identities through MUC: From becomes the sender's occupant
                                    ' JID and To the target's real JID.
                                    Dim mucKey = iq.[To].Bare

                                    Dim frMember = MUC.GetUserFromMUC(iq.[To], u.Key)
                                    Dim toMember = MUC.GetUserFromMUC(iq.[To])

                                    If iq.Query IsNot Nothing Then
                                        Dim xhost = iq.Query.SelectSingleElement(Of advanced.StreamHostUsed)()
                                        If xhost IsNot Nothing Then
                                            iq.From = frMember.UserPresence.[To]
                                            iq.[To] = toMember.UserJid
                                            iq.SetAttribute("groupfile", "1")
                                            SSActions.ProcessData(u, iq)
                                        ElseIf iq.Query.[GetType]().Equals(GetType(advanced.ByteStream)) OrElse iq.Query.SelectSingleElement(Of advanced.StreamHost)() IsNot Nothing Then
                                            MUC.SendStreamHostsToOccupants(u.JID, iq)
                                        End If

                                        Return
                                    End If

                                    toUserKey = toMember.UserKey
                                    iq.From = frMember.UserPresence.[To]
                                    iq.[To] = toMember.UserJid

                                Else
                                    ' For a plain user the bare JID is the lookup key and From is
                                    ' forced to the sender's own JID.
                                    toUserKey = iq.[To].Bare.ToString()
                                    iq.From = u.JID
                                End If
                            End If

                            ' ModCommon.UserID turns the key into the form used by
                            ' PeerUserCollection.
                            toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(toUserKey)), XUser)

                            ' A target who is not connected gets the IQ through SSActions instead
                            ' of directly.
                            If toUser Is Nothing OrElse iq.HasAttribute("offline") Then
                                SSActions.ProcessData(u, iq)
                                Return
                            End If

                            toUser.Send(iq)
                        ElseIf iq.[To].Server = ServiceDiscoItems.Streamer AndAlso iq.Query.HasTag("activate") Then
                            iq.Query = Nothing
                            c.Send(iq.ToResult)
                        End If

                    ElseIf Not iq.HasTo OrElse iq.[To].IsServer Then

                        iq.Swap()
                        If iq.From.Server = ServiceDiscoItems.Streamer Then
                            iq.Type = protocol.client.IqType.result
                            iq.[To] = u.JID
                            Dim host As New protocol.advanced.StreamHost()
                            host.Host = Constants.LOCAL_IP_ADDRESS
                            host.Jid = New Jid(ServiceDiscoItems.Streamer)
                            host.Port = Constants.PEER_FILE_SERVER_PORT

                            iq.Query.AddChild(host)
                        Else
                            iq.[To] = u.JID
                            iq.Type = protocol.client.IqType.[error]
                            Dim er As New protocol.client.[Error]()
                            er.Type = protocol.client.ErrorType.cancel
                            Dim sun = New protocol.Element("service-unavailable")


                            sun.Namespace = "urn:ietf:params:xml:ns:xmpp-stanzas"

                            er.AddChild(sun)


                            iq.AddChild(er)
                        End If

                        c.Send(iq)
                    End If
                End If
            Else


                ' Without a query only addressed set, result and error IQs are handled; everything
                ' else is ignored without a reply.
                If iq.HasTo Then
                    If iq.Type = protocol.client.IqType.set OrElse iq.Type = protocol.client.IqType.result OrElse iq.Type = protocol.client.IqType.error Then
                        If iq.HasAttribute("offline") Then
                            iq.From = u.JID

                            SSActions.ProcessData(u, iq)
                            Return
                        End If

                        Dim toUser As XUser
                        Dim userKey As String
                        ' A cancel-type error inside the IQ means the file transfer was aborted,
                        ' which is announced to the other members below.
                        Dim xerr = iq.SelectSingleElement(Of client.[Error])()

                        ' The group path always ends in SSActions. The target comes from the
                        ' resource, or stays the group JID when the resource is empty.
                        ' Cancellations are copied first to every member listed in dest.
                        If iq.[To].Server.ToString().Contains("groupfile.") Then

                            userKey = iq.[To].Resource
                            iq.From = ModCommon.CreateJID(iq.[To].Bare, u.Key)

                            If xerr IsNot Nothing AndAlso xerr.Type = packet.protocol.client.ErrorType.cancel Then
                                SendMessageToOccupants(iq)
                            End If

                            If Not String.IsNullOrEmpty(userKey) Then
                                iq.[To] = ModCommon.CreateJID(userKey)
                            End If

                            SSActions.ProcessData(u, iq)
                            Return

                        ElseIf iq.[To].Server.ToString().Contains("conference.") Then
                            Dim mucKey = iq.[To].Bare
                            Dim frMember = MUC.GetUserFromMUC(iq.[To], u.Key)

                            Dim toMember = MUC.GetUserFromMUC(iq.[To])

                            iq.From = frMember.UserPresence.[To]

                            If toMember IsNot Nothing Then
                                userKey = toMember.UserKey
                                iq.[To] = toMember.UserJid
                            End If

                            If xerr IsNot Nothing AndAlso xerr.Type = packet.protocol.client.ErrorType.cancel Then
                                MUC.SendCancelFileToOccupants(u.JID, iq)
                            End If

                            SSActions.ProcessData(u, iq)
                            Return

                        Else
                            ' A plain peer that is not connected simply loses the IQ; unlike the
                            ' query path above, nothing is handed to SSActions.
                            userKey = iq.[To].Bare.ToString()
                            iq.From = u.JID

                            toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(userKey)), XUser)

                            If toUser Is Nothing Then
                                Return
                            End If

                            toUser.Send(iq)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles stream-initiation (file offer) IQs. Group and room offers are rewritten and passed
    ''' to SSActions or MUC. Direct offers reach the peer if connected, otherwise they are marked
    ''' offline and stored. Afterwards a log entry describing the file is written, unless the offer
    ''' is a download, a retry or an "otr" transfer.
    ''' </summary>
    Public Shared Sub ProcessSIQElement(u As XUser, c As XmppConnection, e As protocol.advanced.SIIq)
        Dim byPass = False
        Dim toUser As XUser = Nothing

        Try

            Dim toUserKey As String = String.Empty
            Dim hasBypass As Boolean = True

            Dim peer = CType(u, PeerUser)
            Dim senderJid = peer.JID
            Dim toUsers = String.Empty
            Dim useCounter = False
            Dim skipLog = False

            ' These three attributes are read before anything is rewritten, because they only
            ' decide whether the transfer is logged at the end.
            Dim isDownload As Boolean = e.HasAttribute("downloadfile")
            Dim isRetry As Boolean = e.HasAttribute("retryfile")
            Dim isOtrFile As Boolean = e.HasAttribute("otr")

            ' The sender's display name travels with offers that go through SSActions; it is
            ' removed again before direct delivery to a connected peer.
            e.SetAttribute("fdname", peer.Display_Name)

            ' Group offers lose any "enckey" and take the group JID with the sender's key as From;
            ' results go to the member named in the resource. The early Return means group offers
            ' are never logged here.
            If e.[To].Server.Contains("groupfile.") Then
                useCounter = True
                e.RemoveAttribute("enckey")

                e.From = ModCommon.CreateJID(e.[To].Bare, u.Key)

                If e.Type = protocol.client.IqType.result Then
                    e.[To] = ModCommon.CreateJID(e.[To].Resource)
                End If

                SSActions.ProcessData(u, e)
                byPass = True
                Return

            ElseIf e.[To].Server.Contains("conference.") Then
                useCounter = True
                e.RemoveAttribute("enckey")
                Dim mucKey = e.[To].Bare
                Dim frMember = MUC.GetUserFromMUC(e.[To], u.Key)


                Dim toMember = MUC.GetUserFromMUC(e.[To])

                ' A room offer is sent to SSActions as the sender's occupant, and the list of the
                ' other occupants is kept so the log message can carry it as dest.
                If e.Type = protocol.client.IqType.set Then
                    e.From = frMember.UserPresence.[To]
                    MUC.SendFileRequestToSS(senderJid, e)
                    toUsers = MUC.GetAllOccupants(senderJid, mucKey)

                ElseIf e.Type = protocol.client.IqType.result Then
                    ' An accepted room offer goes to SSActions, either unchanged apart from From
                    ' when marked offline, or readdressed from occupant to real JIDs.
                    If e.HasAttribute("offline") Then
                        e.From = peer.JID
                        SSActions.ProcessData(u, e)
                    Else
                        e.From = frMember.UserPresence.[To]
                        e.[To] = toMember.UserJid
                        SSActions.ProcessData(u, e)
                    End If
                End If

                byPass = True
            Else
                toUserKey = e.[To].Bare.ToString()
                e.From = senderJid
            End If

            If Not byPass Then

                ' Direct offers carrying a hash give the sender a delivered event at once, with
                ' recipient and sender swapped and the file flag set.
                If Not useCounter AndAlso e.HasAttribute("hash") Then
                    SendDeliveredEvent(u, e.GetAttribute("hash"), e.[To], e.From, True)
                End If

                toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(toUserKey)), XUser)

                If toUser IsNot Nothing AndAlso Not e.HasAttribute("offline") Then
                    Dim enableOTR As Boolean = False
                    ' hasBypass stays True unless the recipient is connected and no "offline"
                    ' attribute is present, so the log marks stored offers as offline.
                    hasBypass = False

                    e.RemoveAttribute("fdname")


                    ' Offering a file to one's own key is refused with RejectFile instead of being
                    ' delivered.
                    If toUser.Key = u.Key Then
                        If Not enableOTR Then
                            RejectFile(u, c, e)
                        End If
                    Else

                        If enableOTR AndAlso e.Type = protocol.client.IqType.set AndAlso Not isOtrFile Then
                            SSActions.ProcessData(u, e)
                        Else
                            toUser.Send(e)
                        End If
                    End If
                Else

                    ' Recipients who are not connected get the offer through SSActions, marked
                    ' offline.
                    e.SetAttribute("offline", True)
                    SSActions.ProcessData(u, e)

                End If

            End If

            If skipLog OrElse isDownload OrElse isRetry OrElse isOtrFile Then
                Return
            End If

            If e.SelectSingleElement(GetType(advanced.SI)) IsNot Nothing Then
                Dim xfer = TryCast(e.SelectSingleElement(GetType(advanced.SI)), advanced.SI)
                Dim file As advanced.File = xfer.File

                If file IsNot Nothing Then

                    ' The size is rounded up to whole kilobytes: 1500 bytes gives 1500/1024 ≈
                    ' 1.46, which becomes 2, producing "[File: name - 2KB]".
                    Dim d = String.Format("[File: {0} - {1}KB]", file.Name, Math.Ceiling(file.Size / 1024))
                    Dim tid = CStr(ModCommon.UserID(e.[To].ToString()))
                    Dim fname As String = tid

                    If toUser IsNot Nothing Then
                        fname = CType(toUser, PeerUser).Display_Name
                    End If

                    ' Only room offers reach this branch, since group offers returned earlier.
                    ' Only the offer with indx 1 or no indx is logged, so a multi-part offer is
                    ' logged once. An indx that fails to parse leaves indx at 0 and is logged.
                    If useCounter Then
                        Dim indx As Short = 1

                        If e.HasAttribute("indx") Then
                            Dim indxValue As String = e.GetAttribute("indx")
                            Integer.TryParse(indxValue, indx)
                        End If

                        If indx > 1 Then
                            Return
                        End If

                        ' The room log entry is a groupchat message with id equal to the file
                        ' hash, fi set to 1, and the other occupants in dest, handed to LSActions.
                        Dim mesg = New protocol.client.Message()
                        mesg.Id = e.GetAttribute("hash")
                        mesg.Type = protocol.client.MessageType.groupchat
                        mesg.[To] = ModCommon.CreateJID(e.From.Bare, peer.Display_Name)
                        mesg.From = senderJid
                        mesg.Body = d
                        mesg.SetAttribute("fi", 1)
                        If Not String.IsNullOrEmpty(toUsers) Then
                            mesg.SetAttribute("dest", toUsers)
                        End If

                        LSActions.ProcessData(u, mesg)
                    Else
                        ' Direct transfers are logged as LogMessage records through ThreadChatLog,
                        ' with the recipient's display name when connected and its id otherwise.
                        Dim logMsg As New LogMessage()
                        logMsg.FromID = CStr(u.User_Id)
                        logMsg.ToId = tid
                        logMsg.FromName = peer.Display_Name
                        logMsg.ToName = fname
                        logMsg.Message = d
                        logMsg.MessageID = e.GetAttribute("hash")
                        logMsg.IsFile = True
                        logMsg.IsOffline = hasBypass

                        ThreadChatLog(logMsg)

                    End If
                End If


            End If

        Catch ex As Exception
            Func.LogData("SIHandler-ProcessElement", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the sender an error IQ with item-not-found, type modify and error code ItemNotFound.
    ''' The reply's id is the SI element's id, not the IQ's id, and "filekey" carries the offer's
    ''' hash. It goes back on the sender's own connection; offers without an SI element get no
    ''' reply.
    ''' </summary>
    Private Shared Sub RejectFile(u As PeerUser, c As XmppConnection, e As protocol.advanced.SIIq)

        Try
            If e.SelectSingleElement(GetType(advanced.SI)) Is Nothing Then
                Return
            End If

            Dim reply = New protocol.client.IQ()
            reply.From = u.JID
            reply.Id = (TryCast(e.SelectSingleElement(GetType(advanced.SI)), advanced.SI)).Id
            reply.Type = protocol.client.IqType.error
            reply.Error = New protocol.client.[Error](protocol.client.ErrorCondition.item_not_found)
            reply.Error.Code = protocol.client.ErrorCode.ItemNotFound
            reply.Error.Type = protocol.client.ErrorType.modify
            reply.SetAttribute("filekey", e.GetAttribute("hash"))
            c.Send(reply)

        Catch ex As Exception
            Func.LogData("SIHandler-RejectFile", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles the roster request. An empty roster result is sent first. Then the user receives an
    ''' available presence for each user that GetUsers returns for this user part, and an echo of
    ''' its own presence. Its presence is broadcast, and finally its stored offline messages are
    ''' requested. Any exception stops the remaining steps.
    ''' </summary>
    Public Shared Sub ProcessRosterElement(u As XUser, c As XmppConnection, e As protocol.iq.RosterIq)
        Try
            Dim al = PeerUserCollection.GetUsers(u.JID.User)
            e.Query = New protocol.iq.Roster()
            c.Send(e.ToResult)

            For Each cuser As User In al
                Dim pre = New protocol.client.Presence()
                pre.From = cuser.JID
                pre.Type = protocol.client.PresenceType.available
                pre.Show = protocol.client.ShowType.NONE


                u.Send(pre)
            Next

            Dim pre2 = New protocol.client.Presence()
            pre2.From = u.JID
            pre2.Type = protocol.client.PresenceType.available
            pre2.Show = protocol.client.ShowType.NONE

            u.Send(pre2)

            Dim spre = New protocol.client.Presence()
            spre.From = u.JID
            spre.Type = protocol.client.PresenceType.available
            spre.Show = protocol.client.ShowType.NONE


            ' The broadcast uses SendToAllUsers and therefore BindSend, separate from the direct
            ' echo to this user just above.
            SendToAllUsers(u.JID, spre)

            ' Offline messages are requested only after presence is out, so they arrive after the
            ' roster.
            RequestOfflineMessage(u.JID)


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Presence with an "x" child in the MUC namespace joins a room and stops there. Presence with
    ''' a type goes to PresenceProccessTypes. Untyped presence is broadcast with From forced to the
    ''' sender's JID.
    ''' </summary>
    Public Shared Sub ProcessPresenceElement(u As XUser, c As XmppConnection, e As protocol.client.Presence)
        Try
            Dim cUser = CType(u, PeerUser)

            If cUser Is Nothing Then
                Return
            End If

            If e.HasTag("x") Then
                Dim xns = (CType(e.SelectSingleElement("x"), protocol.Node)).Namespace

                If xns.Equals("http://jabber.org/protocol/muc") Then
                    MUC.EnterRoom(cUser.JID, c, e)
                    Return
                End If
            End If
            Dim uName As String = String.Empty


            If e.HasAttribute("type") Then

                PresenceProccessTypes(CType(u, PeerUser), e)
            Else
                e.From = cUser.JID

                SendToAllUsers(u.JID, e)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only unavailable presence addressed to a conference server has an effect: the room occupants
    ''' are told the user left. Other types are ignored.
    ''' </summary>
    Private Shared Sub PresenceProccessTypes(cUser As PeerUser, pre As protocol.client.Presence)
        Select Case pre.Type
            Case protocol.client.PresenceType.unavailable

                If pre.[To].Server.ToString().Contains("conference.") Then
                    MUC.SendExitMessageToOccupants(cUser.JID, pre)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Tears down a peer that went offline. The user is removed from the collection, an unavailable
    ''' presence is broadcast, room membership is cleaned up on a thread-pool thread, and the user
    ''' is disposed. It returns False only for a Nothing user; True is returned even when a step
    ''' threw.
    ''' </summary>
    Public Shared Function Offline_Process(pUser As PeerUser) As Boolean
        Try
            If pUser Is Nothing Then
                Return False
            End If

            ' Removal comes first, so the broadcast below and later lookups no longer find this
            ' user.
            PeerUserCollection.Remove(pUser.User_Id)

            'Send all user's presence (mid).
            Dim mid As New protocol.client.Presence()
            mid.From = pUser.JID
            mid.Type = protocol.client.PresenceType.unavailable

            SendToAllUsers(pUser.JID, mid)

            ' The JID is passed as state, so the queued MUC cleanup does not touch the disposed
            ' user object.
            ThreadPool.QueueUserWorkItem(Sub(a) MUC.RemoveUserFromMUC(CType(a, Jid)), CType(pUser.JID, Object))

            pUser.FinalizeDispose()

        Catch ex As Exception
            Func.LogData("*** Error in Offline_Process: " & ex.Message)
        End Try

        Return True
    End Function

    Public Shared Sub SetLocalIP()
        Try

            Dim host = Dns.GetHostName()
            Dim ha() = Dns.GetHostAddresses(host)

            For Each item As IPAddress In ha

                If item.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then

                    Dim sIp As String = item.ToString()
                    If sIp <> "0.0.0.0" AndAlso sIp <> "127.0.0.1" Then
                        Constants.LOCAL_IP_ADDRESS = sIp
                        Exit For
                    End If

                End If

            Next

            If String.IsNullOrEmpty(Constants.LOCAL_IP_ADDRESS) Then
                For Each item As IPAddress In ha
                    If item.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        Dim sIp As String = item.ToString()
                        Constants.LOCAL_IP_ADDRESS = item.ToString()
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches messages by type. Chat and headline are forwarded to the addressed peer,
    ''' groupchat to room occupants, normal messages carrying invitations to the MUC, and offline
    ''' messages to ProcessData. Messages with a body first get a server delivery receipt. Chat and
    ''' groupchat messages with content are logged on the thread pool, unless they carry "buzz".
    ''' </summary>
    Public Shared Sub ProcessMessageElement(u As XUser, c As XmppConnection, e As protocol.client.Message)
        Dim reactedMsg = False
        Dim votedMsg = False

        Try
            If e.Body IsNot Nothing Then
                SendDeliveryReport(u, e)
            End If

            Select Case e.Type
                Case protocol.client.MessageType.chat
                    SendToUser(u.JID, e)

                    ' A chat message whose event is neither a reaction nor a vote is forwarded but
                    ' not logged.
                    If e.SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                        Dim xEvent = TryCast(e.SelectSingleElement(GetType(x.Event)), x.Event)
                        If xEvent.Reacted Then
                            reactedMsg = True
                        ElseIf xEvent.Voted Then
                            votedMsg = True
                        Else
                            Return
                        End If
                    End If

                    If e.Body IsNot Nothing OrElse reactedMsg OrElse votedMsg Then
                        If Not e.HasAttribute("buzz") Then
                            ' A clone is queued so later changes to e do not alter what gets
                            ' logged.
                            ThreadPool.QueueUserWorkItem(Sub(a) LogData(CType(a, LogUserMessage)), CType(New LogUserMessage(u, CType(e.Clone, protocol.client.Message), CAD.MESSAGE, "", reactedMsg, votedMsg), Object))

                        End If

                    End If

                Case protocol.client.MessageType.headline
                    SendToUser(u.JID, e)
                Case protocol.client.MessageType.groupchat
                    If e.Body Is Nothing Then

                        If e.SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                            Dim xEvent As x.Event = TryCast(e.SelectSingleElement(GetType(x.Event)), x.Event)

                            If xEvent.Reacted Then
                                reactedMsg = True
                            ElseIf xEvent.Voted Then
                                votedMsg = True
                            End If

                        End If
                    End If
                    ' A group message with cmd equal to CANCEL_FILE goes to the addressed user
                    ' instead of the room, is logged as a plain message, and ends handling. A
                    ' non-numeric cmd throws and the message is only logged as an error.
                    If e.HasAttribute("cmd") AndAlso Convert.ToInt32(e.GetAttribute("cmd")) = CAD.CANCEL_FILE Then
                        e.RemoveAttribute("cmd")

                        SendToUser(u.JID, e)

                        ThreadPool.QueueUserWorkItem(Sub(a) LogData(CType(a, LogUserMessage)), CType(New LogUserMessage(u, CType(e.Clone, protocol.client.Message), CAD.MESSAGE, "", reactedMsg, votedMsg), Object))

                        Return
                    End If

                    MUC.SendMessageToOccupants(u.JID, e, c)

                    If e.Body IsNot Nothing OrElse reactedMsg OrElse votedMsg Then
                        If Not e.HasAttribute("buzz") Then
                            e.From = CType(u, PeerUser).JID
                            ' This log entry gets e itself rather than a clone, after From has
                            ' been set to the sender's JID.
                            ThreadPool.QueueUserWorkItem(Sub(a) LogData(CType(a, LogUserMessage)), CType(New LogUserMessage(u, e, CAD.CHAT_CONFERENCE, "", reactedMsg, votedMsg), Object))
                        End If

                    End If

                Case protocol.client.MessageType.normal

                    If e.SelectSingleElement("x") IsNot Nothing Then
                        If e.SelectSingleElement("x").SelectSingleElement(GetType(packet.protocol.iq.Invite)) IsNot Nothing Then
                            MUC.SendInvitation(u.JID, e, c)
                        End If
                    End If
                Case protocol.client.MessageType.offline
                    ProcessData(u, c, e)
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the flag dispatch without a connection. Any branch that reads c.SessionId (large
    ''' storage, CAD, and some OtherProcess commands) throws on the Nothing connection. It always
    ''' returns False.
    ''' </summary>
    Public Shared Function ProcessData(CUser As User, flag As UShort, dest As String, cmd As CAD, e As protocol.client.Message) As Boolean
        ProcessData(CUser, Nothing, flag, dest, cmd, e)

        Return False
    End Function

    ''' <summary>
    ''' Handles offline-type messages. Without an "mt" attribute the message is simply sent to its
    ''' To user. With "mt", the dest and cmd attributes are read, a clone is queued for logging, and
    ''' the flag dispatch runs. cmd defaults to the zero value of CAD when absent. A non-numeric mt
    ''' or cmd throws and is logged.
    ''' </summary>
    Private Shared Sub ProcessData(u As XUser, c As XmppConnection, m As protocol.client.Message)
        Dim mt As MESSAGE_TYPE
        Dim cmd As CAD

        Try
            Dim dest = String.[Empty]
            Dim fromUser = String.[Empty]


            If m.HasAttribute("mt") Then
                mt = CType(CUShort(m.GetAttribute("mt")), MESSAGE_TYPE)
            Else

                SendToUser(m)
                Return
            End If

            If m.HasAttribute("dest") Then
                dest = m.GetAttribute("dest")
            End If

            If m.HasAttribute("cmd") Then
                cmd = CType(Convert.ToInt32(m.GetAttribute("cmd")), CAD)
            End If

            If m.Body IsNot Nothing Then
                Dim cData = m.Body
            End If

            ThreadPool.QueueUserWorkItem(Sub(a) LogData(CType(a, LogUserMessage)), CType(New LogUserMessage(u, CType(m.Clone, protocol.client.Message), cmd, dest, False, False), Object))

            ProcessData(u, c, CUShort(mt), dest, cmd, m)

        Catch ex As Exception
            Func.LogData("*** Error in MH-ProcessData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes by message-type flag. System and notification messages go to the addressed user,
    ''' admin messages to OtherProcess, conference messages to the users listed in dest.
    ''' Large-storage messages are stamped with the session id and sent to LSActions. Any other flag
    ''' does nothing beyond, for CAD, stamping the session id.
    ''' </summary>
    Public Shared Function ProcessData(CUser As User, c As XmppConnection, flag As UShort, dest As String, cmd As CAD, e As protocol.client.Message) As Boolean

        Select Case flag
            Case MESSAGE_TYPE.SYSTEM, MESSAGE_TYPE.NOTIFICATION

                SendToUser(e)
            Case MESSAGE_TYPE.ADMIN


                OtherProcess(CUser, c, e, dest, cmd)
            Case MESSAGE_TYPE.CONFERENCE
                SendtoMultiUsers(CUser, dest, cmd, e)

            Case MESSAGE_TYPE.LARGE_STORAGE

                e.SetAttribute("sid", c.SessionId)
                LSActions.ProcessData(CUser, e)
            Case MESSAGE_TYPE.CAD

                e.SetAttribute("sid", c.SessionId)

            Case MESSAGE_TYPE.APP_DATA

            Case MESSAGE_TYPE.CROSS_INSTANCE

        End Select

    End Function

    ''' <summary>
    ''' Handles admin commands. Stream-host commands are stamped with this session's id, and the
    ''' request commands are then forwarded to their To user. Call requests are echoed to the
    ''' sender, and leave and add-to-room commands are delegated. Errors are logged with the user,
    ''' the command and the payload.
    ''' </summary>
    Private Shared Sub OtherProcess(CUser As User, c As XmppConnection, e As protocol.client.Message, dest As String, cmd As CAD)
        Try
            Select Case cmd

                ' VB cases do not fall through, so these six commands are accepted and ignored.
                Case CAD.DOWNLOAD_FILE, CAD.UPLOAD_FILE, CAD.UPLOAD_AVATAR, CAD.DOWNLOAD_AVATAR, CAD.CHANGE_INFORMATION, CAD.GET_OTHER_USER_INFORMATION
                Case CAD.UPLOAD_STREAM_HOSTS, CAD.RESPONSE_STREAM_HOST_PORT
                    e.SetAttribute("sid", c.SessionId)
                    Exit Select
                Case CAD.REQUEST_STREAM_HOSTS_TO_OCCUPANTS
                    If e.From Is Nothing Then
                        e.From = CType(CUser, PeerUser).JID
                    End If

                    ' The client's own sid is kept as "tsid" before "sid" is overwritten with the
                    ' session id, so the receiver gets both.
                    If e.HasAttribute("sid") Then
                        e.SetAttribute("tsid", e.GetAttribute("sid"))
                    End If

                    e.SetAttribute("sid", c.SessionId)
                    SendToUser(e)
                    Exit Select
                Case CAD.REQUEST_STREAM_HOST_PORT
                    e.SetAttribute("sid", c.SessionId)
                    SendToUser(e)
                    Exit Select
                Case CAD.CALL_REQUEST

                    CUser.Send(e)
                    Exit Select
                Case CAD.LEAVE_GROUP_CHAT

                    ProcessLeaveGroupChat(CUser, e)
                    Exit Select
                Case CAD.ADD_USER_TO_MUC

                    MUC.AddUsersToMUC(CType(CUser, PeerUser), e)
                    Exit Select

            End Select
        Catch ex As Exception
            Func.LogData(String.Format("*** Error in OtherProcess ({0}_{1}_{2}): {3}", CUser.User_Id, cmd, e.TextBase64, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Sends the sender a server-delivered receipt for chat and headline messages with a body. The
    ''' receipt swaps the message's From and To and carries its id, or the id of the message being
    ''' replaced for edits. An "mtable" attribute is copied across.
    ''' </summary>
    Private Shared Sub SendDeliveryReport(u As XUser, msg As protocol.client.Message)
        Try
            If (Not (msg.Type = protocol.client.MessageType.chat OrElse msg.Type = protocol.client.MessageType.headline)) Then
                Return
            End If

            If msg.Body Is Nothing OrElse u Is Nothing Then
                Return
            End If

            Dim messageId = msg.Id

            If msg.SelectSingleElement(GetType(advanced.MessageReplace)) IsNot Nothing Then
                messageId = (CType(msg.SelectSingleElement(GetType(advanced.MessageReplace)), advanced.MessageReplace)).Id
            End If

            ' A missing From is filled in on the original message as well, so it is set when the
            ' message is forwarded.
            If msg.From Is Nothing Then
                msg.From = u.JID
            End If

            Dim i = New protocol.client.Message()
            i.Type = protocol.client.MessageType.chat
            i.[To] = msg.From
            i.From = msg.[To]
            i.XEvent = New x.Event()
            i.XEvent.ServerDelivered = True
            i.XEvent.Id = messageId

            If msg.HasAttribute("mtable") Then
                i.SetAttribute("mtable", msg.GetAttribute("mtable"))
            End If

            u.Send(i)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends u a chat message with a server-delivered event for messageId, with the given from and
    ''' to. It is stamped "ut" with the current UTC time as text and, for files, "file" set to "1".
    ''' </summary>
    Public Shared Sub SendDeliveredEvent(u As PeerUser, messageId As String, from As Jid, [to] As Jid, Optional isFile As Boolean = False)
        Try
            If u Is Nothing Then
                Return
            End If

            Dim e = New protocol.client.Message()
            e.Type = protocol.client.MessageType.chat
            e.From = from
            e.[To] = [to]
            e.XEvent = New x.Event()
            e.XEvent.ServerDelivered = True
            e.XEvent.Id = messageId

            ' CStr formats the date with the current culture, so the text format depends on the
            ' server's locale.
            e.SetAttribute("ut", CStr(Now.ToUniversalTime()))

            If isFile Then
                e.SetAttribute("file", "1")
            End If

            u.Send(e)
        Catch ex As Exception
            Func.LogData(String.Format("*** Error in SendOfflineEvent : {0}", ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Only the cast to PeerUser runs here; a user of another type throws, and the error is logged.
    ''' </summary>
    Private Shared Sub ProcessLeaveGroupChat(CUser As User, e As protocol.client.Message)
        Try
            Dim peer = CType(CUser, PeerUser)


        Catch ex As Exception
            Func.LogData("ProcessLeaveGroupChat", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the message unread and of offline type, then hands it to LSActions for storage.
    ''' </summary>
    Private Shared Sub Process_OfflineMessage(CUser As User, dest As String, msg As protocol.client.Message)
        Try
            msg.SetAttribute("ur", "1")
            msg.SetAttribute("mt", MESSAGE_TYPE.OFFLINE_MESSAGE)

            LSActions.ProcessData(CUser, msg)
        Catch ex As Exception
            Func.LogData("*** Error in Process_OfflineMessage: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub SendToUser(ele As protocol.Packet)
        SendToUser(Nothing, ele)
    End Sub

    ''' <summary>
    ''' Delivers a packet to the connected user named by the user part of its To. Packets without To
    ''' are dropped, and an offline target drops the packet silently. When fromJId is given it
    ''' replaces From, and a packet whose target id equals that sender is not echoed back.
    ''' </summary>
    Public Shared Sub SendToUser(fromJId As Jid, ele As protocol.Packet)
        Try

            If ele.[To] Is Nothing Then
                Return
            End If

            If fromJId IsNot Nothing Then
                ele.From = fromJId
            End If

            Dim u = PeerUserCollection.GetUser(ele.[To].User)

            If u IsNot Nothing Then

                If fromJId IsNot Nothing AndAlso u.User_Id = fromJId.User Then
                    Return
                End If

                u.Send(ele)

            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sends the element to every user that GetUsers returns for this JID's user part. Each send
    ''' has its own Try, so one failing user does not stop the rest.
    ''' </summary>
    Private Shared Sub SendToAllUsers(uJId As Jid, ele As protocol.Element)
        Try

            If uJId Is Nothing Then
                Return
            End If


            Dim tmpusers = PeerUserCollection.GetUsers(uJId.User)
            For Each tmpuser As User In tmpusers
                Dim u = tmpuser

                Try
                    u.BindSend(ele)
                Catch ex As Exception
                    Func.LogData("SendToAllUsers-Inner", ex)
                End Try
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fans an IQ out to the semicolon-separated member keys in its "dest" attribute. The attribute
    ''' is removed first so recipients never see the list. The same IQ object is readdressed to each
    ''' connected member in turn. Per-member errors are ignored.
    ''' </summary>
    Public Shared Sub SendMessageToOccupants(iq As protocol.client.IQ)
        Dim toUser As XUser
        Try
            Dim users = iq.GetAttribute("dest").Split(";"c)
            iq.RemoveAttribute("dest")

            For Each u As String In users

                Try
                    toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(u)), XUser)

                    If toUser IsNot Nothing Then
                        iq.[To] = ModCommon.CreateJID(u)
                        toUser.Send(iq)
                    End If

                Catch innerEx As Exception
                End Try


            Next
        Catch ex As Exception
            Func.LogData("*** Error in SendStreamHostToOccupants", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the element to each semicolon-separated key in sUsers after removing "dest". Keys go
    ''' to GetUser without ModCommon.UserID, unlike the other fan-outs here. All errors are ignored
    ''' without logging.
    ''' </summary>
    Private Shared Sub SendtoMultiUsers(CUser As User, sUsers As String, cmd As CAD, e As protocol.Element)
        Dim toUsers = sUsers.Split(";"c)

        Dim sUserTasks = [String].Empty
        Try

            e.RemoveAttribute("dest")

            For Each sUser As String In toUsers
                Dim peer = CType(PeerUserCollection.GetUser(sUser), PeerUser)
                Try
                    If peer IsNot Nothing Then
                        peer.Send(e)
                    End If
                Catch innerEx As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Offline-type messages without a body are passed to ProcessData with the offline-message flag
    ''' and the recipient's bare JID as dest. For chat messages only a sender name is worked out.
    ''' </summary>
    Public Shared Sub StoreOfflineMessage(u As PeerUser, msg As protocol.client.Message)
        Dim userName = String.Empty

        Select Case msg.Type
            Case protocol.client.MessageType.chat
                If msg.Body IsNot Nothing Then


                    If u IsNot Nothing Then
                        userName = u.Display_Name
                    Else
                        If msg.HasAttribute("fname") Then
                            userName = msg.GetAttribute("fname")
                        End If
                    End If
                End If
            Case protocol.client.MessageType.offline


                If msg.Body Is Nothing Then

                    ProcessData(u, CUShort(MESSAGE_TYPE.OFFLINE_MESSAGE), msg.[To].Bare.ToString(), CAD.NONE, msg)

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Asks LSActions for the user's stored messages by sending a custom-type message, from the
    ''' user's JID, with mt set to SEND_LOG_MESSAGE. It is passed along with the user found under
    ''' the JID's user part.
    ''' </summary>
    Public Shared Sub RequestOfflineMessage(uJid As Jid)
        Try
            Dim reqMsg As New protocol.client.Message()
            reqMsg.Type = protocol.client.MessageType.custom
            reqMsg.From = uJid
            reqMsg.SetAttribute("mt", MESSAGE_TYPE.SEND_LOG_MESSAGE)

            LSActions.ProcessData(PeerUserCollection.GetUser(uJid.User), reqMsg)
        Catch ex As Exception
            Func.LogData("RequestOfflineMessage", ex)
        End Try
    End Sub

#End Region

#Region "CHATLOGGING"

    ''' <summary>
    ''' Queues CustomChatLog so building and storing the log message happens off the caller's
    ''' thread.
    ''' </summary>
    Public Shared Sub ThreadChatLog(log As LogMessage)
        Try
            ThreadPool.QueueUserWorkItem(Sub(a) CustomChatLog(CType(a, LogMessage)), CType(log, Object))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a LogMessage as a chat message from sender id to recipient id and stores it through
    ''' ChatLog. File entries get fi=1 and, when present, a dest list. Offline entries get ur=1, and
    ''' tooffline is set when flagged. Unset nullable flags count as False.
    ''' </summary>
    Public Shared Sub CustomChatLog(log As LogMessage)
        Try
            Dim msg = New protocol.client.Message()
            msg.Type = protocol.client.MessageType.chat
            msg.From = ModCommon.CreateJID(log.FromID)
            msg.[To] = ModCommon.CreateJID(log.ToId)
            msg.Body = log.Message

            If Not String.IsNullOrEmpty(log.MessageID) Then
                msg.Id = log.MessageID
            End If

            If log.IsFile.GetValueOrDefault() Then
                msg.SetAttribute("fi", 1)

                If Not String.IsNullOrEmpty(log.ToUsers) Then
                    msg.SetAttribute("dest", log.ToUsers)
                End If
            End If


            If log.IsOffline.GetValueOrDefault() Then
                msg.SetAttribute("ur", 1)
            End If

            If log.IsToOffline.GetValueOrDefault() Then
                msg.SetAttribute("tooffline", 1)
            End If

            ' The namespace is cleared on the message and its first child, so the stored XML
            ' carries no client namespace.
            msg.Namespace = [String].Empty

            If msg.FirstChild IsNot Nothing Then
                msg.FirstChild.Namespace = String.Empty
            End If

            ChatLog(msg)
        Catch ex As Exception
            Func.LogData("ChatLog", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Stores a logged message according to its command. VB's AndAlso binds tighter than OrElse, so
    ''' an entry is skipped when it has no body and is neither a reaction nor a vote, or whenever it
    ''' has no To. Direct messages are marked unread if the recipient is offline. Conference
    ''' messages get a member list with online flags. File conference messages get a "cdest" list.
    ''' </summary>
    Public Shared Sub LogData(log As LogUserMessage)
        Dim toKey As String
        Dim fromKey As String
        Dim toUser As PeerUser
        Try
            If log.msg.Body Is Nothing AndAlso Not log.IsReactedMessage AndAlso Not log.IsVoteMessage OrElse log.msg.[To] Is Nothing Then
                Return
            End If

            Dim body = log.msg.Body
            Dim toUsername = log.msg.[To].Bare.ToString()

            toKey = CStr(ModCommon.UserID(toUsername))
            fromKey = [String].Empty
            toUser = Nothing

            If log.user IsNot Nothing Then
                fromKey = CStr(log.user.User_Id)
            End If

            Select Case log.cmd
                Case CAD.MESSAGE, CAD.SIMPLE_PUSH, CAD.UPLOAD_OFFLINE_MESSAGE

                    ' An offline recipient makes the message count as unread ("ur" = "1") in the
                    ' store.
                    toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(toUsername)), PeerUser)
                    If toUser Is Nothing Then
                        log.msg.SetAttribute("ur", "1")
                    End If

                    ChatLog(log.msg)

                Case CAD.CHAT_CONFERENCE
                    'ConferenceChatLog
                    Dim groupChat = MUCCollection.GetGroupChat(log.msg.[To].BareJid.ToString())

                    If groupChat IsNot Nothing Then


                        Dim cUsers = groupChat.UserList
                        Dim uString = New StringBuilder()


                        ' dest lists every other room member as "key-flag", separated by
                        ' semicolons; the flag is 1 only for a connected user of type PeerUser.
                        ' For example, member 12 online and 15 offline give "12-1;15-0". If the
                        ' sender is alone in the room nothing is logged.
                        For Each muser As MUCUser In cUsers
                            toKey = CStr(ModCommon.UserID(muser.UserKey))

                            If toKey <> fromKey Then
                                Dim connected As Short = 0
                                toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(muser.UserKey)), PeerUser)


                                If toUser IsNot Nothing Then

                                    If toUser.[GetType]() Is GetType(PeerUser) Then
                                        connected = 1
                                    End If

                                End If

                                uString.AppendFormat("{0}-{1};", toKey, connected)
                            End If
                        Next

                        If uString.Length > 0 Then
                            ' The trailing semicolon is removed before the list is attached.
                            uString.Remove(uString.Length - 1, 1)
                            log.msg.SetAttribute("dest", uString.ToString())

                            ChatLog(log.msg)
                        End If
                    End If

                ' Each dest entry must be a number that fits in a Short. It is combined with the
                ' recipient's bare JID by FormatUserKey to find the member, and a non-numeric
                ' entry aborts the whole log entry. "cdest" is set even when the list is empty.
                Case CAD.FILE_CONFERENCE
                    If String.IsNullOrEmpty(log.dest) Then
                        Return
                    End If
                    Dim cDest = Split(log.dest, ";")
                    Dim sUserTasks = New StringBuilder()

                    For Each duser As String In cDest
                        If Not String.IsNullOrEmpty(duser) Then
                            toUser = Nothing
                            Dim tmpKey = ModCommon.FormatUserKey(toUsername, CShort(duser))
                            Dim connected As Short = 0
                            toUser = CType(PeerUserCollection.GetUser(ModCommon.UserID(tmpKey)), PeerUser)
                            If toUser IsNot Nothing Then
                                connected = 1
                            End If
                            sUserTasks.AppendFormat("{0}-{1};", duser, connected)

                        End If
                    Next

                    If sUserTasks.Length > 0 Then
                        sUserTasks.Remove(sUserTasks.Length - 1, 1)
                    End If

                    log.msg.SetAttribute("cdest", sUserTasks.ToString())
                    ChatLog(log.msg)
                ' Removal commands are accepted and nothing is logged.
                Case CAD.REMOVE_USER

            End Select

        Catch ex As Exception
            Func.LogData("*** Error in LogData: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chat logs are handed to LSActions with no user attached; failures are only logged.
    ''' </summary>
    Public Shared Sub ChatLog(msg As protocol.client.Message)
        Try
            LSActions.ProcessData(Nothing, msg)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

#End Region
End Class
