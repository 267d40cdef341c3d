Imports System

Imports BELREDOR.Stream
Imports BELREDOR.OMUser
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.stream
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec

''' <summary>
''' Answers a client's StartTLS request: it flags TLS as started, sends a Proceed element to the
''' user, then upgrades the same connection through ProceedTlsHandler. Any exception is written to
''' the log file.
''' </summary>
Public Class StartTlsHandler
    Public Shared Sub ProcessElement(ByVal u As XUser, ByVal c As XmppConnection, ByVal e As StartTls)
        Try
            c.TLSStarted = True
            Dim ele As New Proceed
            u.Send(ele)
            ProceedTlsHandler.ProcessElement(u, c, ele)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
End Class
