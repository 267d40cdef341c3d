' Answers a client's opening XMPP stream header with the server's own header and a features
' element. Before authentication it offers the PLAIN and CUSTOM_AUTH mechanisms, registration,
' STARTTLS when SSL is supported but not yet started, and any forgot-password reply. After
' authentication it offers resource binding and session instead. Errors are swallowed, so a
' failure sends nothing.
Imports BELREDOR
Imports BELREDOR.OMSockets

Public Class StreamHandler
    Public Shared Sub ProcessElement(u As OMUser.XUser, c As XmppConnection, e As Packet.protocol.client.Stream)
        Try
            ' The reply uses the connection's session id as the stream id, echoes the client's
            ' version, and sets From to the address the client opened the stream to.
            Dim s As New Packet.protocol.client.Stream() With {
                .Id = c.SessionId,
                .Prefix = "stream",
                .DefaultNamespace = "jabber:client",
                .Version = e.Version,
                .From = e.To,
                .Features = New Packet.protocol.stream.Features() With {
                            .Prefix = "stream"},
                .Language = "en"
            }
            Dim tempmsg = String.Empty

            ' A tempmsg starting with FORGOTPASSW goes to ForgotPasswordActions.Process. Its
            ' result is attached only for an unauthenticated user.
            If e.HasAttribute("tempmsg") Then
                Dim tmpmsg = e.GetAttribute("tempmsg")
                If tmpmsg.StartsWith("FORGOTPASSW") Then
                    tempmsg = ForgotPasswordActions.Process(tmpmsg)
                End If
            End If

            If Not u.Authenticated Then

                ' Remembers the address the client addressed before login.
                c.Jid = e.To
                ' Send our feautures

                s.Features.Mechanisms = New Packet.protocol.stream.Mechanisms()
                ' PLAIN and the CUSTOM-AUTH the clients use carry the same NUL-separated login (Login_Process).
                s.Features.Mechanisms.[AddChild](New Packet.protocol.stream.Mechanism(Packet.protocol.stream.MechanismType.PLAIN))
                s.Features.Mechanisms.[AddChild](New Packet.protocol.stream.Mechanism(Packet.protocol.stream.MechanismType.CUSTOM_AUTH))
                s.Features.Register = New Packet.protocol.stream.Register()

                If Not String.IsNullOrEmpty(tempmsg) Then
                    s.Features.SetAttribute("tempmsg", tempmsg)
                End If

                'Stream features with starttls
                If c.SslSupport AndAlso Not c.TLSStarted Then
                    s.Features.StartTls = New Packet.protocol.stream.StartTls()
                End If
            Else
                ' Send features with bind
                s.Features.[AddChild](New Packet.protocol.iq.Bind())
                s.Features.[AddChild](New Packet.protocol.iq.Session())
            End If
            c.Send(s.ToString())
        Catch ex As Exception

        End Try
    End Sub
End Class
