' Client-side file-transfer user built on an LS base connection. Received chunks go through the
' base Received event and then OnSenderSent; in FROM_LS mode this answers each chunk with the
' character of code &H79 and ";". When the server connects, the client socket's Sent event is
' relayed as OnSent with this object as sender, and Connected is raised. Authenticated reads and
' writes _userConnection directly, so it throws before a connection is set.
Imports BELREDOR
Imports BELREDOR.OMUser
Imports BELREDOR.OMLS
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS.OMClientSockets

Public Class ClusterLSFileUser
    Inherits LSBaseConnection

    ''' <summary>
    ''' FROM_LS is 0 and there is no None, so an unset TransferMode counts as FROM_LS and
    ''' setConnection attaches the reply handler.
    ''' </summary>
    Public Enum TransMode As UInt16
        FROM_LS = 0
        TO_LS = 1
    End Enum

    Event Connected(ByVal s As User)
    Event OnSent(ByVal s As User, ByVal length As Integer)
    Event OnSenderSent(ByVal s As OMSockets.OMConnection, ByVal length As Integer)

    Private _tag As String
    Public Property Authenticated() As Boolean
        Get
            Return _userConnection.Authenticated
        End Get
        Set(ByVal v As Boolean)
            _userConnection.Authenticated = v
        End Set
    End Property

    Public Property Tag() As String
        Get
            Return _tag
        End Get
        Set(ByVal value As String)
            _tag = value
        End Set
    End Property

    Public Property TransferMode As TransMode

    ''' <summary>
    ''' TransferMode must be set before this call. Each FROM_LS call adds one more reply handler.
    ''' </summary>
    Public Sub setConnection(ByVal c As OMSockets.OMConnection)
        If TransferMode = TransMode.FROM_LS Then
            AddHandler Me.OnSenderSent, AddressOf onCSToFileConnection_Sent
        End If
        MyBase.setConnection(c)
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMSockets.OMConnection, ByVal b() As Byte)
        MyBase.RaiseEvent_Received(Me, b)
        RaiseEvent OnSenderSent(_userConnection, b.Length)
    End Sub

    ''' <summary>
    ''' Server connection errors and anonymous data are ignored.
    ''' </summary>
    Protected Overrides Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As System.EventArgs)
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(ByVal s As OMSockets.OMConnection, ByVal b() As Byte)
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMSockets.OMConnection, ByVal e As System.EventArgs)
        MyBase.RaiseEvent_Disconnected(Me, e)
    End Sub

    Protected Overrides Sub ServerConnected(ByVal s As Object)
        ' s must be a WinClientSocket, or CType throws. Sent is hooked before Connected is raised,
        ' so listeners see OnSent for any later sends.
        AddHandler CType(s, WinClientSocket).Sent, AddressOf onSent_handler
        RaiseEvent Connected(Me)
    End Sub

    Private Sub onSent_handler(ByVal s As OMSockets.OMConnection, ByVal length As Integer)
        RaiseEvent OnSent(Me, length)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The port is stored as given, without parsing.
    ''' </summary>
    Public Sub New(ByVal serverIP As String, ByVal serverPort As String)
        _serverIP = serverIP
        _serverPort = serverPort
    End Sub

    Public Overrides Sub Send(ByVal bSend() As Byte)
        If Not _userConnection Is Nothing Then
            _userConnection.Send(bSend)
        End If
    End Sub

    Private Sub onCSToFileConnection_Sent(ByVal sender As OMSockets.OMConnection, ByVal length As Integer)
        sender.Send(StringToBytes(Convert.ToChar(&H79) & ";"))
    End Sub

End Class
