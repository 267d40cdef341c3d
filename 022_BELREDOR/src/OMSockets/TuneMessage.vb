' Contract that maps an outgoing element to a TuneArgument before sending.
Imports BELREDOR.Packet.protocol

Namespace OMSockets
    Public Interface TuneMessage
        Function Tune(m As Element) As TuneArgument
    End Interface
End Namespace
