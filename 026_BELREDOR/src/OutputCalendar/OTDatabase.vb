' Wraps a SQLite database file behind calls that each open a fresh connection, run one statement
' or query, and dispose the connection before returning, so no connection is held between calls.
' Construction builds the connection string, tries one connection, then passes the instance to a
' new SQLiteManager's ExecuteSqlChanges. The plain-text overloads go through SQLiteHelper. The
' ParamArray overloads bind their values as @p0, @p1 and so on.
Imports System.Data.SqlClient
Imports System.Data.SQLite

Namespace OutputCalendar
Public Class OTDatabase

    Private _connectionString As String
    Private ReadOnly _lock As Object = New Object
    Sub New(dbPath As String)
        _connectionString = SQLiteConnectionString(dbPath)
        Init()
    End Sub

    Private Function SQLiteConnectionString(dbPath As String) As String
        ' The builder produces a string of the form Data Source=path, and SQLiteConnection reads
        ' that same keyword.
        Dim csb = New SqlConnectionStringBuilder With {.DataSource = dbPath}

        Return csb.ToString
    End Function
    Private Sub Init()
        TestConnection()
        ' Schema changes run inside the constructor, so an exception raised by them propagates out
        ' of New.
        Dim ot = New SQLiteManager
        ot.ExecuteSqlChanges(Me)
    End Sub

    Private Function TestConnection() As Boolean
        Try
            Using conn = New SQLiteConnection(_connectionString)
                conn.Open()
                conn.Close()
            End Using

            Return True
        Catch ex As Exception
            ' Any exception becomes False instead of propagating, and the Using block has already
            ' disposed the connection.
            Return False
        End Try

    End Function

    Public Function Execute(query As String) As Boolean
        Using conn = New SQLiteConnection(_connectionString)
            Using cmd = New SQLiteCommand()
                cmd.Connection = conn
                conn.Open()
                Dim hlp = New SQLiteHelper(cmd)
                hlp.Execute(query)
                conn.Close()
                ' Errors from the helper propagate, so this overload never returns False.
                Return True
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Runs a statement whose values are given as parameters @p0, @p1, ...
    ''' </summary>
    Public Sub Execute(query As String, ParamArray values() As Object)
        Using conn = New SQLiteConnection(_connectionString)
            Using cmd = New SQLiteCommand(query, conn)
                For i = 0 To values.Length - 1
                    ' Parameter names follow the array index. For example, Execute("update t set
                    ' a=@p0 where id=@p1", "x", 3) binds "x" to @p0 and 3 to @p1.
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A select whose values are given as parameters @p0, @p1, ...
    ''' </summary>
    Public Function [Select](query As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using conn = New SQLiteConnection(_connectionString)
            Using cmd = New SQLiteCommand(query, conn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                conn.Open()
                Using r = cmd.ExecuteReader()
                    dt.Load(r)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Errors from the query are passed on to the caller.
    ''' </summary>
    Public Function [Select](query As String) As DataTable
        ' A call with only a query string resolves to this overload rather than the ParamArray
        ' one, because VB prefers the form that does not expand the parameter array.
        Dim dt As DataTable = Nothing

        Using conn = New SQLiteConnection(_connectionString)
            Using cmd = New SQLiteCommand()
                conn.Open()
                cmd.Connection = conn
                Dim hlp = New SQLiteHelper(cmd)
                Try
                    dt = hlp.Select(query)
                Catch ex As Exception
                    ' A bare Throw rethrows the exception with its original stack trace, and the
                    ' Using blocks still dispose the command and the connection.
                    Throw
                End Try
                conn.Close()
            End Using
        End Using

        Return dt
    End Function
    Public Function ExecuteScalar(query As String, t As DataType) As Object
        Dim result As Object = Nothing

        Using conn = New SQLiteConnection(_connectionString)
            Using cmd = New SQLiteCommand()
                conn.Open()
                cmd.Connection = conn
                Dim hlp = New SQLiteHelper(cmd)
                ' The DataType argument chooses the type argument SQLiteHelper converts the scalar
                ' to. A value not listed leaves result as Nothing. The result comes back boxed, so
                ' callers passing DataType.integer compare an Integer held in an Object.
                Select Case t
                    Case DataType.text
                        result = hlp.ExecuteScalar(Of String)(query)
                    Case DataType.integer
                        result = hlp.ExecuteScalar(Of Integer)(query)
                    Case DataType.datetime
                        result = hlp.ExecuteScalar(Of DateTime)(query)
                    Case DataType.dec
                        result = hlp.ExecuteScalar(Of Decimal)(query)
                    Case DataType.blob
                        result = hlp.ExecuteScalar(Of Byte())(query)
                End Select

                conn.Close()
            End Using
        End Using

        Return result

    End Function
End Class

End Namespace
