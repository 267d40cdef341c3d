' Applies a subclass's list of schema changes to a database, in list order. Each change's SQL runs
' only when the subclass's existence check reports that the table, column or index is missing.
' Subclasses supply both the change list and the three checks, and ExecuteSqlChanges drives them.
Namespace Global.BELREDOR
Public MustInherit Class SqlManager
    Public MustOverride Function GetSqlChanges() As List(Of OTNewSqlChanges)

    Protected Friend MustOverride Function CheckTable(db As OTDatabase, tableName As String) As Boolean
    Protected Friend MustOverride Function CheckColumn(db As OTDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean
    Protected Friend MustOverride Function CheckIndex(db As OTDatabase, tableName As String, indexName As String) As Boolean

    Public Sub ExecuteSqlChanges(db As OTDatabase)
        Dim changes = GetSqlChanges()
        Dim error1 = String.Empty, error2 = String.Empty

        ' A null list means there is nothing to apply; an empty list simply skips the loop.
        If changes Is Nothing Then Return

        For Each change As OTNewSqlChanges In changes
            Select Case change.SqlType
                Case SQLType.AddColumn
                    If CheckColumn(db, change.TableName, change.ColumnName, change.Sql) = False Then
                        db.Execute(change.Sql)
                    End If
                Case SQLType.CreateTable
                    If CheckTable(db, change.TableName) = False Then
                        db.Execute(change.Sql)
                    End If
                ' Update changes have no existence check, so they run again on every call.
                Case SQLType.Update
                    db.Execute(change.Sql)
                Case SQLType.CreateIndex
                    If CheckIndex(db, change.TableName, change.IndexName) = False Then
                        db.Execute(change.Sql)
                    End If
                Case SQLType.Other
            End Select
        Next
    End Sub

End Class
End Namespace
