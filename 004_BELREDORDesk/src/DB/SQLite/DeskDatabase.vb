Imports BELREDOR.Desk.DB
Imports BELREDOR.Packet
Imports System.Data.SQLite
Imports System.Data.SqlClient


Namespace DB.SQLite
    ''' <summary>
    ''' Every public query method opens its own SQLiteConnection from the stored connection string,
    ''' gives a fresh SQLiteCommand to SQLiteHelper, and closes the connection when done. No
    ''' connection is kept open between calls.
    ''' </summary>
    Public Class DeskDatabase

        ''' <summary>
        ''' Set once in the constructor and only read afterwards; every method builds a new
        ''' connection from it.
        ''' </summary>
        Private _connectionString As String
        Private ReadOnly _lock As Object = New Object()

        ''' <summary>
        ''' The connection string must be assigned before Init runs, because Init hands this
        ''' instance to SQLiteManager, which immediately calls Execute and ExecuteScalar to create
        ''' the tables.
        ''' </summary>
        Public Sub New(ByVal dbPath As String)
            Me._connectionString = Me.SQLiteConnectionString(dbPath)
            Me.Init()
        End Sub

        ''' <summary>
        ''' Only DataSource is set, so the string carries that single key; for a dbPath of "desk.db"
        ''' the builder yields "Data Source=desk.db".
        ''' </summary>
        Private Function SQLiteConnectionString(ByVal dbPath As String) As String
            Dim builder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
            builder.DataSource = dbPath

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' The probe runs first, then the schema steps are applied in list order. An exception
        ''' thrown by a schema step propagates out of the constructor.
        ''' </summary>
        Private Sub Init()
            Me.TestConnection()

            Dim sqlMan As SQLiteManager = New SQLiteManager()
            sqlMan.ExecuteSqlChanges(Me)
        End Sub

        ''' <summary>
        ''' Opens and closes a throwaway connection. It returns True on success and returns False on
        ''' any exception instead of throwing.
        ''' </summary>
        Private Function TestConnection() As Boolean

            Try

                Using connection As SQLiteConnection = New SQLiteConnection(Me._connectionString)
                    connection.Open()
                    connection.Close()
                End Using

                Return True

            Catch ex As Exception

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Any exception from SQLiteHelper.Execute is not caught here, so it reaches the caller;
        ''' the Using blocks still dispose the command and connection. A True result therefore only
        ''' means nothing was thrown.
        ''' </summary>
        Public Function Execute(ByVal query As String) As Boolean

            Using connection As SQLiteConnection = New SQLiteConnection(Me._connectionString)

                Using cmd As SQLiteCommand = New SQLiteCommand()
                    cmd.Connection = connection
                    ' The connection is opened before the helper is built, so the helper receives
                    ' a command whose connection is already usable.
                    connection.Open()

                    Dim helper As SQLiteHelper = New SQLiteHelper(cmd)

                    helper.Execute(query)

                    connection.Close()
                End Using
            End Using

            Return True
        End Function

        ''' <summary>
        ''' The Catch only rethrows, so a failing query reaches the caller unchanged. Nothing is
        ''' returned only when the helper itself returns Nothing.
        ''' </summary>
        Public Function [Select](ByVal query As String) As DataTable

            Dim datatable As DataTable = Nothing

            Using connection As SQLiteConnection = New SQLiteConnection(Me._connectionString)

                Using cmd As SQLiteCommand = New SQLiteCommand()
                    connection.Open()
                    cmd.Connection = connection

                    Dim helper As SQLiteHelper = New SQLiteHelper(cmd)

                    Try
                        datatable = helper.[Select](query)
                    Catch ex As Exception
                        Throw
                    End Try

                    connection.Close()
                End Using
            End Using

            Return datatable
        End Function

        ''' <summary>
        ''' The DataType value chooses the generic type argument passed to
        ''' SQLiteHelper.ExecuteScalar, and the result comes back boxed as Object. Callers compare
        ''' this result with numbers, for example count(*) with DataType.integer tested against 0.
        ''' </summary>
        Public Function ExecuteScalar(ByVal query As String, ByVal t As DataType) As Object
            Dim result As Object = Nothing

            Using connection As SQLiteConnection = New SQLiteConnection(Me._connectionString)

                Using cmd As SQLiteCommand = New SQLiteCommand()
                    connection.Open()
                    cmd.Connection = connection

                    Dim helper As SQLiteHelper = New SQLiteHelper(cmd)

                    ' A DataType value outside these five cases runs no query and leaves result as
                    ' Nothing.
                    Select Case t
                        Case DataType.text
                            result = helper.ExecuteScalar(Of String)(query)
                            Exit Select
                        Case DataType.integer
                            result = helper.ExecuteScalar(Of Integer)(query)
                            Exit Select
                        Case DataType.datetime
                            result = helper.ExecuteScalar(Of Date)(query)
                            Exit Select
                        Case DataType.dec
                            result = helper.ExecuteScalar(Of Decimal)(query)
                            Exit Select
                        Case DataType.blob
                            result = helper.ExecuteScalar(Of Byte())(query)
                            Exit Select
                    End Select

                    connection.Close()
                End Using
            End Using

            Return result
        End Function

    End Class
End Namespace
