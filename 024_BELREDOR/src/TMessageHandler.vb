Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Signature for handlers that receive a message stanza and its sender object.
''' </summary>
Public Delegate Sub TMessageHandler(ByVal sender As Object, ByVal msg As Message)
