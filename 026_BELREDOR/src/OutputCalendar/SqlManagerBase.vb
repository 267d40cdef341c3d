Imports System.Data.SQLite

' The task-database layer OTDatabase and SQLiteManager are written against (the same shape as
' 021's SqlManager, SQLType, NewSqlChanges and DataType, which live in a client plug-in).
Namespace OutputCalendar
Public MustInherit Class SqlManager
    Public MustOverride Function GetSqlChanges() As List(Of NewSqlChanges)
    Protected Friend MustOverride Function CheckTable(db As OTDatabase, tableName As String) As Boolean
    Protected Friend MustOverride Function CheckColumn(db As OTDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean
    Protected Friend MustOverride Function CheckIndex(db As OTDatabase, tableName As String, indexName As String) As Boolean

    ''' <summary>
    ''' Runs the changes in list order: create and add-column steps only when their check is False,
    ''' update steps every time.
    ''' </summary>
    Public Sub ExecuteSqlChanges(db As OTDatabase)
        Dim changes = GetSqlChanges()
        If changes Is Nothing Then Return
        For Each change In changes
            Select Case change.SqlType
                Case SQLType.AddColumn
                    If Not CheckColumn(db, change.TableName, change.ColumnName, change.Sql) Then db.Execute(change.Sql)
                Case SQLType.CreateTable
                    If Not CheckTable(db, change.TableName) Then db.Execute(change.Sql)
                Case SQLType.Update
                    db.Execute(change.Sql)
                Case SQLType.CreateIndex
                    If Not CheckIndex(db, change.TableName, change.IndexName) Then db.Execute(change.Sql)
            End Select
        Next
    End Sub
End Class

Public Enum SQLType
    CreateTable = 0
    AddColumn
    CreateIndex
    Update
    Other
End Enum

Public Class NewSqlChanges
    Public TableName As String
    Public ColumnName As String
    Public IndexName As String
    Public Sql As String
    Public SqlType As SQLType
End Class

Public Enum DataType
    text
    [integer]
    blob
    datetime
    dec
End Enum

''' <summary>
''' Runs SQL on a command whose connection the caller opens and owns.
''' </summary>
Public Class SQLiteHelper
    Private ReadOnly cmd As SQLiteCommand

    Public Sub New(command As SQLiteCommand)
        cmd = command
    End Sub

    Public Function Execute(sql As String) As Integer
        cmd.CommandText = sql
        Return cmd.ExecuteNonQuery()
    End Function

    Public Function [Select](sql As String) As DataTable
        cmd.CommandText = sql
        Dim dt As New DataTable()
        Using adapter As New SQLiteDataAdapter(cmd)
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The first column of the first row, or the default of T when there is none.
    ''' </summary>
    Public Function ExecuteScalar(Of T)(sql As String) As T
        cmd.CommandText = sql
        Dim value = cmd.ExecuteScalar()
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Return CType(Convert.ChangeType(value, GetType(T)), T)
    End Function
End Class
End Namespace
