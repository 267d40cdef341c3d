' Written from its caller (RSDatabase.Init) and the queries in RSDatabase.vb, RSUser.vb and AddRemoteServer.vb.
Namespace SQLite

    Public Class SQLiteManager
        Inherits SqlManager

        Public Overrides Function GetSqlChanges() As List(Of NewSqlChanges)
            Return New List(Of NewSqlChanges) From {
                New NewSqlChanges With {.SqlType = SQLType.CreateTable, .TableName = "om_remoteserver", .Version = 1,
                    .Sql = "CREATE TABLE om_remoteserver (remoteserver_id INTEGER PRIMARY KEY AUTOINCREMENT, server_ip TEXT NOT NULL DEFAULT '', " &
                           "identification_name TEXT NOT NULL DEFAULT '', access_key TEXT NOT NULL DEFAULT '', is_owner BIT NOT NULL DEFAULT 0, " &
                           "is_new BIT NOT NULL DEFAULT 0, error_message TEXT NOT NULL DEFAULT '')"},
                New NewSqlChanges With {.SqlType = SQLType.CreateTable, .TableName = "om_remoteserver_settings", .Version = 1,
                    .Sql = "CREATE TABLE om_remoteserver_settings (type TEXT PRIMARY KEY, value TEXT NOT NULL DEFAULT '')"},
                New NewSqlChanges With {.SqlType = SQLType.CreateTable, .TableName = "om_remoteserver_user", .Version = 1,
                    .Sql = "CREATE TABLE om_remoteserver_user (remoteserver_id INTEGER NOT NULL, om_user_id INTEGER NOT NULL, " &
                           "access_key TEXT NOT NULL DEFAULT '', is_active BIT NOT NULL DEFAULT 1, status INTEGER NOT NULL DEFAULT 0, " &
                           "error_message TEXT NOT NULL DEFAULT '', PRIMARY KEY (remoteserver_id, om_user_id))"}}
        End Function

        Protected Friend Overrides Function CheckTable(db As RSDatabase, tableName As String) As Boolean
            Return Count(db, "SELECT count(*) FROM sqlite_master WHERE type='table' AND name=@p0", tableName) > 0
        End Function

        Protected Friend Overrides Function CheckColumn(db As RSDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean
            Return Count(db, "SELECT count(*) FROM pragma_table_info(@p0) WHERE name=@p1", tableName, columnName) > 0
        End Function

        Protected Friend Overrides Function CheckIndex(db As RSDatabase, tableName As String, indexName As String) As Boolean
            Return Count(db, "SELECT count(*) FROM sqlite_master WHERE type='index' AND tbl_name=@p0 AND name=@p1", tableName, indexName) > 0
        End Function

        Private Shared Function Count(db As RSDatabase, sql As String, ParamArray values() As Object) As Long
            Return CLng(RSUser.Query(db, sql, values).Rows(0)(0))
        End Function
    End Class

End Namespace
