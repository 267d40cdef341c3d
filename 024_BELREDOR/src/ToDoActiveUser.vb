Imports BELREDOR.OMUser

Imports System.Timers
Imports BELREDOR.OMSockets

''' <summary>
''' Closes multi-user connections that have gone idle, using one shared timer that StartTimer
''' creates and StopTimer discards.
''' </summary>
Public Class ToDoActiveUser

    Private Shared _activeUserTimer As Timer

    ''' <summary>
    ''' Returns early if a timer already exists, so repeated calls never attach a second Elapsed
    ''' handler.
    ''' </summary>
    Public Shared Sub StartTimer()
        Try
            If (Not _activeUserTimer Is Nothing) Then
                Exit Sub
            End If

            _activeUserTimer = New Timer
            _activeUserTimer.Enabled = True
            ' 900000 ms puts 15 minutes between idle sweeps.
            _activeUserTimer.Interval = 900000
            AddHandler _activeUserTimer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            AppendLog("ToDoActiveUser-StartTimer", ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        Try
            If (_activeUserTimer Is Nothing) Then
                Exit Sub
            End If
            _activeUserTimer.Stop()
            _activeUserTimer.Enabled = False
            ' Clearing the field lets a later StartTimer build a fresh timer.
            _activeUserTimer = Nothing
        Catch ex As Exception
            AppendLog("ToDoActiveUser-StopTimer", ex)
        End Try
    End Sub

    Public Shared Sub TimerElapsed()
        Try
            If BELREDOR.ValvaTec.Constants.gTrace Then
                TraceLog.Write("ToDoActiveUser-TimerElapsed")
            End If
            Dim _multiUsers As MultiUser() = LSUserCollection.GetMultiUsers()
            Dim endTime As DateTime = Now()
            For Each anMu As MultiUser In _multiUsers
                For Each conn As XmppConnection In anMu.GetAllConnections()
                    ' Temporary connections are never closed by this sweep.
                    If (conn.IsTempConnection) Then
                        Continue For
                    End If
                    ' DateDiff with DateInterval.Minute counts minute boundaries crossed, and
                    ' anything over 10 closes the connection. With 15-minute ticks, a connection
                    ' that is just under the limit at one sweep stays open until the next, roughly
                    ' 25 idle minutes.
                    If (DateDiff(DateInterval.Minute, conn.LastActiveTime, endTime) > 10) Then
                        conn.CloseConnection()
                    End If
                Next
            Next
        Catch ex As Exception
            AppendLog("ToDoActiveUser-TimerElapsed", ex)
        End Try

    End Sub

End Class
