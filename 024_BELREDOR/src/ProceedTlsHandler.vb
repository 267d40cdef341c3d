Imports BELREDOR.Stream
Imports BELREDOR.OMUser
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.stream
Imports BELREDOR.OMSockets
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Handles the server's TLS proceed step by marking the connection as SSL and starting TLS on it.
''' The server certificate is loaded once from the configured file and password and shared by every
''' connection.
''' </summary>
Public Class ProceedTlsHandler

    Private Shared ReadOnly _certificate As New X509Certificate2(gCertificateName, gCertificatePassw)

    Public Shared Sub ProcessElement(ByVal u As XUser, ByVal c As XmppConnection, ByVal e As Proceed)
        c.IsSSLConnection = True
        DirectCast(c, XmppSSLSocket).StartTLS(_certificate)
    End Sub
End Class
