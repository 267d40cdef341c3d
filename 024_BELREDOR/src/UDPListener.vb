Imports System
Imports System.Net
Imports System.Net.Sockets
Imports BELREDOR.ValvaTec

''' <summary>
''' Answers small UDP discovery queries on the configured port. StartListen binds a UdpClient and
''' queues a thread-pool work item that blocks for one datagram, replies based on its first
''' character, then queues the next receive. Receive errors re-arm the loop unless the client was
''' closed, which ends it.
''' </summary>
Public Class UDPListener
    Implements IListener

    Private _udplistener As UdpClient

    ''' <summary>
    ''' Request codes read from the first character of a datagram, for example "2" for ServerIP.
    ''' </summary>
    Private Enum UCAD
        NoData = 1
        ServerIP = 2
        AutoLogin = 3
    End Enum
    Public Sub Init() Implements IListener.Init
        StartListen()
    End Sub

    Public Sub StartListen() Implements IListener.StartListen
        Try
            If _udplistener IsNot Nothing Then
                Exit Sub
            End If
            ' A bind failure, for example when the port is in use, is logged, printed to the
            ' console and cleans up through StopListen.
            _udplistener = New UdpClient(LSConfigure.ListenUDPServerPort)
            ThreadPoolReceiveBegin()
        Catch ex As Exception
            AppendFile("UDPListener-StartListen: ", ex)
            Console.WriteLine("UDPServer Error:" & ex.Message)
            StopListen()
        End Try
    End Sub

    Private Sub ThreadPoolReceiveBegin()
        Try
            ' Each work item handles exactly one datagram and then schedules the next, so only one
            ' receive is outstanding.
            Threading.ThreadPool.QueueUserWorkItem(Sub() ReceiveBegin())
        Catch ex As Exception
            StopListen()
        End Try
    End Sub

    Private Sub ReceiveBegin()
        Try
            Dim remoteIpEndpoint As New IPEndPoint(IPAddress.IPv6Any, 0)
            ' Blocks until a datagram arrives; the endpoint is filled with the sender's address,
            ' which is used for the reply.
            Dim receiveBytes As Byte() = _udplistener.Receive(remoteIpEndpoint)
            ProcessData(remoteIpEndpoint, receiveBytes)
            ThreadPoolReceiveBegin()
        Catch ex As Exception
            AppendFile("UDPListener-ReceiveBegin: ", ex)
            ' Closing the client in StopListen ends the loop; any other error just queues another
            ' receive.
            If TypeOf ex Is ObjectDisposedException OrElse _udplistener Is Nothing Then
                StopListen()
            Else
                ThreadPoolReceiveBegin()
            End If
        End Try
    End Sub

    Private Sub ProcessData(ByVal remoteIpEndPoint As IPEndPoint, ByVal receiveBytes As Byte())
        Try
            Dim datareceive As String = BytesToString(receiveBytes)
            ' A datagram starting with "3" gives 3 (AutoLogin); NoData and unknown codes get no
            ' reply, and a non-digit first character throws and is logged.
            Dim dtype As Short = Convert.ToInt32(Left(datareceive, 1))
            Select Case dtype
                Case UCAD.ServerIP
                    Send(remoteIpEndPoint, UCAD.ServerIP)
                Case UCAD.AutoLogin
                    Dim hostname As String = ConfigOpt.GetOption("LDAPHOSTNAME", "")
                    ' The reply joins the AutoLogin code, "^" and a flag that is "1" when an LDAP
                    ' hostname is configured and "0" otherwise.
                    Send(remoteIpEndPoint, String.Format("{0}{1}{2}", UCAD.AutoLogin, "^", IIf(String.IsNullOrEmpty(hostname), "0", "1")))
            End Select
        Catch ex As Exception
            AppendFile("ProcessData", ex)
        End Try
    End Sub

    Private Sub Send(ByVal remoteIpEndPoint As IPEndPoint, ByVal message As String)
        Try
            Dim sendBytes() As Byte = StringToBytes(message)
            _udplistener.Send(sendBytes, sendBytes.Length, remoteIpEndPoint)
        Catch ex As Exception
            ' Send failures are dropped so one bad endpoint cannot stop the receive loop.
            Exit Sub
        End Try
    End Sub

    Public Sub StopListen() Implements IListener.StopListen
        Try
            If _udplistener Is Nothing Then
                Exit Sub
            End If
            _udplistener.Close()
            _udplistener = Nothing
        Catch ex As Exception
            AppendFile("UDPListener-StopListen: ", ex)
        End Try
    End Sub
End Class
