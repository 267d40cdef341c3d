Imports System.Data.Entity

Namespace BELREDOR.CALTANIA.DTO
Public Class AfterCreateDatabaseIfNotExists(Of TContext As DbContext)
    Inherits CreateDatabaseIfNotExists(Of JalriVia)

    ''' <summary>
    ''' Runs only when this initializer has just created the database, so the default data is seeded
    ''' once.
    ''' </summary>
    Protected Overrides Sub Seed(context As JalriVia)
        Call (New InstallService()).InstallDefaultData(context)
    End Sub
End Class
End Namespace
