Imports System.Data.SqlClient
Imports System.Data.SQLite
Namespace Global.BELREDOR.OMDB

Partial Public Class OTDatabase
    ''' <summary>
    ''' Set once by the constructor. Every method opens its own connection from it and disposes that
    ''' connection before returning, so no connection is held between calls.
    ''' </summary>
    Private _connectionString As String
    Private ReadOnly _lock As New Object

    ''' <summary>
    ''' Construction probes the database and then hands this instance to SQLiteManager to apply
    ''' schema changes. Those changes run before the constructor returns.
    ''' </summary>
    Public Sub New(dbPath As String)
        _connectionString = SQLiteConnectionString(dbPath)
        Init()
    End Sub

    Private Function SQLiteConnectionString(dbPath As String) As String
        ' The SqlClient builder is used only to serialise the path as a "Data Source=..."
        ' key/value pair, which the SQLite connection also reads.
        Dim cs As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
        cs.DataSource = dbPath
        Return cs.ToString()
    End Function

    Private Sub Init()
        TestConnection()
        Dim sqlManager As New SQLiteManager
        ' Passes this instance, so the manager's existence checks and changes run through Execute
        ' and ExecuteScalar below.
        sqlManager.ExecuteSqlChanges(Me)
    End Sub

    '----------------------------------------------------------
    'test the connection
    Private Function TestConnection() As Boolean
        ' Any failure to open, such as a bad path, is caught and reported as False rather than
        ' thrown.
        Try
            Using connection = New SQLiteConnection(_connectionString)
                connection.Open()
                connection.Close()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '----------------------------------------------------------
    'run query
    Public Function Execute(query As String) As Boolean
        ' Exceptions from the helper are not caught and reach the caller. True is returned only
        ' after the query ran without throwing.
        Using connection = New SQLiteConnection(_connectionString)
            Using cmd As New SQLiteCommand
                cmd.Connection = connection
                connection.Open()

                Dim helper = New SQLiteHelper(cmd)
                helper.Execute(query)
                connection.Close()
                Return True
            End Using
        End Using
    End Function

    Public Function [Select](query As String) As DataTable
        Dim table As DataTable = Nothing
        Using connection = New SQLiteConnection(_connectionString)

            Using cmd As New SQLiteCommand
                connection.Open()
                cmd.Connection = connection
                Dim helper = New SQLiteHelper(cmd)
                ' The rethrow keeps the original exception and stack trace, and the Using blocks
                ' still dispose the command and connection on the way out.
                Try
                    table = helper.[Select](query)
                Catch ex As Exception
                    Throw
                End Try
                connection.Close()
            End Using
        End Using
        Return table
    End Function

    Public Function ExecuteScalar(query As String, t As DataType) As Object
        Dim o As Object = Nothing
        Using connection = New SQLiteConnection(_connectionString)

            Using cmd As New SQLiteCommand
                connection.Open()
                cmd.Connection = connection
                Dim helper = New SQLiteHelper(cmd)
                ' The DataType value picks the generic type the helper reads the scalar as. A
                ' value not listed here leaves o as Nothing.
                Select Case t
                    Case DataType.text
                        o = helper.ExecuteScalar(Of String)(query)
                        Exit Select
                    Case DataType.integer
                        o = helper.ExecuteScalar(Of Int32)(query)
                        Exit Select
                    Case DataType.datetime
                        o = helper.ExecuteScalar(Of DateTime)(query)
                        Exit Select
                    Case DataType.dec
                        o = helper.ExecuteScalar(Of Decimal)(query)
                        Exit Select
                    Case DataType.blob
                        o = helper.ExecuteScalar(Of Byte())(query)
                        Exit Select
                End Select
                connection.Close()
            End Using

        End Using
        Return o
    End Function
End Class
End Namespace
