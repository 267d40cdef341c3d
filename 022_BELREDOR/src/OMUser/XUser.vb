' Binds a user to a single XMPP connection, forwards that connection's events to stream handlers
' that subclasses must supply, and pushes outgoing data back through it. setConnection must run
' before GetRemoteIp or any Send call, because they all use the stored connection, and
' RemoveConnection undoes the event wiring. CorrectType sits beside this plumbing and turns
' generic parsed elements into specialised IQ or stream objects. Every public routine except
' GetRemoteIp and GetConnection catches and discards its own exceptions, so failures never reach
' callers.
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.OMSockets
Imports OM.Packet.protocol
Imports OM.Packet.protocol.accept
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq

Namespace OMUser
    Partial Public MustInherit Class XUser
        Inherits User

        ''' <summary>
        ''' Protected, so only a subclass that supplies the four stream handlers can create a user.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        Public Property Authenticated As Boolean

        ''' <summary>
        ''' setConnection subscribes these to the connection events of the same names, so a subclass
        ''' sees stream start, each element, stream end and stream errors for the bound connection.
        ''' </summary>
        Protected MustOverride Sub OnStreamStart(sender As OMConnection, e As Node)
        Protected MustOverride Sub OnStreamElement(sender As OMConnection, e As Node)
        Protected MustOverride Sub OnStreamEnd(sender As OMConnection, e As Node)
        Protected MustOverride Sub OnStreamError(sender As OMConnection, ex As Exception)

        ''' <summary>
        ''' The return type is not declared, so the value comes back as Object holding the address
        ''' text. It reads _userConnection directly, so it depends on setConnection having run and
        ''' is not guarded by a Try.
        ''' </summary>
        Public Function GetRemoteIp()
            Dim endPoint As System.Net.IPEndPoint

            endPoint = _userConnection.RemoteEndPoint()

            Return endPoint.Address.ToString()
        End Function

        ''' <summary>
        ''' Returns whatever setConnection stored, or Nothing if it has not been called.
        ''' </summary>
        Public Function GetConnection() As OMConnection
            Return _userConnection
        End Function


        ''' <summary>
        ''' Stores the connection first and then subscribes, so handlers can already reach it
        ''' through GetConnection. A previously bound connection is neither unsubscribed nor
        ''' replaced in its events, and calling this twice with the same connection subscribes the
        ''' handlers twice. Pair each call with RemoveConnection.
        ''' </summary>
        Public Sub setConnection(c As XmppConnection)
            Try

                _userConnection = c

                AddHandler c.Received, AddressOf OnReceived
                AddHandler c.Disconnected, AddressOf onDisconnected

                ' A connection error goes to the same handler as a normal disconnect, so both end
                ' the session the same way.
                AddHandler c.ErrorConnection, AddressOf onDisconnected

                AddHandler c.OnStreamElement, AddressOf OnStreamElement
                AddHandler c.OnStreamStart, AddressOf OnStreamStart
                AddHandler c.OnStreamEnd, AddressOf OnStreamEnd
                AddHandler c.OnStreamError, AddressOf OnStreamError

                If TRACE_LOG = True Then
                    AppendFile("XUser-setConnection : " & c.SessionId)
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Detaches exactly the handlers that setConnection attached; leaving any attached would
        ''' keep this user receiving events from a dropped connection. It does not clear
        ''' _userConnection, so GetConnection and Send still use the old connection afterwards.
        ''' </summary>
        Public Sub RemoveConnection(c As XmppConnection)
            Try
                ' A Nothing connection is only traced and ignored rather than raising an error.
                If c Is Nothing Then
                    If TRACE_LOG = True Then
                        AppendFile("XUser-RemoveConnection connection is nothing ")
                    End If
                    Return
                End If
                RemoveHandler c.Received, AddressOf OnReceived
                RemoveHandler c.Disconnected, AddressOf onDisconnected
                RemoveHandler c.ErrorConnection, AddressOf onDisconnected

                RemoveHandler c.OnStreamElement, AddressOf OnStreamElement
                RemoveHandler c.OnStreamStart, AddressOf OnStreamStart
                RemoveHandler c.OnStreamEnd, AddressOf OnStreamEnd
                RemoveHandler c.OnStreamError, AddressOf OnStreamError

                If TRACE_LOG = True Then
                    AppendFile("XUser-RemoveConnection : " & c.SessionId)
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Outgoing elements are serialised to XML text with Node.ToString, then passed down the
        ''' chain string to bytes to connection.
        ''' </summary>
        Public Overrides Sub Send(el As Element)
            Try
                Send(CType(el, Node).ToString())
            Catch ex As Exception

            End Try
        End Sub


        ''' <summary>
        ''' Final step of every Send overload. Any failure here, including a missing connection, is
        ''' swallowed, so sending never reports an error.
        ''' </summary>
        Public Overrides Sub Send(b As Byte())
            Try
                _userConnection.Send(b)
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Converts the text with StringToBytes and hands it to the byte overload.
        ''' </summary>
        Public Overloads Sub Send(s As String)
            Try
                Send(StringToBytes(s))
            Catch ex As Exception

            End Try
        End Sub


        ''' <summary>
        ''' Wraps a parsed element in a typed class chosen by its content, and the first test that
        ''' matches wins. For example, an IQ holding both a Bind and a Pubsub child becomes a
        ''' BindIq. An IQ matching none of the tests falls through and comes back unchanged, and an
        ''' exception makes the function return Nothing.
        ''' </summary>
        Public Function CorrectType(ByVal s As XmppConnection, ByVal element As Element) As Element
            Try
                ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                ' ► IQ PACKET
                Dim iqPacket = TryCast(element, Packet.protocol.client.IQ)
                If iqPacket IsNot Nothing Then
                    ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                    ' ► Bind
                    If iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Bind)() IsNot Nothing Then
                        Return New BindIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► PubSub
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Pubsub)() IsNot Nothing Then
                        Return New PubsubIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► Session
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Session)() IsNot Nothing Then
                        Return New SessionIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► vCard
                    ElseIf TypeOf iqPacket.SelectSingleElement("vCard") Is BELREDOR.Packet.protocol.iq.Vcard Then
                        Return New VcardIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► Disco
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.DiscoInfo)() IsNot Nothing Then
                        Return New DiscoInfoIq(iqPacket)
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.DiscoItems)() IsNot Nothing Then
                        Return New DiscoItemsIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► Version
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Version)() IsNot Nothing Then
                        Return New VersionIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► Private
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Private)() IsNot Nothing Then
                        Return New PrivateIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► Roster
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.iq.Roster)() IsNot Nothing Then
                        Return New RosterIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ► Ping
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.Ping)() IsNot Nothing Then
                        Return New PingIq(iqPacket)
                        ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        ' ►  SI-SOCKS 5 filetransfert
                    ElseIf iqPacket.SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.SI)() IsNot Nothing Then
                        Return New SIIq(iqPacket)
                    End If
                End If
                ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                ' ► STREAM
                Dim streamElement = TryCast(element, BaseStream)
                ' The stream class depends on the connection's default namespace rather than on
                ' the element. Any namespace other than the two tested leaves the element as it
                ' was.
                If streamElement IsNot Nothing Then
                    ' ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                    ' ► jabber:client(stream)
                    If s.PacketStream.DefaultNamespace = "jabber:client" Then
                        Return New BELREDOR.Packet.protocol.client.Stream(streamElement, s.PacketStream.DefaultNamespace)
                        '   ◄═════════════════════════════════════════════════════════════════════════════════════════════════════
                        '   ► jabber:component:accept (stream)
                    ElseIf s.PacketStream.DefaultNamespace = "jabber:component:accept" Then
                        Return New BELREDOR.Packet.protocol.accept.Stream(streamElement, s.PacketStream.DefaultNamespace)
                    End If
                End If
                ' Fallback for anything not recognised above: the caller gets back the same object
                ' it passed in.
                Return element
            Catch ex As Exception

            End Try
        End Function

    End Class
End Namespace
