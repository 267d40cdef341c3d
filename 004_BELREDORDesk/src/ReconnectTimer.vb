' Retries the desk client's connection on a one-second timer while the connection is closed or
' broken. StartTimer creates the timer only when IsValidConnection allows a reconnect and no
' enabled timer exists. Each tick counts down, and only on selected ticks does it recheck validity
' and call Connect. IsValidConnection stops the timer itself when the client is missing, signed
' out, failed authentication, or logged in manually. It also stops the timer when the client has
' neither token nor password, unless several server IPs are listed and the current index is among
' them.
#Region "IMPORTS"

Imports BELREDOR.Common
Imports OM.Packet
Imports System.Timers

#End Region

Public Class ReconnectTimer

#Region "PRIVATE DATA"

    Private Shared _timer As Timer
    ''' <summary>
    ''' Tick countdown between attempts. Zero means a fresh start.
    ''' </summary>
    Private Shared _reconnectCount As Int16
    ''' <summary>
    ''' Counts attempts that passed validation. From the tenth attempt on, the client's success-IP
    ''' index is reset whenever it is above -1.
    ''' </summary>
    Private Shared _serverReconnecting As Integer

#End Region

#Region "PUBLIC CONSTRUCTOR"

#End Region

#Region "PUBLIC METHODS"

    Public Shared Sub StartTimer()
        Try
            If IsValidConnection() = False Then Return

            If Not _timer Is Nothing Then
                If _timer.Enabled = True Then
                    Return
                End If
            End If

            ResetReconnectingValues()

            _timer = New Timer
            _timer.Enabled = True
            _timer.Interval = 1000
            AddHandler _timer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub EndTimer()
        Try
            ResetReconnectingValues()

            If _timer Is Nothing Then Return

            _timer.Enabled = False
            _timer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "PRIVATE METHODS"

    Private Shared Sub ResetReconnectingValues()
        _reconnectCount = 0
        _serverReconnecting = 0
    End Sub

    Private Shared Function IsValidConnection() As Boolean
        Try
            ' Stays True unless ServerIP holds several ";"-separated entries and CurrentIPIndex is
            ' below their count. For example, two entries with index 1 set it to False.
            Dim qIsMultiIPsServer As Boolean = True
            If DCLIENT IsNot Nothing Then
                Dim qServerIPs As String() = DCLIENT.ServerIP.Split(";"c)
                If qServerIPs.Length > 1 AndAlso DCLIENT.CurrentIPIndex < qServerIPs.Length Then
                    qIsMultiIPsServer = False
                End If
            End If

            If DCLIENT Is Nothing OrElse _
                DCLIENT.IsSignout = True OrElse _
                DCLIENT.IsAuthenticationFailed = True OrElse _
                (DCLIENT.IsManualLogin = True OrElse (qIsMultiIPsServer = True AndAlso
                                                     String.IsNullOrEmpty(DCLIENT.Token) = True AndAlso
                                                     String.IsNullOrEmpty(DCLIENT.Password) = True)) Then
                ' Stopping here means ticks cease until StartTimer is called again.
                EndTimer()
                Return False
            End If

            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Shared Sub TimerElapsed()
        Try
            ' On a fresh start the count goes 0→3→2, then 1, then 0, so the first attempt happens
            ' on the third tick (about 3 s). The count is then reset to 10, so later attempts come
            ' every 10 ticks (about 10 s).
            If _reconnectCount = 0 Then _reconnectCount = 3

            _reconnectCount = Val(_reconnectCount) - 1

            If _reconnectCount = 0 Then
                _reconnectCount = 10
            Else
                Return
            End If

            If IsValidConnection() = False Then Return

            _serverReconnecting += 1
            If _serverReconnecting >= 10 AndAlso DCLIENT.SuccessIPIndex > -1 Then
                DCLIENT.RestSuccessIpIndex()
            End If

            ' Connect is called only for Closed or Broken. Any other state waits for the next
            ' attempt.
            Select Case DCLIENT.ConnectionStatus
                Case ConnectionState.Closed, ConnectionState.Broken
                    DCLIENT.Connect()

            End Select

        Catch ex As Exception
            LogData("TimerElapsed", ex)
        End Try
    End Sub

#End Region

End Class
