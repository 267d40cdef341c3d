' Defines the connection states and the delegate signatures used for stanza and event callbacks.
Imports System.Net.Sockets

''' <summary>
''' Members are implicitly numbered from 0, so an unset TConnectionState field reads as
''' Disconnected.
''' </summary>
Public Enum TConnectionState
    Disconnected
    Connecting
    ConnectionFailed
    Connected
    Authenticating
    Authenticated
    Binding
    Binded
    StartSession
    StartCompression
    Compressed
    SessionStarted
    Securing
    Registering
    Registered
    RequestDiscoItems
    ResponseDiscoItems
    RequestStreamer
    ResponseStreamer
    RequestByteStream
    ResponseByteStream
    None
End Enum

''' <summary>
''' The CB delegates carry an extra data object alongside the stanza, while the Handler delegates
''' below take only the sender and the stanza.
''' </summary>
Public Delegate Sub TIqCB(sender As Object, iq As BELREDOR.Packet.protocol.client.IQ, data As Object)
Public Delegate Sub TMessageCB(sender As Object, msg As BELREDOR.Packet.protocol.client.Message, data As Object)
Public Delegate Sub TPresenceCB(sender As Object, pres As BELREDOR.Packet.protocol.client.Presence, data As Object)
Public Delegate Sub TIqHandler(sender As Object, iq As BELREDOR.Packet.protocol.client.IQ)
Public Delegate Sub TMessageHandler(sender As Object, msg As BELREDOR.Packet.protocol.client.Message)
Public Delegate Sub TPresenceHandler(sender As Object, pres As BELREDOR.Packet.protocol.client.Presence)
Public Delegate Sub TSaslEventHandler(sender As Object, args As TSaslEventArgs)
Public Delegate Sub TObjectHandler(sender As Object)
Public Delegate Sub TXmppElementHandler(sender As Object, e As BELREDOR.Packet.protocol.Element)
