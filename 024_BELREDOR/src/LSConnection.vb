' Keeps a client connection to a log server: it opens a socket to an address read from
' configuration, sends a handshake once connected, and treats the first raw reply as the
' authentication verdict. After that, the connection parses an element stream, and each incoming
' message is routed by its cmd attribute to another server, a client update, a message handler or
' a local user. Status changes are reported through the LogServer_StatusChange event, and elements
' queued under the LSCON_AUTH task are flushed once authentication succeeds.
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.OMLS
Imports BELREDOR.OMLS.OMClientSockets

Public MustInherit Class LSBaseConnection
    Inherits XUser
    ''' <summary>
    ''' Selects which configuration entry the next Connect reads; it alternates between 1 and 2, so
    ''' repeated connection attempts switch between the primary and the secondary log server entry.
    ''' </summary>
    Protected ConnectingCounter As Short = 1
    Protected MustOverride Sub ServerConnected(ByVal s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal bF As Byte())
    Protected MustOverride Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Returns False only when setting up the socket throws; a connection that fails later is
    ''' reported through the ErrorConnection handler instead. Each call builds a new socket and
    ''' attaches it as this user's connection before any handler is wired.
    ''' </summary>
    Public Overridable Function Connect() As Boolean
        Dim _logServerCon As New XmppClientSocket
        Try
            MyBase.setConnection(_logServerCon)
            AddHandler _logServerCon.Connected, AddressOf ServerConnected
            AddHandler _logServerCon.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler _logServerCon.ErrorConnection, AddressOf OnServerErrorConnecttion

            Dim Details As String
            '-----------------------------
            If (ConnectingCounter = 1) Then
                Details = ConfigOpt.GetOption("LogServer", "")
                ConnectingCounter = 2
            Else
                ConfigOpt.Reload()
                Details = ConfigOpt.GetOption("LogServer2", "")
                If (String.IsNullOrEmpty(Details)) Then
                    Details = ConfigOpt.GetOption("LogServer", "")
                End If
                ConnectingCounter = 1
            End If
            LSConfigure.LogServer = modCommon.ServerIP(Details)
            LSConfigure.LogServerPort = modCommon.ServerPort(Details)
            '-----------------------------
            Dim lsIP As String = If(String.IsNullOrEmpty(LSConfigure.LogServer), gLOCALIPADDRESS, LSConfigure.LogServer)
            Dim lsPort As String = If(String.IsNullOrEmpty(LSConfigure.LogServerPort), 14128, LSConfigure.LogServerPort)
            LSConfigure.LogServer = lsIP
            LSConfigure.LogServerPort = lsPort
            Console.WriteLine("Connecting Log Server: {0}:{1}", LSConfigure.LogServer, LSConfigure.LogServerPort)
            _logServerCon.Socks5Connect(LSConfigure.LogServer, LSConfigure.LogServerPort, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

Public Class LSConnection
    Inherits LSBaseConnection
    Public Event LogServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)
    Public Overridable ReadOnly Property IsDirectConnection As Boolean


    ''' <summary>
    ''' Raises CONNECTING before the attempt, and CONNECTION_FAILED only when the base setup
    ''' returned False; CONNECTED comes later from ServerConnected.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        Try
            RaiseEvent LogServer_StatusChange(ConnectionStatus.CONNECTING, "")
            Connect = MyBase.Connect()
            If (Connect = False) Then
                RaiseEvent LogServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, "")
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Protected Sub RaiseLogServerStatusChange(ByVal s As ConnectionStatus, ByVal details As String)
        Try
            RaiseEvent LogServer_StatusChange(s, details)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub ServerConnected(ByVal sender As Object)
        Try
            RaiseEvent LogServer_StatusChange(ConnectionStatus.CONNECTED, "")
            ' The handshake is a character with code 30 followed by gASKEY; the server's reply is
            ' handled in ProcessAnonymousData.
            Send(BELREDOR.ValvaTec.Func.StringToBytes(Convert.ToChar(30) & gASKEY))
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Overloads Overrides Sub Send(ByVal b As Byte())
        Try
            If (Me._userConnection IsNot Nothing) Then
                Me._userConnection.Send(b)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Overloads Sub Send(ByVal s As String)
        Try
            _userConnection.Send(s)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Elements go out as their text form through the string overload; exceptions are swallowed.
    ''' </summary>
    Overloads Overrides Sub Send(ByVal e As Element)
        Try
            Me.Send(e.ToString())
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnStreamStart(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)

    End Sub
    Protected Overrides Sub OnStreamError(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal ex As Exception)
    End Sub
    Protected Overrides Sub OnStreamEnd(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)
    End Sub

    ''' <summary>
    ''' Elements are handled one after another, in the order they came (a user's offline messages at sign-in).
    ''' </summary>
    Protected Overrides Sub OnStreamElement(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            ProcessData(e)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lets other code push an already parsed element through the same routing as stream input,
    ''' with no sender connection.
    ''' </summary>
    Public Sub ProcessStreamElement(ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            OnStreamElement(Nothing, e)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b As Byte())
        Try
            ' The first raw data after the handshake switches the connection to element-stream
            ' parsing before the reply is checked, so later data arrives through OnStreamElement.
            CType(_userConnection, XmppConnection).StartPushStream()
            ProcessAnonymousData(b)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As System.EventArgs)
        Try
            ' The event args are cast to SocketAsyncEventArgs, and the SocketError name becomes
            ' the status details.
            RaiseEvent LogServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, CType(e, SocketAsyncEventArgs).SocketError.ToString())
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b As Byte())

    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As System.EventArgs)
        Try
            RaiseEvent LogServer_StatusChange(ConnectionStatus.DISCONNECTED, "")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessData(ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            ' Only objects whose exact type is the client Message are handled; subclasses and
            ' other nodes are ignored. Without a cmd attribute, cmdFlag stays 0 and the Case Else
            ' path runs.
            If e.GetType() Is GetType(BELREDOR.Packet.protocol.client.Message) Then
                With CType(e, BELREDOR.Packet.protocol.client.Message)
                    Dim cmdFlag As Commands.CAD
                    Dim sTo As String = String.Empty
                    If (.HasAttribute("cmd")) Then cmdFlag = Convert.ToInt32(.GetAttribute("cmd"))
                    If (.To IsNot Nothing) Then sTo = .To.Bare
                    ' An f attribute overrides the bare To address as destination and is removed
                    ' so it is not forwarded to the recipient.
                    If (.HasAttribute("f")) Then
                        sTo = .GetAttribute("f")
                        .RemoveAttribute("f")
                    End If

                    Select Case cmdFlag
                        Case 10
                            ASActions.SendToSS(e)
                        Case 41
                            CSConnection.UpdateClient(e)
                        Case Else
                            ' Messages marked deleted go back to the sender: the user is found by
                            ' the bare From address and the connection by the sessionid attribute,
                            ' which is stripped before handling.
                            If .HasAttribute("deleted") Then
                                Dim u = CType(LSUserCollection.GetUser(.From.Bare.ToString), MultiUser)
                                If u IsNot Nothing Then
                                    Dim sessionid As String = .GetAttribute("sessionid")
                                    Dim mCon = u.GetConnection(sessionid)
                                    .RemoveAttribute("sessionid")
                                    MessageHandler.ProcessElement(u, mCon, e)
                                End If
                            Else
                                ' An error reply carrying a retry attribute is sent back through
                                ' the CS connection instead of to a user.
                                If (.Type = MessageType.error AndAlso .HasAttribute("retry")) Then
                                    gCSCon.Send(CType(e, BELREDOR.Packet.protocol.client.Message))
                                Else
                                    SendToUser(sTo, e)
                                End If
                            End If
                    End Select
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SendToLS(ByVal mt As Commands.MESSAGE_TYPE, ByVal cmd As Commands.CAD)
        Try
            Me.Send(XmppPack(mt, cmd))
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SendToLS(ByVal mt As Commands.MESSAGE_TYPE, ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            Me.Send(XmppPack(mt, e))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Null data closes the connection. Otherwise the first character's code is the verdict: 31
    ''' marks the connection authenticated, reports SUCCESS, asks the CS connection to resend tasks
    ''' and flushes queued elements; any other code closes the connection.
    ''' </summary>
    Public Sub ProcessAnonymousData(ByVal bdata As Byte())
        Try
            If (bdata Is Nothing) Then
                Me.CloseConnection()
                Exit Sub
            End If
            Dim command As Short = Convert.ToInt32(Convert.ToChar(Left(BELREDOR.ValvaTec.Func.BytesToString(bdata), 1)))
            '-----------------------------
            If (command = 31) Then
                '-----------------------
                If (Me._userConnection IsNot Nothing) Then
                    Me._userConnection.Authenticated = True
                End If
                RaiseEvent LogServer_StatusChange(ConnectionStatus.SUCCESS, "")
                gCSCon.SendToCS(Commands.MESSAGE_TYPE.PRE_DEFINE, Commands.CAD.CS_RE_SEND_TASK)
                ProcessUnSendCommands()
            Else
                Me.CloseConnection()
                Return
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ProcessUnSendCommands()
        Try
            ' The task is removed before its queue is drained, and elements are sent in the order
            ' they were queued, each through ASActions.SendToLS.
            Dim task As TaskInfo = ToDoTask.GetTask("LSCON_AUTH")
            If (task Is Nothing) Then Return
            '-----------------------
            ToDoTask.Remove("LSCON_AUTH")
            While (task.ElementQueue.Count > 0)
                ASActions.SendToLS(task.ElementQueue.Dequeue)
            End While
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
    Private Sub Others(ByVal flag As Commands.CAD, ByVal dest As String, ByVal e As Element)
        Try
            Select Case flag
                Case Else

            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Delivers only if the user has at least one connection. Otherwise, messages of type -1 or 4
    ''' without a body go to offline-message processing keyed by the bare To address rather than
    ''' dest; other messages are not passed on.
    ''' </summary>
    Private Sub SendToUser(ByVal dest As String, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim u As MultiUser = LSUserCollection.GetUser(dest)
            If (u IsNot Nothing AndAlso u.GetConnectionCount("") > 0) Then
                u.Send(m)
            Else
                Select Case m.Type
                    Case -1, 4
                        If (m.Body Is Nothing) Then
                            ASActions.ProcessData(Nothing, CTF.Process_OfflineMessage, m.To.Bare.ToString, BELREDOR.ValvaTec.Commands.CAD.AS_UNKNOW_SFUSER, m)
                        End If
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
