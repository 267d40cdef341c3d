Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser

''' <summary>
''' The socket side of the contact-server connection (written from CSConnection, in the way of
''' LSBaseConnection and SSBaseConnection): Connect alternates between the options "ContactServer"
''' and "ContactServer2", an empty host meaning this machine and an empty port the contact-server
''' listen port.
''' </summary>
Public MustInherit Class CSBaseConnection
    Inherits XUser

    Protected ConnectingCounter As Short = 1
    Protected MustOverride Sub ServerConnected(ByVal s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal bF As Byte())
    Protected MustOverride Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As System.EventArgs)

    ''' <summary>True once the connect has been started; the outcome comes through the handlers.</summary>
    Public Overridable Function Connect() As Boolean
        Dim x As New XmppClientSocket
        Try
            MyBase.setConnection(x)
            AddHandler x.Connected, AddressOf ServerConnected
            AddHandler x.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler x.ErrorConnection, AddressOf OnServerErrorConnecttion

            Dim details As String
            If ConnectingCounter = 1 Then
                details = ConfigOpt.GetOption("ContactServer", "")
                ConnectingCounter = 2
            Else
                ConfigOpt.Reload()
                details = ConfigOpt.GetOption("ContactServer2", "")
                If String.IsNullOrEmpty(details) Then details = ConfigOpt.GetOption("ContactServer", "")
                ConnectingCounter = 1
            End If
            LSConfigure.ContactServer = modCommon.ServerIP(details)
            LSConfigure.ContactServerPort = modCommon.ServerPort(details)
            If String.IsNullOrEmpty(LSConfigure.ContactServer) Then LSConfigure.ContactServer = gLOCALIPADDRESS
            If String.IsNullOrEmpty(LSConfigure.ContactServerPort) Then LSConfigure.ContactServerPort = LSConfigure.ListenContactServerPort
            Console.WriteLine("Connecting Contact Server: {0}:{1}", LSConfigure.ContactServer, LSConfigure.ContactServerPort)
            x.Socks5Connect(LSConfigure.ContactServer, LSConfigure.ContactServerPort, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
