' Entity Framework initializer that creates the ServerDbContext database when it is missing, then
' seeds it through InstallService.InstallDefaultData.
Imports System.Data.Entity

Namespace BELREDOR.CALTANIA.DTO
Public Class AfterCreateDatabaseIfNotExists(Of TContext As DbContext)
    Inherits CreateDatabaseIfNotExists(Of ServerDbContext)

    Protected Overrides Sub Seed(context As ServerDbContext)
        Call (New InstallService()).InstallDefaultData(context)
    End Sub
End Class
End Namespace
