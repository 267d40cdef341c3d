' Built from 009 Listener.vb (the copy left out there).
Imports System.Net

Namespace OMSockets

Public MustInherit Class Listener

    Public Delegate Function ValidateDeligate(ByVal ip As EndPoint) As Boolean
    Public Delegate Sub ResetDeligate()

    Public MustOverride Sub StartListen(ByVal ipEndPt As IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
    Public MustOverride Sub EndListen()

    ''' <summary>
    ''' The server's form (024's listeners override it): validate may refuse a remote address, isSSL/isFullSSL
    ''' choose TLS with the certificate, reset runs when accepting keeps failing. This base listens plainly.
    ''' </summary>
    Public Overridable Sub StartListen(ByVal ipEndPt As IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, ByVal validate As ValidateDeligate, ByVal forWeb As Boolean, ByVal isSSL As Boolean,
                                       ByVal reset As ResetDeligate, ByVal tls As System.Security.Authentication.SslProtocols, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, ByVal isFullSSL As Boolean)
        StartListen(ipEndPt, processAnonymousData)
    End Sub

End Class
End Namespace
