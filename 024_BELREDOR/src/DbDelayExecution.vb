' Runs gLS.UpdateLastLoggedInFromFile and then gLS.AddUserStatusFromFile every 300 seconds on a
' System.Timers.Timer kept in a shared field. Init starts the timer, StartTimer replaces any
' existing timer, and StopTimer stops and releases it.
Imports System.Xml.Serialization
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.CALTANIA.DTO
Imports System.Threading

Public Class DbDelayExecution

#Region "Members"
    Private Shared _connectionTimer As System.Timers.Timer
#End Region

    Public Shared Sub Init()
        Try
            StartTimer()
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Public Shared Sub StartTimer()
        Try
            ' The old timer is stopped first so that two timers do not both run the updates.
            If _connectionTimer IsNot Nothing Then
                StopTimer()
            End If

            _connectionTimer = New System.Timers.Timer()
            ' The first run comes one interval after start, not immediately.
            _connectionTimer.Enabled = True
            _connectionTimer.Interval = 300 * 1000 ' 300 seconds
            AddHandler _connectionTimer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        Try
            If _connectionTimer IsNot Nothing Then
                _connectionTimer.Stop()
                _connectionTimer.Enabled = False
                _connectionTimer = Nothing
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub


    Public Shared Sub TimerElapsed()
        Try
            If gTrace Then
                TraceLog.Write("DbDelayExecution-TimerElapsed")
            End If
            ' Both updates share one Try, so if the first throws, the second is skipped until the
            ' next tick.
            gLS.UpdateLastLoggedInFromFile()
            gLS.AddUserStatusFromFile()
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

End Class
