' Handler signature that receives a protocol Element along with its sender.
Imports OM.Packet.protocol

Public Delegate Sub XmppElementHandler(sender As Object, e As Element)
