' Callback signature that receives a client Message, its sender and an extra data object.
Imports OM.Packet.protocol.client

Public Delegate Sub MessageCB(sender As Object, msg As Message, data As Object)
