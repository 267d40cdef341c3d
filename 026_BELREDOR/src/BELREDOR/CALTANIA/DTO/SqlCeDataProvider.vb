' Configures Entity Framework for a SQL Server Compact file. When the file is missing, it creates
' and seeds the database; otherwise it applies SqlManager's schema upgrades to the existing file.
' The choice is made once, when SetDatabaseInitializer is called, by checking the file on disk.
Imports System.Data.Entity
Imports BELREDOR.CALTANIA.DTO
Namespace BELREDOR.CALTANIA.DTO
Public Class SqlCeDataProvider
    Implements IDatabaseInitializer
    Public Sub SetDatabaseInitializer(sqlCePath As String) Implements IDatabaseInitializer.SetDatabaseInitializer
        ' Process-wide setting: contexts created by convention afterwards connect through SQL
        ' Server Compact.
        Database.DefaultConnectionFactory = New System.Data.Entity.Infrastructure.SqlCeConnectionFactory("System.Data.SqlServerCe.4.0")
        If Not System.IO.File.Exists(SqlCePath) Then
            Dim initialize = New AfterCreateDatabaseIfNotExists(Of ServerDbContext)()
            System.Data.Entity.Database.SetInitializer(Of ServerDbContext)(initialize)
            Return
        End If
        Dim initializer = New SQLServerCeCreateTablesIfNotExist(Of ServerDbContext)()
        System.Data.Entity.Database.SetInitializer(Of ServerDbContext)(initializer)
    End Sub
End Class
Public Class SQLServerCeCreateTablesIfNotExist(Of TContext As DbContext)
    Implements System.Data.Entity.IDatabaseInitializer(Of TContext)
    Public Sub InitializeDatabase(context As TContext) Implements System.Data.Entity.IDatabaseInitializer(Of TContext).InitializeDatabase
        SqlManager.ExecuteSqlChanges(context)
    End Sub
End Class
End Namespace
