#Region "USING"

Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client

#End Region

Namespace BELREDOR.VelneLix
    ''' <summary>
    ''' A link-server connection that logs its status changes and, once connected, sends a
    ''' no-operation system command every five minutes to keep the link alive.
    ''' </summary>
    Friend Class RemoteAS
        Inherits RemoteASConnection

#Region "PRIVATE"

        ''' <summary>
        ''' Keep-alive timer. It is Nothing while no link is up and is rebuilt on each SUCCESS
        ''' status.
        ''' </summary>
        Private _lsNoOperationTimer As System.Timers.Timer

#End Region

#Region "CONSTRUCTOR"

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores the endpoint and the key, then subscribes StatusChange so the keep-alive timer
        ''' follows the connection state. The same key identifies this link server at logout.
        ''' </summary>
        Public Sub New(ByVal ip As String, ByVal port As Integer, ByVal k As String)
            Try
                Me.ServerIP = ip
                Me.ServerPort = port
                Me.Key = k
                AddHandler LinkServer_StatusChange, AddressOf Me.StatusChange
            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region "METHODS"

        ''' <summary>
        ''' Send failures are written to the console and swallowed, so callers cannot tell that a
        ''' send failed.
        ''' </summary>
        Public Overrides Sub Send(ByVal bSend As Byte())
            Try
                _userConnection.Send(bSend)
            Catch ex As Exception
                Console.WriteLine("{0} RemoteAS Send failed {1}-{2}: {3}", Now, Me.ServerIP, Me.ServerPort, ex.Message)
            End Try
        End Sub

        Public Overloads Sub Send(ByVal s As String)
            Try
                _userConnection.Send(s)
            Catch ex As Exception
                Console.WriteLine("{0} RemoteAS Send failed {1}-{2}: {3}", Now, Me.ServerIP, Me.ServerPort, ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The element is serialized through Node.ToString and sent by the string overload, which
        ''' does its own error logging.
        ''' </summary>
        Public Overrides Sub Send(ByVal e As Packet.protocol.Element)
            Try
                Me.Send(CType(e, Node).ToString())
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Any socket disconnect runs the full offline cleanup.
        ''' </summary>
        Protected Overrides Sub onDisconnected(ByVal s As BELREDOR.OMSockets.OMConnection, ByVal e As System.EventArgs)
            Try
                Me.OfflineLS()
            Catch ex As Exception

            End Try
        End Sub

        Public Sub OfflineLS()
            Try
                ' Order matters here: the timer is stopped first so no NO_OPERATION is queued on a
                ' closing link, then the server is logged out under Key, then the connection is
                ' closed.
                LSNoOperationTimerStop()
                ASActions.Logout_LinkServer(Me.Key)
                CloseConnection()
            Catch ex As Exception

            End Try
        End Sub

        Public Sub StatusChange(ByVal s As ConnectionStatus, ByVal details As String)
            Try
                Dim sStatus As String = String.Empty

                ' Statuses other than these four leave sStatus empty, so the console line ends
                ' blank.
                Select Case s
                    Case ConnectionStatus.CONNECTING
                        sStatus = "Connecting"
                        Exit Select

                    Case ConnectionStatus.SUCCESS
                        sStatus = "Success"
                        ' Every SUCCESS restarts the keep-alive from zero.
                        LSNoOperationTimerStart()
                        Exit Select

                    Case ConnectionStatus.CONNECTION_FAILED
                        sStatus = "Connection failed"
                        Exit Select

                    Case ConnectionStatus.DISCONNECTED
                        ' Disconnection stops the keep-alive. OfflineLS stops it too, which is
                        ' harmless because stopping an absent timer does nothing.
                        LSNoOperationTimerStop()
                        sStatus = "Disconnected"
                        Exit Select
                End Select

                Console.WriteLine("{0} RemoteAS Status {1}-{2}: {3}", Now, Me.ServerIP, Me.ServerPort, sStatus)
            Catch ex As Exception

            End Try
        End Sub

        Private Sub LSNoOperationTimerStart()
            Try
                ' Disposing of any earlier timer first stops repeated SUCCESS events from leaving
                ' several timers firing.
                LSNoOperationTimerStop()

                _lsNoOperationTimer = New System.Timers.Timer()
                _lsNoOperationTimer.Enabled = True
                _lsNoOperationTimer.AutoReset = True
                ' 300000 ms is five minutes, and AutoReset makes the timer fire repeatedly rather
                ' than once.
                _lsNoOperationTimer.Interval = 300000
                Console.WriteLine(String.Format("RemoteAS No Operation Start ({0}): {1}", Me.ServerIP, Now))
                AddHandler _lsNoOperationTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf LSNoOperationTimerElapsed)
            Catch ex As Exception

            End Try
        End Sub

        Private Sub LSNoOperationTimerStop()
            Try
                If _lsNoOperationTimer IsNot Nothing Then
                    _lsNoOperationTimer.Stop()
                    _lsNoOperationTimer.Enabled = False
                    ' Clearing the field makes later stop calls no-ops.
                    _lsNoOperationTimer = Nothing
                    Console.WriteLine(String.Format("RemoteAS No Operation Stopped ({0}): {1}", Me.ServerIP, Now))
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Raised on a thread-pool thread by System.Timers.Timer. It takes no parameters, relying
        ''' on VB relaxed delegate conversion to match ElapsedEventHandler.
        ''' </summary>
        Private Sub LSNoOperationTimerElapsed()
            Try
                Console.WriteLine(String.Format("RemoteAS Send NOOperation {0}: {1}", Me.ServerIP, Now))
                Me.SendToLS(ValvaTec.Commands.MESSAGE_TYPE.SYSTEM_COMMAND, ValvaTec.Commands.CAD.NO_OPERATION)
            Catch ex As Exception

            End Try
        End Sub

#End Region

    End Class
End Namespace
