Namespace DB.SQLite
    ''' <summary>
    ''' Subclasses supply the ordered step list and the existence checks, and ExecuteSqlChanges
    ''' applies the steps against a DeskDatabase.
    ''' </summary>
    Public MustInherit Class SqlManager
        Public MustOverride Function GetSqlChanges() As List(Of NewSqlChanges)

        ''' <summary>
        ''' Steps run strictly in list order. CreateTable, AddColumn and CreateIndex execute their
        ''' Sql only when the matching check returns False, Update steps execute every time, and
        ''' Other is skipped. An exception from db.Execute stops the remaining steps, and a Nothing
        ''' list does nothing.
        ''' </summary>
        Public Sub ExecuteSqlChanges(ByVal db As DeskDatabase)
            Dim sqlChanges As List(Of NewSqlChanges)

            sqlChanges = GetSqlChanges()

            Dim tableName As [String] = [String].Empty
            Dim indexName As [String] = [String].Empty

            If sqlChanges IsNot Nothing Then

                For Each sqlChange As NewSqlChanges In sqlChanges

                    Select Case sqlChange.SqlType
                        Case SQLType.AddColumn
                            If CheckColumn(db, sqlChange.TableName, sqlChange.ColumnName, sqlChange.Sql) = False Then
                                db.Execute(sqlChange.Sql)
                            End If
                            Exit Select
                        Case SQLType.CreateTable
                            If CheckTable(db, sqlChange.TableName) = False Then
                                db.Execute(sqlChange.Sql)
                            End If
                            Exit Select
                        Case SQLType.Update
                            db.Execute(sqlChange.Sql)
                            Exit Select
                        Case SQLType.CreateIndex
                            If CheckIndex(db, sqlChange.TableName, sqlChange.IndexName) = False Then
                                db.Execute(sqlChange.Sql)
                            End If
                            Exit Select
                        Case SQLType.Other
                            Exit Select
                    End Select
                Next
            End If
        End Sub

        ''' <summary>
        ''' Each check returns True when the object already exists, which tells ExecuteSqlChanges to
        ''' skip the step.
        ''' </summary>
        Protected Friend MustOverride Function CheckTable(ByVal db As DeskDatabase, ByVal tableName As String) As Boolean
        Protected Friend MustOverride Function CheckColumn(ByVal db As DeskDatabase, ByVal tableName As String, ByVal columnName As String, ByVal sqlQuery As String) As Boolean
        Protected Friend MustOverride Function CheckIndex(ByVal db As DeskDatabase, ByVal tableName As String, ByVal indexName As String) As Boolean

    End Class
End Namespace
