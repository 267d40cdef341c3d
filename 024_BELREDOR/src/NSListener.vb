''' <summary>
''' Starts and stops the notification HTTP listener. Init resets NSConnectionCollection and starts
''' an NSServer on the local IP and the configured port under /notification/. StopListen disposes
''' the connections before it stops the server, and every step logs exceptions and swallows them.
''' </summary>
Public Class NSListener

    Implements IListener

    Private _listener As NSServer

    Public Sub Init() Implements IListener.Init
        Try
            NSConnectionCollection.Init()
            StartListen()
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Public Sub StartListen() Implements IListener.StartListen
        Try
            _listener = New NSServer()
            _listener.StartServer($"http://{gLOCALIPADDRESS}:{LSConfigure.ListenNotificationServerPort}/notification/")
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Public Sub StopListen() Implements IListener.StopListen
        Try
            NSConnectionCollection.Dispose()
            If _listener IsNot Nothing Then _listener.StopServer()
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

End Class
