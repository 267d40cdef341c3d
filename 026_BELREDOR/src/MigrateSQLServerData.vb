' Reads and writes SQL Server databases for the migration routine, in the same way as the MySQL
' class. Tables are listed from INFORMATION_SCHEMA, read whole, and written in batches of INSERT
' ... SELECT statements joined by UNION ALL. Each batch turns constraint checks off and identity
' inserts on while it runs, then restores both in the same command. Each method opens its own
' connection from the stored string.
Imports System.Data.SqlClient
Imports System.Text
Imports BELREDOR.CALTANIA.Provider

Public Class MigrateSQLServerData
    Implements IMigrateData


    Private _connectionString As String

    Sub New(ByVal connectionString)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' True when at least one table remains after ExcludeTables are removed, so a database holding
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

        Dim sql As SqlServerManager = New SqlServerManager
        ' The whole creation script from SqlServerManager is sent as a single command.
        Dim k As String = sql.GetCreateQueries

        Using conn As New SqlConnection(_connectionString)
            conn.Open()
            ExecuteNonQuery(conn, k)
            conn.Close()
        End Using

    End Sub

    Public Function GetAllTables(dbname As String) As String() Implements IMigrateData.GetAllTables

        Dim ts As String()

        Using conn As New SqlConnection(_connectionString)

            conn.Open()

            ' The dbname argument is not used in the query; the listing covers the base tables of
            ' the database that the connection opens into.
            Using cmd As SqlCommand = New SqlCommand("SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'", conn)

                Dim dt As New DataTable()

                Dim da As SqlDataAdapter = Nothing

                da = New SqlDataAdapter(cmd)

                da.Fill(dt)

                ts = (From t As DataRow In dt Where Not MigrateCommon.ExcludeTables.Contains(t("TABLE_NAME").ToString()) Select tableName = t("TABLE_NAME").ToString()).ToArray()


            End Using
        End Using

        Return ts

    End Function

    Public Function GetAllRecords(ByVal tablename As String) As DataTable Implements IMigrateData.GetAllRecords

        Dim dt As New DataTable()

        Using conn As New SqlConnection(_connectionString)

            conn.Open()

            ' Square brackets quote the table name so that reserved words still parse.
            Using cmd As SqlCommand = New SqlCommand(String.Format("select * from [{0}]", tablename), conn)

                Dim da As SqlDataAdapter = Nothing

                da = New SqlDataAdapter(cmd)

                da.Fill(dt)

            End Using

            conn.Close()

            Return dt

        End Using

    End Function

    ''' <summary>
    ''' Rows are sent in statements of up to 50, each row written as select v1,v2 and joined with
    ''' UNION ALL, so 120 rows give three statements of 50, 50 and 20. A batch is sent when the next
    ''' one starts, and the last one after the loop.
    ''' </summary>
    Public Sub InsertRecords(tablename As String, dt As DataTable) Implements IMigrateData.InsertRecords
        Dim sb As New StringBuilder()
        Dim dr As DataRow
        Dim columnCount As Int16 = dt.Columns.Count

        Using conn As New SqlConnection(_connectionString)

            conn.Open()

            Dim dtExists As New DataTable

            For r As Integer = 0 To dt.Rows.Count - 1
                dr = dt.Rows(r)

                If dr Is Nothing Then
                    Continue For
                End If

                If r Mod 50 = 0 Then

                    If sb.Length > 0 Then

                        sb.Append(";").Append(vbCrLf)

                        ' IDENTITY_INSERT can be on for only one table per session, so it is
                        ' switched off before the next batch or table turns it on.
                        sb.AppendFormat("IF OBJECTPROPERTY(OBJECT_ID('[{0}]'), 'TableHasIdentity') = 1 SET IDENTITY_INSERT [{0}] OFF;", tablename).Append(vbCrLf)
                        ' CHECK CONSTRAINT without WITH CHECK turns the constraints back on
                        ' without validating the rows just loaded.
                        sb.AppendFormat("ALTER TABLE [{0}] CHECK CONSTRAINT ALL;", tablename).Append(vbCrLf)

                        ExecuteNonQuery(conn, sb.ToString)

                        sb.Clear()

                    End If

                    ' Constraints are disabled so tables load in any order. Identity insert keeps
                    ' source key values, and it is switched on only for tables that have an identity
                    ' column.
                    sb.AppendFormat("ALTER TABLE [{0}] NOCHECK CONSTRAINT ALL;", tablename).Append(vbCrLf)
                    sb.AppendFormat("IF OBJECTPROPERTY(OBJECT_ID('[{0}]'), 'TableHasIdentity') = 1 SET IDENTITY_INSERT [{0}] ON;", tablename).Append(vbCrLf)

                    sb.AppendFormat("INSERT INTO [{0}]", tablename)

                    sb.AppendFormat("({0})", MigrateCommon.CollectColumns(tablename, dt))
                Else
                    sb.Append(vbCrLf)
                    sb.Append(" UNION ALL ")
                End If

                ' isMySQL is left False, so backslashes pass through unchanged, since SQL Server
                ' does not treat them as escapes.
                sb.AppendFormat(" select {0}", MigrateCommon.CollectFields(tablename, dt.Columns, dr, columnCount))

            Next

            ' Sends the final batch; an empty table sends nothing.
            If sb.Length > 0 Then
                sb.Append(";").Append(vbCrLf)

                sb.AppendFormat("IF OBJECTPROPERTY(OBJECT_ID('[{0}]'), 'TableHasIdentity') = 1 SET IDENTITY_INSERT [{0}] OFF;", tablename).Append(vbCrLf)
                sb.AppendFormat("ALTER TABLE [{0}] CHECK CONSTRAINT ALL;", tablename).Append(vbCrLf)

                ExecuteNonQuery(conn, sb.ToString)
            End If

            conn.Close()

        End Using

    End Sub

    Private Sub ExecuteNonQuery(conn As SqlConnection, query As String)
        Using cmd As New SqlCommand(query, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


End Class
