' Entity Framework initializer that refuses to create a missing database: it throws when none
' exists, and otherwise runs SQLiteManager.ExecuteSqlChanges on the context before
' InstallService.InstallDefaultData.
Imports System.Data.Entity
Imports System.Transactions

Namespace BELREDOR.CALTANIA.Provider
    Public Class SQLiteCreateTablesIfNotExist(Of TContext As DbContext)
        Implements IDatabaseInitializer(Of TContext)

        Public Sub InitializeDatabase(context As TContext) Implements System.Data.Entity.IDatabaseInitializer(Of TContext).InitializeDatabase
            Dim exists As Boolean

            ' Suppress runs the existence check outside any ambient transaction of the caller.
            Using x = New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
                exists = context.Database.Exists()
            End Using

            If False = exists Then
                Throw New ApplicationException("Sql Server Database does not exist")
            Else
                Dim SqliteManager As New SQLiteManager
                SqliteManager.ExecuteSqlChanges(context)

                Dim InstallService As New InstallService
                ' TryCast hands Nothing to InstallDefaultData when the context is not a
                ' ServerDbContext.
                InstallService.InstallDefaultData(TryCast(context, Entity.ServerDbContext))

            End If
        End Sub
    End Class
End Namespace
