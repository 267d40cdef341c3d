Imports System.Net.Sockets
Imports System.Net
Imports BELREDOR.Common.Func

''' <summary>
''' Accepts TCP clients on a dual-mode IPv6 socket and wraps each one in a FileSocket. After a
''' failed accept it restarts listening, but only for a limited number of failures in a row.
''' </summary>
Friend Class FileListener : Inherits Listener

    ''' <summary>
    ''' Listening socket. It is replaced on every StartListen call, including the restarts that
    ''' WinSocketClientConnect triggers after accept failures.
    ''' </summary>
    Private _socket As Socket
    Private _p As OMConnection.ProcessAnonymousDataDeligate
    Private _forWeb As Boolean = False
    Private _ipEndPt As IPEndPoint
    ''' <summary>
    ''' Counts consecutive accept failures. A successful accept resets it to zero, and restarts stop
    ''' once it reaches 5.
    ''' </summary>
    Private _connectionCnt As Int16
    ''' <summary>
    ''' EndListen clears this flag, so the accept failure caused by closing the socket does not
    ''' restart listening.
    ''' </summary>
    Private _listening As Boolean = False

    Public Sub New()
    End Sub

    Public Overrides Sub StartListen(ByVal ipEndPt As System.Net.IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate)
        Try
            _ipEndPt = ipEndPt
            _p = processAnonymousData
            _listening = True
            ' Any previous socket is closed first, so a restart can bind the same endpoint again.
            If _socket IsNot Nothing Then
                _socket.Close()
                _socket = Nothing
            End If

            _socket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)
            ' With IPv6Only off, the socket also accepts IPv4 clients as IPv4-mapped addresses.
            ' ipEndPt must still be an IPv6 endpoint, or Bind throws.
            _socket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)
            _socket.Bind(ipEndPt)
            _socket.Listen(50)
            _socket.BeginAccept(AddressOf WinSocketClientConnect, Nothing)
        Catch ex As Exception
            LogData("*** Error on StartListen: " & ex.Message)
            ' The error is logged and rethrown. Restarts from WinSocketClientConnect swallow it.
            Throw
        End Try
    End Sub

    Private Sub WinSocketClientConnect(ByVal ar As IAsyncResult)
        Try
            ' Each accepted client gets its own FileSocket, whose constructor posts the first
            ' handshake read. The next BeginAccept is issued only after that.
            Dim fSocket As New FileSocket(_socket.EndAccept(ar), _p)
            _socket.BeginAccept(AddressOf WinSocketClientConnect, Nothing)
            _connectionCnt = 0
        Catch ex As Exception
            _connectionCnt += 1
            ' Example: four failures in a row give counts 1 to 4, and each one restarts. The fifth
            ' makes the count 5, so no restart happens and no accept stays pending.
            If _listening AndAlso _connectionCnt < 5 Then
                Try
                    StartListen(_ipEndPt, _p)
                Catch ex2 As Exception
                End Try
            End If
        End Try
    End Sub

    Public Overrides Sub EndListen()
        Try
            _listening = False
            _socket.Close()
        Catch ex As Exception
            LogData("*** Error on EndListen: " & ex.Message)
        End Try
    End Sub

End Class
