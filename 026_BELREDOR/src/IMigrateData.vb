''' <summary>
''' One database engine's side of MigrateCommon.MigrateData (written from MigrateMySQLData and
''' MigrateSQLServerData).
''' </summary>
Public Interface IMigrateData
    Function CheckTablesExists(dbname As String) As Boolean
    Sub CreateTables()
    Function GetAllTables(dbname As String) As String()
    Function GetAllRecords(tablename As String) As DataTable
    Sub InsertRecords(tablename As String, dt As DataTable)
End Interface
