Imports BELREDOR.Desk.DB
Imports BELREDOR.Packet

Namespace DB.SQLite
    ''' <summary>
    ''' Supplies the SQLite schema steps and the existence checks, which query sqlite_master, used
    ''' by SqlManager.ExecuteSqlChanges.
    ''' </summary>
    Public Class SQLiteManager
        Inherits SqlManager

        ''' <summary>
        ''' List order is execution order. Each CREATE TABLE comes before the steps that alter or
        ''' update that table, and the date backfill comes after the step that adds
        ''' last_message_date.
        ''' </summary>
        Public Overloads Overrides Function GetSqlChanges() As List(Of NewSqlChanges)
            Dim list As List(Of NewSqlChanges)
            Dim sql As String
            Dim sqlChanges As NewSqlChanges
            Dim el As System.Xml.Linq.XElement

            list = New List(Of NewSqlChanges)

            ' Add Table om_desk_user
            el = New XElement(XName.[Get]("sql", ""))

            ' The multi-line literal is added as a text node, and el.Value returns that text,
            ' including its line breaks and indentation.
            el.Add("
                CREATE TABLE [om_desk_user] (
                  [om_user_id] Integer NULL,
                  [username] nvarchar(100) NULL,
                  [password] nvarchar(100) NULL,
                  [error_message] NTEXT NULL,
                  [last_message_date] DATETIME
                )
            ")

            sql = DirectCast(el.Value, String)

            sqlChanges = New NewSqlChanges()
            sqlChanges.TableName = "om_desk_user"
            sqlChanges.Sql = sql
            sqlChanges.SqlType = SQLType.CreateTable
            list.Add(sqlChanges)

            ' On a fresh database the CREATE already defines this column. CheckColumn then runs
            ' this ALTER itself, and the resulting error is swallowed.
            sqlChanges = New NewSqlChanges()
            sqlChanges.TableName = "om_desk_user"
            sqlChanges.ColumnName = "error_message"
            sqlChanges.Sql = "ALTER TABLE om_desk_user add error_message NTEXT"
            sqlChanges.SqlType = SQLType.AddColumn
            list.Add(sqlChanges)

            sqlChanges = New NewSqlChanges()
            sqlChanges.TableName = "om_desk_user"
            sqlChanges.ColumnName = "last_message_date"
            sqlChanges.Sql = "ALTER TABLE om_desk_user add last_message_date DATETIME"
            sqlChanges.SqlType = SQLType.AddColumn
            list.Add(sqlChanges)


            sqlChanges = New NewSqlChanges()
            sqlChanges.TableName = "om_desk_user"
            sqlChanges.ColumnName = "last_message_date"
            ' Now is captured when the list is built. Because SqlManager runs Update steps on
            ' every start, this fills only rows whose date is still null.
            sqlChanges.Sql = String.Format("Update om_desk_user set last_message_date = '{0}' where last_message_date is null", DbCommon.ConvertDate(Now))
            sqlChanges.SqlType = SQLType.Update
            list.Add(sqlChanges)

            ' table om_desk_settings
            el = New XElement(XName.[Get]("sql", ""))

            el.Add("
                CREATE TABLE [om_desk_settings] (
                  [type] nvarchar(100) NULL,
                  [value] NTEXT NULL
                )
            ")

            sql = DirectCast(el.Value, String)

            sqlChanges = New NewSqlChanges()
            sqlChanges.TableName = "om_desk_settings"
            sqlChanges.Sql = sql
            sqlChanges.SqlType = SQLType.CreateTable
            list.Add(sqlChanges)

            Return list
        End Function

        ''' <summary>
        ''' Counts table entries in sqlite_master that have this name. Any exception yields False,
        ''' which makes SqlManager run the CREATE statement.
        ''' </summary>
        Protected Friend Overloads Overrides Function CheckTable(ByVal db As DeskDatabase, ByVal tableName As String) As Boolean
            Try
                Dim query As String = String.Format("SELECT count(*) from sqlite_master where type = 'table' and tbl_name= '{0}'", tableName)
                Return db.ExecuteScalar(query, DataType.integer) > 0
            Catch ex As Exception
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Unlike CheckTable, this has no Try, so a query error propagates to ExecuteSqlChanges. No
        ''' CreateIndex step is currently in the list.
        ''' </summary>
        Protected Friend Overloads Overrides Function CheckIndex(ByVal db As DeskDatabase, ByVal tableName As String, ByVal indexName As String) As Boolean
            Dim query As String = String.Format("SELECT count(*) from sqlite_master where type = 'index' and tbl_name= '{0}' and name ='{1}'", tableName, indexName)
            Return db.ExecuteScalar(query, DataType.integer) > 0
        End Function

        ''' <summary>
        ''' Runs sqlQuery itself and reports True whether or not it succeeded, so ExecuteSqlChanges
        ''' never runs the same ALTER a second time. An ALTER for a column that already exists fails
        ''' inside the Try and is ignored.
        ''' </summary>
        Protected Friend Overloads Overrides Function CheckColumn(ByVal db As DeskDatabase, ByVal tableName As String, ByVal columnName As String, ByVal sqlQuery As String) As Boolean
            Try
                db.Execute(sqlQuery)
            Catch ex As Exception
            End Try

            Return True
        End Function
    End Class
End Namespace
