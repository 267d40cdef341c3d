' Reads and writes MySQL databases for the migration routine. Tables are listed from
' information_schema, read whole with select *, and written back as multi-row INSERT statements
' built from MigrateCommon's column and value helpers. Each method opens its own connection from
' the stored connection string, so no connection is shared between calls.
Imports MySql.Data.MySqlClient
Imports System.Text
Imports BELREDOR.CALTANIA.Provider

Public Class MigrateMySQLData
    Implements IMigrateData


    Private _connectionString As String

    Sub New(ByVal connectionString)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' True when at least one table remains after ExcludeTables are removed, so a schema holding
    ''' only excluded tables counts as empty.
    ''' </summary>
    Public Function CheckTablesExists(dbname As String) As Boolean Implements IMigrateData.CheckTablesExists

        Dim existingTables As String() = GetAllTables(dbname)

        If ((existingTables IsNot Nothing) AndAlso _
            (existingTables.Count > 0)) Then
            Return True
        End If

        Return False

    End Function

    Public Sub CreateTables() Implements IMigrateData.CreateTables

        Dim sql As MySQLManager = New MySQLManager
        ' The whole creation script from MySQLManager is sent as one command on one connection.
        Dim k As String = sql.GetCreateQueries

        Using conn As New MySqlConnection(_connectionString)
            conn.Open()
            ExecuteNonQuery(conn, k)
            conn.Close()
        End Using

    End Sub

    Public Function GetAllTables(dbname As String) As String() Implements IMigrateData.GetAllTables

        Dim ts As String()

        ' Filters on table_schema, so dbname must be the schema name. Views, which
        ' information_schema.tables also lists, are left out.
        Dim q As String = "SELECT * FROM information_schema.tables where table_schema=@schema and table_type='BASE TABLE'"

        Using conn As New MySqlConnection(_connectionString)

            conn.Open()

            Using cmd As MySqlCommand = New MySqlCommand(q, conn)

                cmd.Parameters.AddWithValue("@schema", dbname)

                Dim dt As New DataTable()

                Dim da As MySqlDataAdapter = Nothing

                da = New MySqlDataAdapter(cmd)

                da.Fill(dt)

                ts = (From t As DataRow In dt Where Not MigrateCommon.ExcludeTables.Contains(t("table_name").ToString()) Select tableName = t("table_name").ToString()).ToArray()


            End Using
        End Using

        Return ts

    End Function

    Public Function GetAllRecords(ByVal tablename As String) As DataTable Implements IMigrateData.GetAllRecords

        Dim dt As New DataTable()

        Using conn As New MySqlConnection(_connectionString)

            conn.Open()

            ' Backticks quote the name so that reserved words used as table names still parse.
            Using cmd As MySqlCommand = New MySqlCommand(String.Format("select * from `{0}`", tablename), conn)

                Dim da As MySqlDataAdapter = Nothing

                da = New MySqlDataAdapter(cmd)

                da.Fill(dt)

            End Using

            conn.Close()

            Return dt

        End Using

    End Function

    ''' <summary>
    ''' Rows are grouped into statements of up to 50: rows 0, 50, 100 and so on start a new INSERT
    ''' ... values, and the rest add ,(...). With 120 rows, rows 0-49 are sent when row 50 starts,
    ''' rows 50-99 when row 100 starts, and rows 100-119 after the loop.
    ''' </summary>
    Public Sub InsertRecords(tablename As String, dt As DataTable) Implements IMigrateData.InsertRecords
        Dim sb As New StringBuilder()
        Dim dr As DataRow
        Dim columnCount As Int16 = dt.Columns.Count

        Using conn As New MySqlConnection(_connectionString)

            conn.Open()

            Dim dtExists As New DataTable

            For r As Integer = 0 To dt.Rows.Count - 1
                dr = dt.Rows(r)

                If dr Is Nothing Then
                    Continue For
                End If

                If r Mod 50 = 0 Then

                    If sb.Length > 0 Then

                        sb.Append(";")
                        ' Foreign key checks are turned off before each statement and back on
                        ' after it, in the same command text, so child rows can load before their
                        ' parents.
                        sb.Insert(0, "SET FOREIGN_KEY_CHECKS = 0;")
                        sb.Append("SET FOREIGN_KEY_CHECKS = 1;")
                        ExecuteNonQuery(conn, sb.ToString)

                        sb.Clear()

                    End If

                    sb.AppendFormat("INSERT INTO `{0}`", tablename)
                    sb.AppendFormat("({0}) values ", MigrateCommon.CollectColumns(tablename, dt))
                Else
                    sb.Append(vbCrLf)
                    sb.Append(",")
                End If

                ' Passing True doubles backslashes in string values for MySQL.
                sb.AppendFormat(" ({0})", MigrateCommon.CollectFields(tablename, dt.Columns, dr, columnCount, True))
            Next

            ' Sends the last, possibly partial batch; an empty table leaves sb empty and nothing
            ' is sent.
            If sb.Length > 0 Then
                sb.Append(";")
                sb.Insert(0, "SET FOREIGN_KEY_CHECKS = 0;")
                sb.Append("SET FOREIGN_KEY_CHECKS = 1;")
                ExecuteNonQuery(conn, sb.ToString)
            End If

            conn.Close()

        End Using

    End Sub

    Private Sub ExecuteNonQuery(conn As MySqlConnection, query As String)
        Using cmd As New MySqlCommand(query, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


End Class
