' Runs three inbound socket listeners bound to IPv6Any: a plain one, an SSL one and a full SSL
' one, and all of them hand received data to SSActions.ProcessAnonymousData. Init prepares
' SASCollection and FileCollection, then StartListen opens the plain port and after that the two
' secure ports. SSStatus holds the latest outcome as text. Each listener field also serves as a
' started flag: start methods return early while it is set, and stop methods clear it after
' EndListen, so a later start can create the listener again.
Imports System.Security.Cryptography.X509Certificates

Imports BELREDOR.OMLS
Imports System.Security.Authentication

Public Class SSListener
    Implements IListener
    Dim _listener As BELREDOR.OMSockets.Listener
    Dim _SSLlistener As BELREDOR.OMSockets.Listener
    Dim _fullSSLlistener As BELREDOR.OMSockets.Listener

    Private _SSStatus As String = String.Empty
    Public Property SSStatus As String
        Get
            Return _SSStatus
        End Get
        Set(value As String)
            _SSStatus = value
        End Set
    End Property
    Public Sub Init() Implements IListener.Init
        SASCollection.Init()
        FileCollection.Init()
        StartListen()
    End Sub
    Sub StartListen() Implements IListener.StartListen
        Try
            If _listener IsNot Nothing Then Return
            _listener = New BELREDOR.OMSockets.FileListener()

            Dim ipe As Net.IPEndPoint = New Net.IPEndPoint(System.Net.IPAddress.IPv6Any, LSConfigure.ListenSwitchingServerPort)
            _listener.StartListen(ipe, AddressOf SSActions.ProcessAnonymousData)

            SSStatus = "Running"
            Console.WriteLine("Switching Server Started!")

            ' The secure listeners start only after the plain one is up. Each catches its own
            ' errors, so a failed SSL start leaves the plain listener running while SSStatus shows
            ' the SSL error.
            StartSSLListen()
            StartFullSSLListen()
        Catch ex As Exception
            SSStatus = "Error:" & ex.Message
            Console.WriteLine("SS Error:" & ex.Message)
            ' A failure here shuts down all three listeners through StopListen.
            Me.StopListen()
        End Try
    End Sub
    Private Sub StartSSLListen()
        Try

            If _SSLlistener IsNot Nothing Then Return

            ' The certificate is loaded again on every start from the configured name and
            ' password, so a bad file or password throws here and is handled by the catch.
            Dim certificate As X509Certificate2 = New X509Certificate2(modCommon.gCertificateName, modCommon.gCertificatePassw)
            _SSLlistener = New BELREDOR.OMSockets.FileListener()

            Dim protocols As SslProtocols = modCommon.GetTLSProtocols()
            Dim ipe As Net.IPEndPoint = New Net.IPEndPoint(System.Net.IPAddress.IPv6Any, LSConfigure.ListenSwitchingSSLServerPort)
            _SSLlistener.StartListen(ipe, AddressOf SSActions.ProcessAnonymousData, Nothing, False, True, Nothing, protocols, certificate, False)
            SSStatus = "Running"
            Console.WriteLine("SSL Switching Server Started!")
        Catch ex As Exception
            SSStatus = "SSL-Error:" & ex.Message
            Console.WriteLine("SS-SSL Error:" & ex.Message)
            Me.StopSSLListen()
        End Try
    End Sub
    Private Sub StartFullSSLListen()
        Try

            If _fullSSLlistener IsNot Nothing Then Return

            Dim certificate As X509Certificate2 = New X509Certificate2(modCommon.gCertificateName, modCommon.gCertificatePassw)
            _fullSSLlistener = New BELREDOR.OMSockets.FileListener()

            Dim protocols As SslProtocols = modCommon.GetTLSProtocols()
            Dim ipe As Net.IPEndPoint = New Net.IPEndPoint(System.Net.IPAddress.IPv6Any, LSConfigure.ListenSwitchingFullSSLServerPort)
            ' This is the same call as the SSL listener apart from the last argument, True, which
            ' is the only difference between the two secure listeners.
            _fullSSLlistener.StartListen(ipe, AddressOf SSActions.ProcessAnonymousData, Nothing, False, True, Nothing, protocols, certificate, True)

            ' Unlike the other two start methods, success here leaves SSStatus unchanged.
            Console.WriteLine("Full SSL Switching Server Started!")
        Catch ex As Exception
            SSStatus = "SSL-Error:" & ex.Message
            Console.WriteLine("SS-SSL Error:" & ex.Message)
            Me.StopFullSSLListen()
        End Try
    End Sub
    Private Sub StopFullSSLListen()
        Try
            If _fullSSLlistener Is Nothing Then Return
            _fullSSLlistener.EndListen()
            ' Every stop method disposes the file collection, so one StopListen call can run
            ' FileCollection.Dispose up to three times.
            FileCollection.Dispose()
            _fullSSLlistener = Nothing
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("SSListener-SSL-StopListen", ex)
        End Try
    End Sub
    Sub StopListen() Implements IListener.StopListen
        Try
            ' The secure listeners are stopped only from here, after the plain one, so this early
            ' return also leaves them running.
            If _listener Is Nothing Then Return
            _listener.EndListen()
            FileCollection.Dispose()
            _listener = Nothing
            Me.StopSSLListen()
            Me.StopFullSSLListen()
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("SSListener-StopListen", ex)
        End Try
    End Sub

    Private Sub StopSSLListen()
        Try

            If _SSLlistener Is Nothing Then Return
            _SSLlistener.EndListen()
            FileCollection.Dispose()
            _SSLlistener = Nothing
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("SSListener-SSL-StopListen", ex)
        End Try
    End Sub
End Class
