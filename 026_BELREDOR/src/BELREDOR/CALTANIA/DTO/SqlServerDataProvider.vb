Imports System.Data.Entity
Imports BELREDOR.CALTANIA.DTO
Namespace BELREDOR.CALTANIA.DTO
Public Class SqlServerDataProvider
    Implements IDatabaseInitializer
    ''' <summary>
    ''' sqlCePath is ignored here. Only the tables named below are handed to CreateTablesIfNotExist.
    ''' </summary>
    Public Sub SetDatabaseInitializer(sqlCePath As String) Implements IDatabaseInitializer.SetDatabaseInitializer
        ' Sets Entity Framework's process-wide default connection factory, so contexts that rely
        ' on convention connect through SQL Server.
        Database.DefaultConnectionFactory = New System.Data.Entity.Infrastructure.SqlConnectionFactory()
        Dim tableNames = {"om_client_settings", "om_group_master", "om_user_master",
                                       "om_user_status", "om_group_restriction", "om_cluster_linkserver", "om_share_user"}
        Dim initializer = New CreateTablesIfNotExist(Of ServerDbContext)(tableNames)
        ' Registers the initializer for ServerDbContext only. Entity Framework runs it the first
        ' time that context initializes its database in the app domain, so this call must come
        ' before that.
        System.Data.Entity.Database.SetInitializer(Of ServerDbContext)(initializer)

    End Sub
End Class

End Namespace
