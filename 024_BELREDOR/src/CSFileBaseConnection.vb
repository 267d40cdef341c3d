' Abstract base for a client that opens a socket to the configured contact server and stores it in
' the inherited User. Connect, anonymous-receive and error events are routed to members that
' subclasses must supply.
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets
Imports BELREDOR.OMLS.Config

Public MustInherit Class CSFileBaseConnection
    Inherits User

    Protected MustOverride Sub ServerConnected(ByVal s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal bF As Byte())
    Protected MustOverride Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As System.EventArgs)
    Public Overridable Function Connect() As Boolean
        Try
            Dim _wcs = New BELREDOR.OMLS.OMClientSockets.WinClientSocket
            MyBase.setConnection(_wcs)
            ' Handlers are attached before Connect is called, so an event raised during the call
            ' is not missed.
            AddHandler _wcs.Connected, AddressOf ServerConnected
            AddHandler _wcs.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler _wcs.ErrorConnection, AddressOf OnServerErrorConnecttion
            ' CInt throws on a non-numeric port setting, which makes Connect return False.
            _wcs.Connect(LSConfigure.ContactServer, CInt(LSConfigure.ContactServerPort), Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
