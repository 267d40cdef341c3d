' Starts the server listener once a database connection test succeeds, retrying on a one-shot
' timer with growing delays. Start clears the retry state and arms the timer. Each tick discards
' the timer, reads ls.cfg to build a connection string for the configured database type, and tests
' it. A passing test, or running out of retries, starts MainListener. StopServer and Reset only
' forward to MainListener. The retry counter and the interval are shared by Start and the tick
' handler.
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA

Public Class main
    Dim _mainTimer As System.Timers.Timer
    ''' <summary>
    ''' Counts consecutive failed connection tests. Start clears it, and it picks both the next
    ''' delay and the point where retrying ends.
    ''' </summary>
    Dim _retryDBConnectionCnt As Int16
    ''' <summary>
    ''' Delay in milliseconds before the next tick. The first tick after Start waits 1000 ms.
    ''' </summary>
    Dim _timerInterval As Integer = 1000
    Public Sub Start()
        Try
            _retryDBConnectionCnt = 0
            _timerInterval = 1000
            MainTimerStart()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Public Sub StopServer()
        Try
            AppendFile("main-StopServer-EndListen")
            MainListener.EndListen()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Public Sub Reset()
        Try
            MainListener.Reset()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Private Function CheckDbConnection() As Boolean
        Try
            ' The settings are read again on every check, so edits to ls.cfg between retries take
            ' effect on the next attempt.
            ConfigOpt.Initialize(IO.Path.Combine(Environment.CurrentDirectory, "ls.cfg"))
            Dim cs As String = String.Empty
            Dim dbType As String = ConfigOpt.GetOption("DatabaseType", "D")
            ' An unrecognized type leaves cs empty, and the empty string is still passed to
            ' TestConnection.
            Select Case dbType
                Case "D"
                    cs = LSDb.SQLiteConnectionString(BELREDOR.CALTANIA.Config.GetSQLitePath)
                Case "C"
                    cs = LSDb.SqlCEConnectionString(BELREDOR.CALTANIA.Config.GetSqlCePath)
                Case "M"
                    Dim SQLConnection As String = ConfigOpt.GetOption("MySQLConnection", "")
                    Dim Db As String = ConfigOpt.GetOption("MySQLDatabase", "")
                    Dim DbUsr As String = ConfigOpt.GetOption("MySQLUsername", "")
                    Dim DbPsw As String = modSettingEnc.DecryptStr(ConfigOpt.GetOption("MySQLPassw", ""), "BELREDOR")
                    ' Host and port share one "host:port" value. Without a colon, port stays
                    ' empty, and anything after a second colon is ignored.
                    Dim hostinfos As String() = SQLConnection.Split(":"c)
                    Dim port As String = String.Empty
                    If hostinfos.Length > 1 Then
                        port = hostinfos(1)
                    End If
                    cs = LSDb.MySQLServerConnectionString(hostinfos(0), port, Db, DbUsr, DbPsw)
                Case "S"
                    Dim SQLConnection As String = ConfigOpt.GetOption("SQLConnection", "")
                    Dim Db As String = ConfigOpt.GetOption("Database", "")
                    Dim DbUsr As String = ConfigOpt.GetOption("Username", "")
                    Dim DbPsw As String = modSettingEnc.DecryptStr(ConfigOpt.GetOption("Passw", ""), "BELREDOR")
                    cs = LSDb.SqlServerConnectionString(SQLConnection, Db, DbUsr, DbPsw)
            End Select
            Return LSDb.TestConnection(dbType, cs)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function
    Private Sub MainTimerStart()
        Try
            ' Discarding any earlier timer and its handler first keeps at most one tick pending.
            MainTimerStop()
            _mainTimer = New System.Timers.Timer()
            ' AutoReset False makes each timer fire once, so every retry builds a new timer with
            ' the current interval.
            _mainTimer.AutoReset = False
            _mainTimer.Interval = _timerInterval
            AddHandler _mainTimer.Elapsed, AddressOf MainTimerElapsed
            _mainTimer.Enabled = True
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub
    Private Sub MainTimerElapsed()
        Try
            MainTimerStop()
            If CheckDbConnection() Then
                MainListener.Start()
            Else
                _retryDBConnectionCnt += 1
                If _retryDBConnectionCnt = 1 Then
                    ' Failures lead to delays of 5, 15, 30 and 40 seconds, then 60 seconds.
                    _timerInterval = 5000
                ElseIf _retryDBConnectionCnt = 2 Then
                    _timerInterval = 15000
                ElseIf _retryDBConnectionCnt = 3 Then
                    _timerInterval = 30000
                ElseIf _retryDBConnectionCnt = 4 Then
                    _timerInterval = 40000
                Else
                    _timerInterval = 60000
                End If
                AppendFile("MainTimerElapsed-RetryDBConnectionCnt:" & _retryDBConnectionCnt)
                ' For example, the fifth failure sets the count to 5 and waits 60 s. A sixth
                ' failure makes it 6, so the listener starts without a passing test.
                If _retryDBConnectionCnt <= 5 Then
                    MainTimerStart()
                Else
                    MainListener.Start()
                End If
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Private Sub MainTimerStop()
        Try
            ' Returns early when no timer exists, as on the first call from Start.
            If _mainTimer Is Nothing Then Return
            RemoveHandler _mainTimer.Elapsed, AddressOf MainTimerElapsed
            _mainTimer.Stop()
            _mainTimer.Enabled = False
            _mainTimer = Nothing
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
