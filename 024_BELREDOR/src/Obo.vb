' Keeps the shared connection gOboCon retrying in the background through one shared one-second
' timer. StartTimer creates the timer only when the connection may still reconnect and no timer is
' running, while EndTimer stops it and clears both counters. Each tick counts down, and at zero it
' rechecks the connection, may reset the successful IP index, and calls Connect when the status is
' Broken or Closed. OboDataDetails just holds three strings.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Timers
Imports BELREDOR

Public Class OboDataDetails
    Public Property type As String
    Public Property message As String
    Public Property arg1 As String

End Class

Public Class OboReconnectTimer
    Private Shared _timer As Timer
    ''' <summary>
    ''' Holds the ticks left before the next attempt, where 0 means fresh, so the first attempt
    ''' comes on the third tick and later ones every tenth.
    ''' </summary>
    Private Shared _reconnectCount As Short
    Private Shared _serverReconnecting As Integer

    Public Shared Sub StartTimer()
        Try
            If Not IsValidConnection() Then Exit Sub

            ' Returning here stops a second call from starting a parallel timer with its own
            ' handler.
            If _timer IsNot Nothing AndAlso _timer.Enabled Then Exit Sub

            ResetReconnectingValues()
            _timer = New Timer
            _timer.Enabled = True
            _timer.Interval = 1000
            AddHandler _timer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub EndTimer()
        Try
            ResetReconnectingValues()
            If _timer Is Nothing Then Exit Sub

            _timer.Enabled = False
            _timer = Nothing
        Catch ex As Exception
            ValvaTec.Func.AppendFile(ex)
        End Try

    End Sub

    Private Shared Sub ResetReconnectingValues()
        _reconnectCount = 0
        _serverReconnecting = 0
    End Sub

    Private Shared Function IsValidConnection() As Boolean
        Try
            If gOboCon IsNot Nothing Then
                Dim arrServerList = gOboCon.ServerIP.Split(";"c)

                If arrServerList.Length > 1 Then
                    Dim index As Short = gOboCon.CurrentIPIndex
                End If
            End If

            ' Any of these states ends the timer, so StartTimer must be called again to resume
            ' retries.
            If gOboCon Is Nothing OrElse gOboCon.IsSignout OrElse gOboCon.IsAuthenticationFailed OrElse gOboCon.IsManualLogin Then
                EndTimer()
                Return False
            End If
            Return True
        Catch ex As Exception
            ValvaTec.Func.AppendFile(ex)
        End Try
        Return False
    End Function

    Private Shared Sub TimerElapsed()
        Try
            If _reconnectCount = 0 Then
                _reconnectCount = 3
            End If
            ' For example, 0 becomes 3 and then 2, so the tick exits; the next ticks give 1 and
            ' then 0, which attempts and rearms to 10.
            _reconnectCount = Val(_reconnectCount) - 1

            If _reconnectCount <> 0 Then
                Exit Sub
            Else
                _reconnectCount = 10
            End If

            If Not IsValidConnection() Then Exit Sub

            _serverReconnecting += 1 'Server is reconnecting previous IP.
            If _serverReconnecting >= 10 AndAlso gOboCon.SuccessIPIndex > -1 Then 'Restart the ip index back to 0 when Sever connecting previous IP after 10 tries.
                gOboCon.RestSuccessIpIndex()
            End If

            ' Because it never drops below 10, every later attempt keeps resetting the index while
            ' SuccessIPIndex is above -1.
            If _serverReconnecting > 50 Then _serverReconnecting = 10

            Select Case gOboCon.ConnectionStatus
                ' In any other state the tick leaves the connection alone and the timer keeps
                ' running.
                Case ConnectionState.Broken, ConnectionState.Closed
                    Console.WriteLine("OboReconnectTimer-TimerElapsed: " & Now())

                    If Not PluginAction.IsPluginEnabled(PluginAction.GetPluginID("OM.Obo")) Then
                        EndTimer()
                        Exit Sub
                    End If

                    gOboCon.Connect()
            End Select


        Catch ex As Exception
            ValvaTec.Func.AppendFile("TimerElapsed", ex)
        End Try
    End Sub
End Class
