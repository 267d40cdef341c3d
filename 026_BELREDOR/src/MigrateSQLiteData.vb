Imports System.Data.SQLite
Imports System.Text
Imports BELREDOR.CALTANIA.Provider

''' <summary>
''' SQLite side of IMigrateData, in the form of MigrateMySQLData. Each call opens and closes its
''' own connection.
''' </summary>
Public Class MigrateSQLiteData
    Implements IMigrateData

    Private _connectionString As String

    Sub New(ByVal connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function CheckTablesExists(dbname As String) As Boolean Implements IMigrateData.CheckTablesExists
        Dim existingTables As String() = GetAllTables(dbname)
        Return existingTables IsNot Nothing AndAlso existingTables.Count > 0
    End Function

    Public Sub CreateTables() Implements IMigrateData.CreateTables
        Dim sql As New SQLiteManager
        Using conn As New SQLiteConnection(_connectionString)
            conn.Open()
            ExecuteNonQuery(conn, sql.GetCreateQueries)
        End Using
    End Sub

    ''' <summary>
    ''' A SQLite file holds one database, so dbname is not used.
    ''' </summary>
    Public Function GetAllTables(dbname As String) As String() Implements IMigrateData.GetAllTables
        Dim dt = GetTable("SELECT name FROM sqlite_master WHERE type = 'table'")
        Return (From t As DataRow In dt.Rows Where Not MigrateCommon.ExcludeTables.Contains(t("name").ToString()) Select name = t("name").ToString()).ToArray()
    End Function

    Public Function GetAllRecords(ByVal tablename As String) As DataTable Implements IMigrateData.GetAllRecords
        ' Table names cannot be passed as parameters.
        Return GetTable(String.Format("select * from [{0}]", tablename))
    End Function

    ''' <summary>
    ''' Inserts the rows in batches of 50 in one transaction.
    ''' </summary>
    Public Sub InsertRecords(tablename As String, dt As DataTable) Implements IMigrateData.InsertRecords
        Dim columns = MigrateCommon.CollectColumns(tablename, dt)
        Using conn As New SQLiteConnection(_connectionString)
            conn.Open()
            Using tr = conn.BeginTransaction()
                Dim sb As New StringBuilder()
                For r As Integer = 0 To dt.Rows.Count - 1
                    sb.AppendFormat("INSERT INTO [{0}] ({1}) values ({2});", tablename, columns, MigrateCommon.CollectFields(tablename, dt.Columns, dt.Rows(r), CShort(dt.Columns.Count)))
                    If r Mod 50 = 49 Then
                        ExecuteNonQuery(conn, sb.ToString)
                        sb.Clear()
                    End If
                Next
                If sb.Length > 0 Then ExecuteNonQuery(conn, sb.ToString)
                tr.Commit()
            End Using
        End Using
    End Sub

    Private Function GetTable(query As String) As DataTable
        Dim dt As New DataTable()
        Using conn As New SQLiteConnection(_connectionString)
            conn.Open()
            Using da As New SQLiteDataAdapter(query, conn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Private Sub ExecuteNonQuery(conn As SQLiteConnection, query As String)
        Using cmd As New SQLiteCommand(query, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
