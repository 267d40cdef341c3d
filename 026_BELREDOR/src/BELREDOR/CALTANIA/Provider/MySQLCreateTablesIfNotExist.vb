Imports System.Data.Entity.Infrastructure
Imports System.ComponentModel.DataAnnotations
Imports System.Transactions
Imports System.Data.Entity


Namespace BELREDOR.CALTANIA.Provider
    Public Class MySQLCreateTablesIfNotExist(Of TContext As DbContext) : Implements IDatabaseInitializer(Of TContext)

        Public Sub New()

        End Sub

        Sub InitializeDatabase(context As TContext) Implements IDatabaseInitializer(Of TContext).InitializeDatabase
            Dim dbExists As Boolean
            ' Exists is checked with any ambient transaction suppressed, so the check runs outside
            ' whatever transaction the caller holds.
            Using scope As New TransactionScope(TransactionScopeOption.Suppress)
                dbExists = context.Database.Exists
            End Using
            If (dbExists) Then
                Try
                    Dim FirstTableCreation As Boolean = False
                    Dim tableCount As Integer = 0
                    ' First run means the database has no tables at all; if even one table exists,
                    ' the creation script is skipped.
                    tableCount = context.Database.SqlQuery(Of String)("SHOW TABLES").Count()
                    FirstTableCreation = (tableCount = 0)

                    If (FirstTableCreation) Then
                        Dim dbCreationScript = CType(context, IObjectContextAdapter).ObjectContext.CreateDatabaseScript()
                        context.Database.ExecuteSqlCommand(dbCreationScript)
                        context.SaveChanges()
                        'Extra create so start user id at 2001
                        'If FAILS it most likely does mean rows already exist - this is a go ahead and run just to be safe
                        Try
                            ' This has its own Try so a failure here is logged and the version
                            ' changes and default data still run.
                            context.Database.ExecuteSqlCommand("ALTER TABLE om_user_master AUTO_INCREMENT = 2001")
                            context.SaveChanges()
                        Catch ex As Exception
                            DebugLog.Write(ex)
                        End Try

                    End If
                    'Run changes for each version then add default data
                    Dim obj As New MySQLManager
                    obj.ExecuteSqlChanges(context)

                    Dim srvc As New InstallService
                    ' TryCast passes Nothing when the context is not ServerDbContext.
                    srvc.InstallDefaultData(TryCast(context, BELREDOR.CALTANIA.Entity.ServerDbContext))
                Catch ex As Exception
                    DebugLog.Write(ex)
                End Try

            Else
                ' Only a missing database stops startup; other errors are logged.
                Throw New ApplicationException("Sql Server Database does not exist")
            End If
        End Sub

    End Class
End Namespace
