' Applies a subclass-supplied list of schema changes to an RSDatabase. Subclasses provide both the
' list and the table, column and index existence checks. The base class fixes the order and
' decides which entries to skip. Table, column and index statements run only when their check
' returns False. Update statements run every time ExecuteSqlChanges is called.
Imports BELREDOR.RemoteServer.DB.SQLite

Namespace SQLite

    Public MustInherit Class SqlManager
        Public MustOverride Function GetSqlChanges() As List(Of NewSqlChanges)

        Public Sub ExecuteSqlChanges(db As RSDatabase)
            Dim sqls As List(Of NewSqlChanges) = GetSqlChanges()
            Dim cSql As String = String.Empty
            Dim hSql As String = String.Empty

            If sqls Is Nothing Then Exit Sub

            ' Entries run in list order, with no sorting by Version.
            For Each dbSql As NewSqlChanges In sqls
                Select Case dbSql.SqlType
                    Case SQLType.AddColumn
                        ' The full SQL is passed as well, so a subclass can inspect the statement;
                        ' a True result skips it.
                        If Not CheckColumn(db, dbSql.TableName, dbSql.ColumnName, dbSql.Sql) Then
                            db.Execute(dbSql.Sql)
                        End If
                    Case SQLType.CreateTable
                        If Not CheckTable(db, dbSql.TableName) Then
                            db.Execute(dbSql.Sql)
                        End If
                    Case SQLType.Update
                        db.Execute(dbSql.Sql)
                    Case SQLType.CreateIndex
                        If Not CheckIndex(db, dbSql.TableName, dbSql.IndexName) Then
                            db.Execute(dbSql.Sql)
                        End If
                    Case SQLType.Other

                End Select
            Next
        End Sub

        Protected Friend MustOverride Function CheckTable(db As RSDatabase, tableName As String) As Boolean
        Protected Friend MustOverride Function CheckColumn(db As RSDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean
        Protected Friend MustOverride Function CheckIndex(db As RSDatabase, tableName As String, indexName As String) As Boolean
    End Class

    Public Class NewSqlChanges
        Public TableName As String
        Public ColumnName As String
        Public IndexName As String
        Public Sql As String
        Public Version As Integer
        Public SqlType As SQLType
    End Class

End Namespace
