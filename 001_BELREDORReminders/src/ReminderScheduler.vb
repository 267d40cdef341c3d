''' <summary>
''' Checks once a minute for reminders and meetings that are due (ReminderActions.DoReminder, on the UI thread).
''' DoReminder stops it when nothing is left to remind; adding or snoozing a reminder starts it again.
''' </summary>
Public Class ReminderScheduler
    Private Shared _timer As Timers.Timer

    Public Shared Sub StartTimer()
        Try
            If _timer IsNot Nothing Then Exit Sub
            _timer = New Timers.Timer(EnumToDoIntervalTaskSeconds.OneMin * 1000)
            AddHandler _timer.Elapsed, AddressOf TimerElapsed
            _timer.Enabled = True
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub EndTimer()
        Dim t As Timers.Timer = _timer
        _timer = Nothing
        If t IsNot Nothing Then
            t.Enabled = False
            t.Dispose()
        End If
    End Sub

    Private Shared Sub TimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            ' DoReminder opens the reminder window, so it runs on the UI thread (that of the program's first window).
            Dim ui As Form = If(Application.OpenForms.Count > 0, Application.OpenForms(0), Nothing)
            If ui IsNot Nothing AndAlso ui.IsHandleCreated Then ui.BeginInvoke(New MethodInvoker(AddressOf ReminderActions.DoReminder)) : Return
            ReminderActions.DoReminder()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
