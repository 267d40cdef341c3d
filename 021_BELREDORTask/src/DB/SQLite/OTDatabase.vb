Imports BELREDOR.Task.DB.Crypto
Imports System.Data.SQLite

Namespace DB.SQLite
    ''' <summary>
    ''' Wraps one SQLite database file for running statements, queries and typed scalar reads. The
    ''' constructor builds a connection string from the file path, probes it, and then lets
    ''' SQLiteManager apply its changes through this same object. Every public method opens a fresh
    ''' connection, binds a new command to it, hands the SQL to SQLiteHelper and disposes both
    ''' before returning, so no connection stays open between calls.
    ''' </summary>
    Public Class OTDatabase
        Private _connectionString As String
        Private ReadOnly _lock As New Object()
        Public Sub New(dbPath As String)
            ' Must be set before Init, because both the probe and ExecuteSqlChanges open
            ' connections with it.
            _connectionString = SQLiteConnectionString(dbPath)
            Init()
        End Sub
        Private Function SQLiteConnectionString(dbPath As String) As String
            ' The builder emits a "Data Source=" entry, a key SQLiteConnection also accepts, and
            ' quotes a path that contains a separator such as a semicolon.
            Dim connStr As New Data.SqlClient.SqlConnectionStringBuilder
            connStr.DataSource = dbPath
            Return connStr.ToString
        End Function
        Private Sub Init()
            TestConnection()
            Dim upd As New SQLiteManager()
            ' Hands this instance to the manager, so its changes run against the same connection
            ' string.
            upd.ExecuteSqlChanges(Me)
        End Sub

        ''' <summary>
        ''' Opens and closes one connection to check that the file is reachable; any exception
        ''' becomes False instead of propagating.
        ''' </summary>
        Private Function TestConnection() As Boolean
            Try
                Using conn = New Data.SQLite.SQLiteConnection(_connectionString)
                    conn.Open()
                    conn.Close()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function Execute(query As String) As Boolean
            Using conn = New Data.SQLite.SQLiteConnection(_connectionString)
                Using cmd = New Data.SQLite.SQLiteCommand()
                    cmd.Connection = conn
                    conn.Open()
                    Dim sh As New SQLiteHelper(cmd)
                    sh.Execute(query)
                    conn.Close()
                    ' True is reached only when the helper returns; an error from opening or
                    ' executing propagates instead of producing False.
                    Return True
                End Using
            End Using
        End Function
        Public Function [Select](query As String) As DataTable
            Dim dt As DataTable = Nothing
            Using conn = New Data.SQLite.SQLiteConnection(_connectionString)
                Using cmd = New Data.SQLite.SQLiteCommand()
                    conn.Open()
                    cmd.Connection = conn
                    Dim sh As New SQLiteHelper(cmd)
                    Try
                        dt = sh.Select(query)
                    Catch ex As Exception
                        Throw
                    End Try
                    conn.Close()
                End Using
            End Using
            Return dt
        End Function
        Public Function ExecuteScalar(query As String, t As DataType) As Object
            Dim val As Object = Nothing
            Using conn = New Data.SQLite.SQLiteConnection(_connectionString)
                Using cmd = New Data.SQLite.SQLiteCommand()
                    conn.Open()
                    cmd.Connection = conn
                    Dim sh As New SQLiteHelper(cmd)
                    ' For example, DataType.integer runs ExecuteScalar(Of Integer); a DataType
                    ' value not listed here leaves val as Nothing.
                    Select Case t
                        Case DataType.text
                            val = sh.ExecuteScalar(Of String)(query)
                        Case DataType.integer
                            val = sh.ExecuteScalar(Of Integer)(query)
                        Case DataType.datetime
                            val = sh.ExecuteScalar(Of Date)(query)
                        Case DataType.dec
                            val = sh.ExecuteScalar(Of [Decimal])(query)
                        Case DataType.blob
                            val = sh.ExecuteScalar(Of Byte())(query)
                    End Select
                    conn.Close()
                End Using
            End Using
            Return val
        End Function
    End Class

End Namespace
