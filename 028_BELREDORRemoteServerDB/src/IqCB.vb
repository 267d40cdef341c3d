' Callback signature that receives an IQ packet, its sender and an extra data object.
Imports OM.Packet.protocol.client

Public Delegate Sub IqCB(sender As Object, iq As IQ, data As Object)
