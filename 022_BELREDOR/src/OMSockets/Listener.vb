' Built from 009 Listener.vb (the copy left out there).
Imports System.Net

Namespace OMSockets

Public MustInherit Class Listener

    Public Delegate Function ValidateDeligate(ByVal ip As EndPoint) As Boolean
    Public Delegate Sub ResetDeligate()

    Public MustOverride Sub StartListen(ByVal ipEndPt As IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
    Public MustOverride Sub EndListen()

End Class
End Namespace
