''' <summary>
''' TCP client link that receives in 1024-byte reads and sends queued messages in chunks of at most
''' 1024 bytes.
''' </summary>
Public Class WinClientSocket
  Inherits OMConnection


  ' ref: http://www.codeproject.com/KB/cpp/simplesocket.aspx?fid=36867&df=90&mpp=50&noise=1&sort=Position&view=Quick&fr=51
  '      http://www.codeproject.com/KB/IP/Wake_On_Lan.aspx?msg=2886595 --- WOL

  Private _cSocket As System.Net.Sockets.Socket   ' the core socket
  Private _useProxyServer As Boolean              ' so far not used
  Private _useFileServer As Boolean


  Public Event Connected(ByVal s As WinClientSocket)                   ' Raised when connection successful; successful has been decided when ReceiveBegin calledback
  Public Event Received_Anonymous(ByVal sender As OMConnection, ByVal b As Byte())   ' redefine Received Event, anonymous client exchange message in byte() to identify itself
  Public Event Sent(ByVal sender As OMConnection, ByVal length As Integer)


  ''' <summary>
  ''' IPv4 and IPv6 literals count as addresses; anything else is resolved as a host name.
  ''' </summary>
  Private Function IsIPAddress(ByVal addrString As String) As Boolean
    Dim val As Net.IPAddress = Nothing
    Return Net.IPAddress.TryParse(addrString, val)
  End Function


  Public Function Connect(ByVal server As String, ByVal port As Integer) As Boolean

    ' An IPv6 socket, once dual mode is set below, can reach both IPv4 and IPv6 servers.
    If _cSocket IsNot Nothing Then _cSocket.Close()
    _cSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetworkV6, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

    ' Configure the socket to be dual stack (Default state of the socket is single stack),
    ' this also what the MS example uses, see reference: 'http://msdn.microsoft.com/en-us/library/system.net.sockets.socket.dualmode.aspx
    _cSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IPv6, System.Net.Sockets.SocketOptionName.IPv6Only, False)


    ' create event args to hold connection information
    Dim connectEventArgs As New Net.Sockets.SocketAsyncEventArgs



    ' if server IP address is resolved firstly
    _useProxyServer = False


    ' if server is IP Address then set connect end point target to it
    Try
    If IsIPAddress(server) Then
      Dim ep As System.Net.IPEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(server), port)
      connectEventArgs.RemoteEndPoint = ep
    Else
      ' else, resolve the host name and set the end point target to it
      Dim targetServer = System.Net.Dns.GetHostEntry(server)

      ' Only the first resolved address is used; an unresolvable name throws out of Connect.
      Dim ep As System.Net.IPEndPoint = New System.Net.IPEndPoint(targetServer.AddressList(0), port)  ' V6? will throw Exception if noway to convert
      connectEventArgs.RemoteEndPoint = ep
    End If
    Catch
      _cSocket.Close()
      Throw
    End Try


    AddHandler connectEventArgs.Completed, AddressOf connectEventArgs_Completed

    ' connect now
    _cSocket.ConnectAsync(connectEventArgs)

    ' True only means the connect started; the outcome arrives through Connected or the error
    ' event.
    Return True ' async connect fired

  End Function
  ''' <summary>
  ''' Runs on a thread-pool thread, so Connected handlers must marshal to the UI themselves.
  ''' </summary>
  Private Sub connectEventArgs_Completed(ByVal sender As Object, ByVal e As Net.Sockets.SocketAsyncEventArgs)

    Try

      If e.SocketError = Net.Sockets.SocketError.Success Then
        ' raise Connected event here, but if here raised, target may have difficulty
        ' to Add user to the program yet because no object of FrmConnection for current socket yet. raise it outside this function

        ' raise Connected event here by remove the handle and re-add; very easy and seem efficient approach
        RemoveHandler e.Completed, AddressOf connectEventArgs_Completed

        ' processing the open socket
        ReceiveBegin()
        RaiseEvent Connected(Me)

      Else
        ' raise_ErrorConnection Event
        RaiseEvent_ErrorConnection(e)
      End If

    Catch ex As Exception
      '' Don't use MessageBox.Show() at here, run in background thread
      ' raise_ErrorConnection Event
      RaiseEvent_ErrorConnection(e)
    End Try


  End Sub
  Private Sub connectEventArgs_Error(ByVal sender As Object, ByVal e As Net.Sockets.SocketAsyncEventArgs)
    ' raise_ErrorConnection Event
    RaiseEvent_ErrorConnection(e)


  End Sub


  ' wait to receive data
  Private Sub ReceiveBegin()

    ' A fresh buffer per read; one read need not match one message the server sent.
    Dim m As New Message(1024)
    _cSocket.BeginReceive(m.Buffer, 0, m.Buffer.Length, System.Net.Sockets.SocketFlags.None, AddressOf ReceiveCallBack, m)

  End Sub
  Private Sub ReceiveCallBack(ByVal asyn As System.IAsyncResult)

    Dim m As Message = CType(asyn.AsyncState, Message)
    Dim bytesRead As Integer = 0

    Try
      bytesRead = _cSocket.EndReceive(asyn)


      If bytesRead > 0 Then
        ' process received message, then ask for next
        m.Length = bytesRead
        ReceiveCallBackProcessing(m)
        ReceiveBegin()
      End If


    Catch e As Exception

      ' when remote socket close called; not absolutely flow through here.
      bytesRead = 0

    End Try

    ' Zero covers both a remote close and any failed read, so both close and raise Disconnected.
    If bytesRead = 0 Then
      ' do not conflict with cSocket1.Connected status
      CloseConnection()
      RaiseEvent_Disconnected(Nothing)
    End If


  End Sub
  ''' <summary>
  ''' Authenticated picks the event: Received when signed in, Received_Anonymous before.
  ''' </summary>
  Private Sub ReceiveCallBackProcessing(ByVal m As Message)
    If Authenticated Then
      RaiseEvent_Received(m.Buffer)
    Else
      RaiseEvent Received_Anonymous(Me, m.Buffer)
    End If

  End Sub


  ' call when connected successfully.
  Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
    Return CType(_cSocket.RemoteEndPoint, System.Net.IPEndPoint)
  End Function


  Public Overrides Sub CloseConnection()

    ' Reset so a later connection starts anonymous again.
    Authenticated = False
    _cSocket.Close()

  End Sub


  ''' <summary>
  ''' Any failure, such as calling this before Connect, returns False.
  ''' </summary>
  Public Overrides Function isConnected() As Boolean
    Dim re As Boolean
    Try
      re = _cSocket.Connected
    Catch ex As Exception

    End Try
    Return re
  End Function


  Public Overrides Sub Send(ByVal s As String)

    Send(New Message(s))

  End Sub
  Public Overrides Sub Send(ByVal s() As Byte)

    Send(New Message(s))

  End Sub


  ''' <summary>
  ''' Messages sent while not connected are dropped without an error.
  ''' </summary>
  Public Overrides Sub Send(ByVal m As Message)
    ' not target Closed, some one get runtime error
    ' should fix at user level
    ' and closed status should sync immediately

    If _cSocket.Connected Then
      Try
        ' queueing mode: message is stored to queue, then sent from queue

        WriteQueueAdd(m, 0)
        SendFromQueue()

      Catch ex As Exception
        ' In multi-thread, somewhere no closeconnection called
      End Try
    End If


  End Sub

  ''' <summary>
  ''' Sends up to 1024 bytes from m.Offset; with 2500 remaining the first chunk is 1024.
  ''' </summary>
  Public Sub SendBegin(ByVal m As Message)
    Try
      ' avoid zero, if zero user takes 1024 max
      _cSocket.BeginSend(m.Buffer, m.Offset, IIf(m.Remaining <= 1024, m.Remaining, 1024), System.Net.Sockets.SocketFlags.None, AddressOf SendCallBack, m)
    Catch ex As Exception
      Console.WriteLine(AnonymousConnectionId & "  --- SendError: " & Func.BytesToString(m.Buffer) & " --- " & ex.Message)
      CloseConnection()
      RaiseEvent_Disconnected(Nothing)
    End Try
  End Sub
  Public Sub SendCallBack(ByVal asyn As System.IAsyncResult)
    ' A non-empty Tag processes on the callback thread; otherwise the work moves to the thread
    ' pool.
    If Me.Tag.Length > 0 Then
      SendCallBackProcessing(asyn)
    Else
      System.Threading.ThreadPool.QueueUserWorkItem(Sub(a0) SendCallBackProcessing(a0), asyn)
    End If
  End Sub
  Public Sub SendCallBackProcessing(ByVal asyn As System.IAsyncResult)

    Try

      Dim m As Message = CType(asyn.AsyncState, Message)
      Dim bytesRead As Integer = _cSocket.EndSend(asyn)


      ' The next queued message starts only after this one is fully out, which keeps messages in
      ' order.
      If bytesRead < m.Remaining Then   ' not completed, send the remaining part
        m.Offset += bytesRead
        SendBegin(m)
        Return
      End If

      SendFromQueue()

      ' length is the byte count of the last chunk only, not the whole message.
      RaiseEvent Sent(Me, bytesRead)

    Catch ex As Exception
      CloseConnection()
      RaiseEvent_Disconnected(Nothing)
    End Try

  End Sub
  Private Sub SendFromQueue()
    Try
      ' An empty queue ends the send chain until the next Send.
      Dim m As Message = WriteQueuePull()
      If Not m Is Nothing Then
        SendBegin(m)
      End If
    Catch ex As Exception

    End Try

  End Sub


End Class
