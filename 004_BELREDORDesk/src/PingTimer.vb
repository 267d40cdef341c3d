' Sends a keep-alive "PING" token, serialized to JSON bytes, every three minutes while the desk
' client stays authenticated. StartTimer creates one shared timer, and each tick hands the send to
' the thread pool. The send path stops the timer itself once the client is gone or no longer
' authenticated.
#Region "IMPORTS"

Imports BELREDOR.Common
Imports OM.Packet
Imports System.Timers

#End Region

Public Class PingTimer

#Region "PRIVATE DATA"

    Private Shared _pingTimer As Timer

#End Region

#Region "PUBLIC CONSTRUCTOR"

#End Region

#Region "PUBLIC METHODS"

    Public Shared Sub StartTimer()
        Try
            ' A start call while a timer already exists is ignored, so only one timer ticks.
            If Not _pingTimer Is Nothing Then
                Return
            End If

            _pingTimer = New Timer

            _pingTimer.Enabled = True
            ' 180000 ms is three minutes between pings.
            _pingTimer.Interval = 180000
            AddHandler _pingTimer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        Try
            If _pingTimer Is Nothing Then Return

            _pingTimer.Enabled = False
            ' Dropping the reference lets a later StartTimer build a fresh timer.
            _pingTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "PRIVATE METHODS"

    Private Shared Sub TimerElapsed()
        Try
            ' Queued so that the network send runs on a pool thread, not inside the timer
            ' callback.
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf PingToServer)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub PingToServer()
        Try
            If (DCLIENT Is Nothing OrElse _
                DCLIENT.Authenticated = False) Then
                StopTimer()
                Return
            End If

            Dim qToken As New DeskToken
            qToken.type = "PING"
            qToken.token = DCLIENT.Token

            DCLIENT.Send(ToJsonByte(Of DeskToken)(qToken))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
