Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Signature for handlers that receive a presence stanza and its sender object.
''' </summary>
Public Delegate Sub TPresenceHandler(ByVal sender As Object, ByVal pres As Presence)
