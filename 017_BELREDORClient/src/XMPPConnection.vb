''' <summary>
''' Base for connections that own a single OMConnection and pass its events to abstract handlers in
''' the subclass. Each Connect detaches and closes any previous connection, then creates a fresh
''' ClientSocket and wires its events to those handlers, so callbacks from an old socket no longer
''' reach the subclass. The parameterless Connect takes its target from ServerIP and ServerPort.
''' Dispose closes the connection, clears Authenticated, removes the handlers and drops the
''' reference, so a later Connect starts from nothing.
''' </summary>
Public MustInherit Class XMPPConnection
    Protected _userConnection As OMConnection
    Protected _receivedData As New System.Text.StringBuilder
    Protected _received As Byte()

    Public ServerIP As String
    Public ServerPort As Long

    Protected MustOverride Sub ServerConnected(s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal bF() As Byte)
    Protected MustOverride Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As System.EventArgs)
    Protected MustOverride Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
    Protected MustOverride Sub onDisconnected(ByVal s As OMConnection, ByVal e As System.EventArgs)

    Public MustOverride Sub Send(ByVal b() As Byte)

    Public Overridable Function Connect() As Boolean
        Dim result As Boolean
        Try
            ' ServerPort is a Long and is narrowed with CInt later; a value outside the Integer
            ' range throws OverflowException, which that overload catches before it returns False.
            result = Me.Connect(Me.ServerIP, Me.ServerPort)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return result
    End Function

    Public Overridable Function Connect(ByVal ip As String, ByVal port As Long) As Boolean
        Dim result As Boolean
        Try
            ' Handlers are removed before closing, so anything the old connection raises while
            ' closing is not seen by the subclass.
            If Not _userConnection Is Nothing Then
                DetachHandlers(_userConnection)
                _userConnection.CloseConnection()
            End If

            Dim newSocket As ClientSocket
            newSocket = New ClientSocket
            _userConnection = newSocket
            AddHandler _userConnection.Received, AddressOf OnReceived
            AddHandler _userConnection.Disconnected, AddressOf onDisconnected
            AddHandler newSocket.Connected, AddressOf ServerConnected
            AddHandler newSocket.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler newSocket.ErrorConnection, AddressOf OnServerErrorConnecttion

            Console.WriteLine("Connecting Server: {0}:{1}", ip, port)

            result = newSocket.Connect(ip, CInt(port), Nothing, False, False)
        Catch ex As Exception
            Func.AppendFile(ex)
            result = False
        End Try
        Return result
    End Function

    Public Overridable Sub Dispose()
        Try
            If Not _userConnection Is Nothing Then

                ' Unlike Connect, handlers are removed only after closing here, so events raised
                ' during the close still reach the subclass.
                _userConnection.CloseConnection()
                _userConnection.Authenticated = False

                DetachHandlers(_userConnection)

                _userConnection = Nothing
            End If
        Catch
        End Try
    End Sub

    Private Sub DetachHandlers(ByVal conn As OMConnection)
        RemoveHandler conn.Received, AddressOf OnReceived
        RemoveHandler conn.Disconnected, AddressOf onDisconnected
        RemoveHandler conn.ErrorConnection, AddressOf OnServerErrorConnecttion
        ' Connected and Received_Anonymous exist only on ClientSocket, so they need the cast; for
        ' other OMConnection types only the three shared events are removed.
        Dim cs As ClientSocket = TryCast(conn, ClientSocket)
        If cs IsNot Nothing Then
            RemoveHandler cs.Connected, AddressOf ServerConnected
            RemoveHandler cs.Received_Anonymous, AddressOf OnReceived_Anonymous
        End If
    End Sub

End Class
