''' <summary>
''' Bundles a connection and a protocol node into one argument object.
''' </summary>
Friend NotInheritable Class StreamElementArgs
    Public sender As BELREDOR.OMSockets.OMConnection
    Public e As BELREDOR.Packet.protocol.Node
End Class
