Imports System.Net.Sockets
Imports BELREDOR.OMLS.OMClientSockets
Imports BELREDOR.OMSockets.OMConnection
Imports System.Data
Imports BELREDOR.Plugin.PluginDetails
Imports BELREDOR.ValvaTec.Func

Public Class OboClient
    Dim _socket As WinClientSocket
    Public Event ServerStatusChange(sender As OboClient, socket As WinClientSocket, s As ConnectionState, details As String)
    Public Event MessageReceived(response)
    Public Event ClientSignout()
    Public Event ClientSigin()
    ''' <summary>
    ''' ServerIP may hold several entries separated by ';', each either host or host:port.
    ''' </summary>
    Public ServerIP As String = gLOCALIPADDRESS
    Public CurrentServerIP As String = ServerIP
    Public ServerPort As Integer = 14127
    Public AccessToken As String
    Public Token As String
    Public IsAuthenticationFailed As Boolean = False
    Public IsManualLogin As Boolean
    Public Authenticated As Boolean = False
    Public IsSignout As Boolean
    Public ConnectionStatus As ConnectionState

    Dim _jParser As JsonParser

    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' -1 means no address has connected yet. Otherwise this holds the index in the ServerIP list
    ''' that last reached ServerConnected.
    ''' </summary>
    Private _successIPIndex As Short = -1
    Private _currentIPIndex As Short

    ''' <summary>
    ''' Clears the remembered success and points back at the first address, so the next Connect
    ''' starts from the beginning of the list.
    ''' </summary>
    Public Sub RestSuccessIpIndex()
        Try
            _successIPIndex = -1
            _currentIPIndex = 0
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public ReadOnly Property SuccessIPIndex() As Short
        Get
            Return _successIPIndex
        End Get
    End Property

    Public ReadOnly Property CurrentIPIndex() As Short
        Get
            Return _currentIPIndex
        End Get
    End Property

    Public Sub Connect()
        Try
            Dim ips() As String = ServerIP.Split(";")

            If ips.Length > 1 Then
                ' Once an address has succeeded, every later Connect returns to it, overriding the
                ' increment made in OnServerErrorConnecttion.
                If _successIPIndex <> -1 Then
                    _currentIPIndex = _successIPIndex
                End If

                ' After running past the last entry, the index wraps to 0. For example, with two
                ' addresses and two failures, the index reaches 2, so the next try uses address 0.
                If _currentIPIndex >= ips.Length Then
                    RestSuccessIpIndex()
                End If

            Else
                _currentIPIndex = 0
            End If

            Dim info() As String = ips(_currentIPIndex).Trim.Split(":")
            Dim ip As String = info(0)
            Dim port As Integer

            If info.Length > 1 Then
                Integer.TryParse(info(1), port)
            End If

            ' A missing or unparsable port leaves port at 0 (Nothing for Integer), so the default
            ' of 14127 is used. For example, "host:abc" connects on 14127.
            If port = Nothing Then
                port = ServerPort
            End If

            ' Any earlier socket is torn down before its replacement is wired up.
            CloseConnection()
            _socket = New WinClientSocket
            AddHandler _socket.Connected, AddressOf ServerConnected
            AddHandler _socket.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler _socket.Received, AddressOf OnReceived
            AddHandler _socket.ErrorConnection, AddressOf OnServerErrorConnecttion
            AddHandler _socket.Disconnected, AddressOf OnServerDisconnected
            ' Each connection gets a new parser, and the previous one is disposed. Its PMessage
            ' event delivers parsed OboDataDetails to OnMessageReceived.
            _jParser?.Dispose()
            _jParser = New JsonParser
            AddHandler _jParser.PMessage, AddressOf OnMessageReceived

            ConnectionStatus = ConnectionState.Connecting
            RaiseEvent ServerStatusChange(Me, _socket, ConnectionState.Connecting, $"Connecting to {ip}...")
            CurrentServerIP = ip
            _socket.Connect(ip, port, Nothing)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' CloseConnection resets IsSignout to False, so the flag must be set after the close for it to
    ''' stay True.
    ''' </summary>
    Public Sub Signout()
        Try
            CloseConnection()
            IsSignout = True
            ClearAllValues()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub RaiseClientSignin()
        Try
            RaiseEvent ClientSigin()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Private Sub ClearAllValues()
        Try
            AccessToken = String.Empty
            Token = String.Empty
            IsManualLogin = False
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the authentication and signout flags so every new connection begins unauthenticated.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            Authenticated = False
            IsAuthenticationFailed = False
            IsSignout = False
            ConnectionStatus = ConnectionState.Closed
            ' Handlers are detached before the socket is closed, so events from the old socket no
            ' longer reach this client.
            If _socket IsNot Nothing Then
                RemoveHandler _socket.Connected, AddressOf ServerConnected
                RemoveHandler _socket.Received_Anonymous, AddressOf OnReceived_Anonymous
                RemoveHandler _socket.Received, AddressOf OnReceived
                RemoveHandler _socket.ErrorConnection, AddressOf OnServerErrorConnecttion
                RemoveHandler _socket.Disconnected, AddressOf OnServerDisconnected
                _socket.CloseConnection()
                _socket = Nothing
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Protected Sub ServerConnected(sender As WinClientSocket)
        Try
            ConnectionStatus = ConnectionState.Open
            RaiseEvent ServerStatusChange(Me, sender, ConnectionState.Open, $"Connected to {CurrentServerIP}...")
            ' A successful connect stops reconnect attempts and records which address worked. It
            ' then sends an empty AUTHENTICATE_CLIENT to begin the handshake.
            OboReconnectTimer.EndTimer()
            _successIPIndex = _currentIPIndex
            SendMessageToOboServer(Command.AUTHENTICATE_CLIENT, String.Empty)
            MainListener.StartNoOperationTimer()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Protected Sub OnReceived_Anonymous(s As BELREDOR.OMSockets.OMConnection, b() As Byte)
        Try
            Dim msg As String = BytesToString(b)
            _jParser.AddMessage(msg)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Protected Sub OnReceived(s As BELREDOR.OMSockets.OMConnection, b() As Byte)
        Try
            Dim msg As String = BytesToString(b)
            _jParser.AddMessage(msg)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Protected Sub OnServerErrorConnecttion(s As Object, e As System.EventArgs)
        Try
            ' Advancing the index makes the next Connect try the next address, but only while no
            ' address has succeeded yet.
            _currentIPIndex += 1
            Authenticated = False
            ConnectionStatus = ConnectionState.Broken
            Dim ev As String = String.Empty
            If e IsNot Nothing Then ev = CType(e, SocketAsyncEventArgs).SocketError.ToString
            RaiseEvent ServerStatusChange(Me, s, ConnectionState.Broken, ev)
            ' Both the error handler and the disconnect handler hand recovery to the reconnect
            ' timer instead of reconnecting inline.
            OboReconnectTimer.StartTimer()
            MainListener.StartNoOperationTimer()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Protected Sub OnServerDisconnected(s As Object, e As System.EventArgs)
        Try
            Authenticated = False
            ConnectionStatus = ConnectionState.Broken
            Dim ev As String = String.Empty
            If e IsNot Nothing Then ev = CType(e, SocketAsyncEventArgs).SocketError.ToString
            RaiseEvent ServerStatusChange(Me, s, ConnectionState.Broken, ev)
            OboReconnectTimer.StartTimer()
            MainListener.StartNoOperationTimer()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Sub OnMessageReceived(response As OboDataDetails)
        Try
            ' The first message after connecting is taken as the handshake reply, whatever its
            ' type. Authenticated must be set before SendSettings, which exits while it is False.
            ' Later messages are dispatched by type, and unknown types are ignored.
            If Not Authenticated Then
                Authenticated = True
                _socket.Authenticated = True
                SendSettings()
            Else
                Select Case response.type
                Case Command.VALIDATE_USER_PASSWORD
                    OboActions.AuthenticateClient(response)
                Case Command.SEND_OUM_USERS
                    OboActions.SendOUMUsers(response.message)
                Case Command.SEND_OUM_CHATROOMS
                    OboActions.SendOUMChatRooms(response.message)
                Case Command.SEND_EMBED_MESSAGE
                    SendEmbedMessage()
                End Select
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub Send(Of T)(obj As T)
        Try
            Send(OboActions.ToJsonByte(obj))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub Send(b() As Byte)
        Try
            ' With no open socket, the data is dropped silently.
            If _socket Is Nothing Then Exit Sub
            _socket.Send(b)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub SendMessageToOboServer(type As String, message As String, Optional arg1 As String = "")
        Try
            Dim m As New OboDataDetails() With {.type = type, .message = message, .arg1 = arg1}
            Send(Of OboDataDetails)(m)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub SendPingMessage()
        Try
            ' Pings are sent only on an authenticated link.
            If Authenticated = False Then Exit Sub
            SendMessageToOboServer(Command.PING, String.Empty)
            Console.WriteLine("SendPingMessage: " & Now)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub SendEmbedMessage()
        Try
            If Authenticated = False Then Exit Sub
            Dim cl = CompanyLogCollection.GetCompanyLog(gCOMPANYID)
            Dim msg As New Text.StringBuilder
            Dim path As String = IO.Path.Combine(cl.LogPath, gCOMPANYID)
            ' The message has the form logpath\company;Notes, Embedding;cloudpath. For example,
            ' LogPath "Logs", company "C1" and no drive path give "Logs\C1;Notes, Embedding;".
            msg.Append(path).Append(";")
            msg.Append("Notes, Embedding").Append(";")

            If Not String.IsNullOrEmpty(gDRIVEPATH) Then
                Dim cloudPath As String = IO.Path.Combine(gDRIVEPATH, gCOMPANYID)
                msg.Append(cloudPath)
            End If

            SendMessageToOboServer(Command.SEND_EMBED_MESSAGE, msg.ToString())
            Console.WriteLine("SendEmbedMessage: " & Now)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Sub SendSettings()
        Try
            ' Nothing is sent until the handshake completes or if the plugin has no details. The
            ' payload is the plugin's MoreDetails text as stored.
            If Authenticated = False Then Exit Sub
            Dim p = PluginAction.GetPluginDetails(GetPluginID("OM.Obo"))
            If p Is Nothing Then Exit Sub
            SendMessageToOboServer(Command.UPDATE_SETTINGS, p.MoreDetails)
            Console.WriteLine("SendSettings: " & Now)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

End Class
