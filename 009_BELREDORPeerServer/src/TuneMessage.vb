' Contract for turning a protocol Element into a TuneArgument.
Imports OM.Packet.protocol
Interface TuneMessage
    Function Tune(ByVal m As Element) As TuneArgument
End Interface
