' Applies incremental schema changes to SQLite databases behind Entity Framework contexts.
' ExecuteSqlChanges reads a list of NewSqlChanges from the context, which must implement INewSQL.
' For each change it checks sqlite_master or the table's CREATE TABLE text, and runs the change's
' SQL only when the table, index or column is absent. Most helpers swallow errors and report them
' only as a Boolean, so most failed changes do not stop the rest of the list.
' SQLiteCreateTablesIfNotExist hooks this into Entity Framework as the database initializer, and
' SQLiteConnectionFactory supplies the SQLite connections.
Imports BELREDOR
Imports BELREDOR.OMDB.Entity
Imports System.Text
Imports System.Data
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.SQLite
Namespace OMDB.Provider
    Public Class SqlManager
        ''' <summary>
        ''' Counts the sqlite_master table entries named tableName, and queries a null name as an
        ''' empty string. On an exception it logs it and falls off the end, so the Function returns
        ''' the Boolean default False and callers treat the table as missing.
        ''' </summary>
        Private Shared Function CheckTable(context As DbContext, tableName As String) As Boolean

            Try
                Dim _sql As String = "SELECT count(*) from sqlite_master where type = 'table' and tbl_name= @p0"

                Return context.Database.SqlQuery(Of Long)(_sql, If(tableName, String.Empty)).FirstOrDefault <> 0
            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try

        End Function
        ''' <summary>
        ''' Same count query as CheckTable, but for an index with this name on this table. It has no
        ''' Try, so a query failure propagates to ExecuteSqlChanges, whose outer Catch then ends
        ''' processing of the remaining changes.
        ''' </summary>
        Private Shared Function CheckIndex(context As DbContext, tableName As String, indexName As String) As Boolean

            Dim _sql As String = "SELECT count(*) from sqlite_master where type = 'index' and tbl_name= @p0 and name =@p1"

            Return context.Database.SqlQuery(Of Long)(_sql, If(tableName, String.Empty), If(indexName, String.Empty)).FirstOrDefault <> 0

        End Function
        ''' <summary>
        ''' Runs the statement blindly and uses the outcome as the answer: True if it executed,
        ''' False on any error, such as SQLite rejecting an ALTER TABLE for a column that already
        ''' exists.
        ''' </summary>
        Private Shared Function CheckColumn(context As DbContext, sql As String) As Boolean

            Try
                context.Database.ExecuteSqlCommand(sql)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Adds one column only when its name is not found in the table's stored CREATE TABLE text.
        ''' Returns True unless the lookup or the ALTER failed.
        ''' </summary>
        Private Shared Function CheckColumn(context As DbContext, tableName As String, columnName As String, sql As String) As Boolean
            Try

                Dim _sql As String = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @p0"

                Dim createTableQry As String = context.Database.SqlQuery(Of String)(_sql, If(tableName, String.Empty)).FirstOrDefault
                ' Line breaks are stripped so the substring checks below see a single line. For a
                ' missing table this value is Nothing, Replace throws, and the Catch returns
                ' False.
                createTableQry = createTableQry.Replace(vbLf, "").Replace(vbCrLf, "").Replace(vbCr, "")
                ' A column counts as present if its name appears bracketed, between spaces, or
                ' after a comma with a trailing space, matched case-sensitively. Example: for
                ' 'CREATE TABLE t (Id INTEGER, Title TEXT)' and columnName Title, ' Title '
                ' matches, count is 1 and no SQL runs.
                Dim list As New List(Of String) From {
                    String.Format("[{0}]", columnName),
                    String.Format(" {0} ", columnName),
                    String.Format(",{0} ", columnName)
                }


                Dim count = list.Where(Function(c) createTableQry.Contains(c)).Count
                If count <= 0 Then

                    context.Database.ExecuteSqlCommand(sql)

                End If
                Return True
            Catch ex As Exception
                Return False
            End Try


        End Function
        ''' <summary>
        ''' Multi-column form: fetches the CREATE TABLE text once and tests each NewColumnChanges
        ''' against it with the same three patterns.
        ''' </summary>
        Private Shared Function CheckColumn(context As DbContext, tableName As String, columnList As List(Of NewColumnChanges)) As Boolean
            Try

                Dim _sql As String = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @p0"

                Dim createTableQry As String = context.Database.SqlQuery(Of String)(_sql, If(tableName, String.Empty)).FirstOrDefault
                createTableQry = createTableQry.Replace(vbLf, "").Replace(vbCrLf, "").Replace(vbCr, "")
                For Each column In columnList
                    ' The per-column Try lets a failing ALTER be ignored so the loop moves on to
                    ' the next column. The method still returns True in that case.
                    Try
                        Dim list As New List(Of String) From {
                            String.Format("[{0}]", column.ColumnName),
                            String.Format(" {0} ", column.ColumnName),
                            String.Format(",{0} ", column.ColumnName)
                        }
                        Dim count = list.Where(Function(c) createTableQry.Contains(c)).Count
                        If count <= 0 Then

                            context.Database.ExecuteSqlCommand(column.Sql)

                        End If
                    Catch ex As Exception

                    End Try
                Next

                Return True
            Catch ex As Exception
                Return False
            End Try


        End Function
        ''' <summary>
        ''' Works on CREATE TABLE text the caller already fetched. It has no Try, so an ALTER
        ''' failure reaches the caller. Otherwise it returns True, typed as Object because no return
        ''' type is declared.
        ''' </summary>
        Private Shared Function AddColumnIfNotExists(context As DbContext, createTableQry As String, columnName As String, sql As String)
            createTableQry = createTableQry.Replace(vbLf, "").Replace(vbCrLf, "").Replace(vbCr, "")
            Dim list As New List(Of String) From {
                            String.Format("[{0}]", columnName),
                            String.Format(" {0} ", columnName),
                            String.Format(",{0} ", columnName)
                        }
            Dim count = list.Where(Function(c) createTableQry.Contains(c)).Count
            If count <= 0 Then
                context.Database.ExecuteSqlCommand(sql)

            End If
            Return True
        End Function
        Private Shared Function CheckIfColumnExists(connectionString As String, tableName As String, columnName As String) As Boolean

            'Open connection to db.
            Using con As New Data.SQLite.SQLiteConnection("Data Source=mydb.sqlite;")
                con.Open()

                'Get table schema.
                Dim SQLCmdSchema As SQLite.SQLiteCommand = con.CreateCommand()
                SQLCmdSchema.CommandText = String.Format("PRAGMA table_info(""{0}"")", If(tableName, String.Empty).Replace("""", """"""))
                Dim dr As SQLite.SQLiteDataReader = SQLCmdSchema.ExecuteReader()

                'Check columns.
                Dim columnIndex_FieldName As Int32 = dr.GetOrdinal("Name")
                While dr.Read()
                    If dr.GetString(columnIndex_FieldName).Equals(columnName) Then
                        con.Close()
                        Return True
                    End If
                End While
                con.Close()
            End Using
            Return False
        End Function


        ''' <summary>
        ''' Runs the SQL for CreateTable, Update and CreateIndex changes. Errors are swallowed, and
        ''' ExecuteSqlChanges never reads the Boolean result.
        ''' </summary>
        Private Shared Function ExecuteCommand(context As DbContext, sql As String) As Boolean
            Try

                context.Database.ExecuteSqlCommand(sql)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Changes are applied in list order, so a table's CreateTable must come before column or
        ''' index changes for it; otherwise their lookups fail and those changes are skipped.
        ''' </summary>
        Public Shared Sub ExecuteSqlChanges(context As DbContext)
            ' Implicit conversion: a context that does not implement INewSQL throws here, before
            ' the Try, so the error reaches the caller.
            Dim newSql As INewSQL = context

            Dim sqlChanges As List(Of NewSqlChanges) = newSql.GetSqlChanges

            Try


                Dim HasCreateTable As Boolean
                For Each sqlChange In sqlChanges

                    Select Case sqlChange.SqlType
                        Case SQLType.AddColumn
                            ' A non-empty ColumnList takes precedence. For om_notes the blind
                            ' execute form is used. Otherwise a single ColumnName is checked
                            ' against the table definition.
                            If sqlChange.ColumnList IsNot Nothing AndAlso sqlChange.ColumnList.Count > 0 Then
                                CheckColumn(context, sqlChange.TableName, sqlChange.ColumnList)
                            ElseIf sqlChange.TableName = "om_notes" Then
                                CheckColumn(context, sqlChange.Sql)
                            Else
                                CheckColumn(context, sqlChange.TableName, sqlChange.ColumnName, sqlChange.Sql)
                            End If


                        Case SQLType.CreateTable
                            If CheckTable(context, sqlChange.TableName) = False Then
                                ExecuteCommand(context, sqlChange.Sql)
                                ' Set only when a table was actually created, not when it already
                                ' existed.
                                HasCreateTable = True
                            End If

                        Case SQLType.Update
                            ' Queued UpdateQueries are sent together as one command string with no
                            ' table check. Only a lone Sql statement is guarded by CheckTable.
                            If sqlChange.UpdateQueries.Length > 0 Then
                                ExecuteCommand(context, sqlChange.UpdateQueries.ToString)
                            ElseIf Not String.IsNullOrEmpty(sqlChange.Sql) Then
                                If CheckTable(context, sqlChange.TableName) Then
                                    ExecuteCommand(context, sqlChange.Sql)
                                End If
                            End If

                        Case SQLType.CreateIndex
                            If CheckIndex(context, sqlChange.TableName, sqlChange.IndexName) = False Then
                                ExecuteCommand(context, sqlChange.Sql)
                            End If
                        ' Changes of this type are skipped.
                        Case SQLType.Other

                    End Select
                Next

                ' Applies only to the exact OMLogEntities type, and only after this run created a
                ' table. In that case the sync message log file is deleted and the
                ' clear-sync-message-ID notification is raised.
                If HasCreateTable AndAlso context.GetType.Equals(GetType(OMLogEntities)) Then
                    SyncMessageLog.DeleteFile()
                    OMRepository.RaiseClearSyncMessageID()
                End If
            Catch ex As Exception
                DebugLog.LogData(ex)
            End Try
        End Sub


    End Class

    ''' <summary>
    ''' One schema change returned by a context's GetSqlChanges. SqlType decides which of these
    ''' fields ExecuteSqlChanges reads.
    ''' </summary>
    Public Class NewSqlChanges
        Public TableName As String
        Public ColumnName As String
        Public IndexName As String
        Public Sql As String
        Public Version As Integer
        Public SqlType As SQLType
        ''' <summary>
        ''' Filled by AddColumn. For AddColumn changes, a non-empty list takes precedence over
        ''' ColumnName and Sql.
        ''' </summary>
        Public ColumnList As New List(Of NewColumnChanges)
        ''' <summary>
        ''' Appended update statements are sent as a single command string.
        ''' </summary>
        Public UpdateQueries As New StringBuilder
        Public Sub AddColumn(columnName As String, sql As String)
            ColumnList.Add(New NewColumnChanges With {.ColumnName = columnName, .Sql = sql})
        End Sub
    End Class
    Public Class NewColumnChanges
        Public ColumnName As String
        Public Sql As String

    End Class

    Public Class SQLiteConnectionFactory
        Implements System.Data.Entity.Infrastructure.IDbConnectionFactory

        ''' <summary>
        ''' Entity Framework passes a name or connection string here, and a new, unopened SQLite
        ''' connection is returned.
        ''' </summary>
        Public Function CreateConnection(nameOrConnectionString As String) As DbConnection Implements System.Data.Entity.Infrastructure.IDbConnectionFactory.CreateConnection
            Return New SQLiteConnection(nameOrConnectionString, True)
        End Function
    End Class
    Public Class SQLiteCreateTablesIfNotExist(Of TContext As DbContext)
        Implements System.Data.Entity.IDatabaseInitializer(Of TContext)
        ''' <summary>
        ''' Replaces Entity Framework's own create or migrate step: each initialization only applies
        ''' the context's queued SQL changes.
        ''' </summary>
        Public Sub InitializeDatabase(context As TContext) Implements System.Data.Entity.IDatabaseInitializer(Of TContext).InitializeDatabase
            SqlManager.ExecuteSqlChanges(context)
        End Sub
    End Class
End Namespace
