Imports BELREDOR.Client

''' <summary>
''' Contract for one file-transfer link: a connect method or SetConnection supplies the connection,
''' then Send, HasConnection and CloseConnection act on it, and traffic is reported through the
''' events above.
''' </summary>
Public Interface IFileRouter
    Event Connected(ByVal s As Object)
    Event Sent(ByVal sender As OMConnection, ByVal length As Integer)
    Event Received(ByVal sender As OMConnection, ByVal b As Byte())
    Event Disconnected(ByVal sender As OMConnection, ByVal e As EventArgs)
    Event ErrorConnection(ByVal sender As Object, ByVal e As EventArgs)
    Sub InitializeSocket()
    ''' <summary>
    ''' Both connect methods take a hash that implementations may send to the peer once connected.
    ''' </summary>
    Sub ConnectToServerBySender(ByVal server As String, ByVal port As Integer, ByVal hash As String)
    Sub ConnectToServerByReceiver(ByVal server As String, ByVal port As Integer, ByVal hash As String)
    Sub SetConnection(ByVal c As OMConnection)
    Sub Send(ByVal m As Message)
    Sub CloseConnection()
    Function HasConnection() As Boolean
    Sub Dispose()
End Interface
