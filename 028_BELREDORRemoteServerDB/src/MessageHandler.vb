' Handler signature that receives a client Message along with its sender.
Imports OM.Packet.protocol.client

Public Delegate Sub MessageHandler(sender As Object, msg As Message)
