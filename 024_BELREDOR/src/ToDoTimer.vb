Imports System
Imports System.Timers
Imports BELREDOR
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec

Public Class ToDoTimer
    Private Shared _connectionTimer As System.Timers.Timer

    Public Shared Sub StartTimer()
        Try
            If _connectionTimer IsNot Nothing Then
                Exit Sub
            End If
            ' Elapsed fires on thread-pool threads and repeats until stopped, so TimerElapsed can
            ' overlap if a run takes longer than the 1000 ms interval.
            _connectionTimer = New System.Timers.Timer
            _connectionTimer.Enabled = True
            _connectionTimer.Interval = 1000
            AddHandler _connectionTimer.Elapsed, New ElapsedEventHandler(AddressOf TimerElapsed)
        Catch ex As Exception
            AppendLog("ToDoTimer-StartTimer", ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        Try
            If _connectionTimer Is Nothing Then
                Exit Sub
            End If
            If BELREDOR.ValvaTec.Constants.gTrace Then
                TraceLog.Write("ToDoTimer-StopTimer: " & ToDoIntervalTask.DoTaskCount())
            End If
            ' Pending interval tasks keep the timer alive; a later StopTimer call is needed once
            ' the count reaches zero.
            If ToDoIntervalTask.DoTaskCount() > 0 Then
                Exit Sub
            End If
            _connectionTimer.Stop()
            _connectionTimer.Enabled = False
            ' Clearing the field lets StartTimer create a new timer later.
            _connectionTimer = Nothing
        Catch ex As Exception
            AppendLog("ToDoTimer-StopTimer", ex)
        End Try
    End Sub

    Private Shared Sub TimerElapsed()
        Try
            ToDoIntervalTask.DoTask()
        Catch ex As Exception
            AppendLog("ToDoTimer-TimerElapsed", ex)
        End Try
    End Sub
End Class
