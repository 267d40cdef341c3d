' Abstract user bound to one connection. setConnection stores the connection and subscribes to its
' receive, disconnect and stream events, and subclasses handle the stream events through the four
' MustOverride hooks. Outgoing data goes from Element to string to bytes through the Send
' overloads and ends at the stored connection. CorrectType rewraps parsed IQ and stream elements
' as more specific types. Exceptions in the connection and send methods are logged through LogData
' and not rethrown.
Imports BELREDOR.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.accept
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Partial Friend MustInherit Class XUser
    Inherits User
    ''' <summary>
    ''' Starts False and changes only through the Authenticated setter.
    ''' </summary>
    Private _Authenticated As Boolean
    ''' <summary>
    ''' setConnection attaches these hooks to the connection's events, so each subclass decides how
    ''' stream start, elements, end and errors are handled.
    ''' </summary>
    Protected MustOverride Sub OnStreamStart(sender As OMConnection, e As Node)
    Protected MustOverride Sub OnStreamElement(sender As OMConnection, e As Node)
    Protected MustOverride Sub OnStreamEnd(sender As OMConnection, e As Node)
    Protected MustOverride Sub OnStreamError(sender As OMConnection, ex As Exception)
    Public Property Authenticated() As Boolean
        Get
            Return Me._Authenticated
        End Get
        Set(ByVal Value As Boolean)
            Me._Authenticated = Value
        End Set
    End Property
    ''' <summary>
    ''' No return type is declared, so the address string comes back as Object; there is no Nothing
    ''' check or Try here, so setConnection must have run first.
    ''' </summary>
    Public Function GetRemoteIp()
        Return Me._userConnection.RemoteEndPoint().Address.ToString()
    End Function
    Public Function GetConnection() As OMConnection
        Return Me._userConnection
    End Function
    ''' <summary>
    ''' Calling this twice with the same connection adds a second set of handlers, so each event
    ''' would run twice; RemoveConnection detaches them when given the same object.
    ''' </summary>
    Public Sub setConnection(ByVal c As XmppConnection)
        Try
            Me._userConnection = c
            AddHandler c.Received, New OMConnection.ReceivedEventHandler(AddressOf OnReceived)
            AddHandler c.Disconnected, New OMConnection.DisconnectedEventHandler(AddressOf onDisconnected)
            AddHandler c.OnStreamElement, New XmppConnection.OnStreamElementEventHandler(AddressOf OnStreamElement)
            AddHandler c.OnStreamStart, New XmppConnection.OnStreamStartEventHandler(AddressOf OnStreamStart)
            AddHandler c.OnStreamEnd, New XmppConnection.OnStreamEndEventHandler(AddressOf OnStreamEnd)
            AddHandler c.OnStreamError, New XmppConnection.OnStreamErrorEventHandler(AddressOf OnStreamError)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' New delegates to the same methods on the same instance match those added in setConnection,
    ''' so RemoveHandler detaches them. _userConnection is left set, so Send still writes to it.
    ''' </summary>
    Public Sub RemoveConnection(ByVal c As XmppConnection)
        Try
            If c Is Nothing Then Return
            RemoveHandler c.Received, New OMConnection.ReceivedEventHandler(AddressOf OnReceived)
            RemoveHandler c.Disconnected, New OMConnection.DisconnectedEventHandler(AddressOf onDisconnected)
            RemoveHandler c.OnStreamElement, New XmppConnection.OnStreamElementEventHandler(AddressOf OnStreamElement)
            RemoveHandler c.OnStreamStart, New XmppConnection.OnStreamStartEventHandler(AddressOf OnStreamStart)
            RemoveHandler c.OnStreamEnd, New XmppConnection.OnStreamEndEventHandler(AddressOf OnStreamEnd)
            RemoveHandler c.OnStreamError, New XmppConnection.OnStreamErrorEventHandler(AddressOf OnStreamError)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Elements are sent only once the connection reports Binded; before that they are dropped, not
    ''' queued.
    ''' </summary>
    Public Overrides Sub BindSend(el As [Element])
        Try
            If _userConnection Is Nothing Then Return
            ' DirectCast needs the stored connection to be an XmppSocket; any other type throws
            ' InvalidCastException, which the Catch logs, and nothing is sent.
            If DirectCast(_userConnection, XmppSocket).Binded Then
                Send(el)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Serialises the element with Node.ToString and passes the text to the String overload.
    ''' </summary>
    Public Overrides Sub Send(el As [Element])
        Try
            Send(CType(el, Node).ToString)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Overrides Sub Send(b As Byte())
        Try
            ' Every Send overload and BindSend ends here, so this check turns them all into no-ops
            ' while no connection is set.
            If _userConnection Is Nothing Then Return
            _userConnection.Send(b)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Overloads Sub Send(ByVal s As String)
        Try
            ' Conversion to bytes is left to StringToBytes, so the wire encoding is whatever that
            ' helper applies.
            Send(StringToBytes(s))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The first matching child decides the wrapper, so order matters: an IQ holding both Bind and
    ''' Session becomes a BindIq. An element that matches nothing is returned unchanged, and Nothing
    ''' comes back only after an exception.
    ''' </summary>
    Public Function CorrectType(ByVal s As XmppConnection, ByVal element As [Element]) As [Element]
        Try
            Dim ciq = TryCast(element, client.IQ)
            If ciq IsNot Nothing Then
                If ciq.SelectSingleElement(Of Bind)() IsNot Nothing Then Return New BindIq(ciq)
                If ciq.SelectSingleElement(Of Pubsub)() IsNot Nothing Then Return New PubsubIq(ciq)
                If ciq.SelectSingleElement(Of Session)() IsNot Nothing Then Return New SessionIq(ciq)
                ' Unlike the typed lookups around it, vCard is found by element name and then
                ' checked to be a Vcard.
                If TypeOf ciq.SelectSingleElement("vCard") Is Vcard Then Return New VcardIq(ciq)
                If ciq.SelectSingleElement(Of DiscoInfo)() IsNot Nothing Then Return New DiscoInfoIq(ciq)
                If ciq.SelectSingleElement(Of DiscoItems)() IsNot Nothing Then Return New DiscoItemsIq(ciq)
                If ciq.SelectSingleElement(Of protocol.iq.Version)() IsNot Nothing Then Return New VersionIq(ciq)
                If ciq.SelectSingleElement(Of [Private])() IsNot Nothing Then Return New PrivateIq(ciq)
                If ciq.SelectSingleElement(Of Roster)() IsNot Nothing Then Return New RosterIq(ciq)
                If ciq.SelectSingleElement(Of Ping)() IsNot Nothing Then Return New PingIq(ciq)
                If ciq.SelectSingleElement(Of SI)() IsNot Nothing Then Return New SIIq(ciq)
            End If
            ' A stream element is rewrapped according to the connection's default namespace; for
            ' example, jabber:component:accept yields an accept.Stream. With no PacketStream or
            ' any other namespace, the original element falls through unchanged.
            Dim [stream] = TryCast(element, BaseStream)
            If [stream] IsNot Nothing AndAlso s.PacketStream IsNot Nothing Then
                If s.PacketStream.DefaultNamespace = "jabber:client" Then
                    Return New [client].Stream([stream], s.PacketStream.DefaultNamespace)
                Else
                    If s.PacketStream.DefaultNamespace = "jabber:component:accept" Then
                        Return New [accept].Stream([stream], s.PacketStream.DefaultNamespace)
                    End If
                End If
            End If
            Return element
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Reached only after the Catch has logged an exception.
        Return Nothing
    End Function

End Class
