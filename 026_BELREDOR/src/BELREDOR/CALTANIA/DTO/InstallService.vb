' Picks a database provider and registers its initializer, and seeds the default groups,
' administrator account and company into a ServerDbContext. Initialize must run before the context
' is first used for the registered initializer to take effect. InstallDefaultData is reached from
' the create-if-missing initializer's Seed step, after the schema exists. Every seed step checks
' for its row before inserting, so repeated runs add nothing twice.
Namespace BELREDOR.CALTANIA.DTO
Public Class InstallService
    Public Sub Initialize(provider As ProviderEnum)
        Dim initializer As IDatabaseInitializer = Nothing
        Dim sqlCePath = String.Empty
        ' A provider value outside these two cases leaves initializer Nothing, so nothing is
        ' registered; only SqlCE supplies a path, and SqlServer receives the empty string.
        Select Case provider
            Case ProviderEnum.SqlCE
                sqlCePath = Config.GetSqlCePath()
                initializer = New SqlCeDataProvider()
            Case ProviderEnum.SqlServer
                initializer = New SqlServerDataProvider()
        End Select
        If initializer IsNot Nothing Then
            initializer.SetDatabaseInitializer(sqlCePath)
        End If
    End Sub

    Public Sub InstallDefaultData(context As ServerDbContext)
        ' Must run before any rows are inserted. A second run finds the constraints made, and SQLite
        ' has no ADD CONSTRAINT; the default rows below still go in then.
        Try
            ' Both statements share one Try: if the first throws, the second is not attempted, and
            ' the error is only logged.
            context.Database.ExecuteSqlCommand("ALTER TABLE om_user_master ADD CONSTRAINT uc_loginname UNIQUE(login_name)")
            context.Database.ExecuteSqlCommand("ALTER TABLE om_group_master ADD CONSTRAINT uc_groupname UNIQUE(name)")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Dim groupMaster As om_group_master
        Dim userMaster As om_user_master
        groupMaster = context.om_group_master.Where(Function(g) g.name = "Administration").FirstOrDefault()
        If groupMaster Is Nothing Then
            groupMaster = New om_group_master()
            groupMaster.name = "Administration"
            groupMaster.filter_type = String.Empty
            context.AddToom_group_master(groupMaster)
            ' Saved at once so each group has its group_id before the admin user below refers to
            ' it.
            context.SaveChanges()
        End If
        groupMaster = context.om_group_master.Where(Function(g) g.name = "Others").FirstOrDefault()
        If groupMaster Is Nothing Then
            groupMaster = New om_group_master()
            groupMaster.name = "Others"
            groupMaster.filter_type = String.Empty
            context.AddToom_group_master(groupMaster)
            context.SaveChanges()
        End If
        ' Re-read Administration because groupMaster now holds the Others row, and the admin user
        ' must get Administration's group_id.
        groupMaster = context.om_group_master.Where(Function(g) g.name = "Administration").FirstOrDefault()
        userMaster = context.om_user_master.Where(Function(u) u.login_name = "admin").FirstOrDefault()
        If userMaster Is Nothing Then
            userMaster = New om_user_master()
            userMaster.display_name = "Admin"
            userMaster.email = String.Empty
            userMaster.group_id = groupMaster.group_id
            userMaster.login_name = "admin"
            ' The column stores CryptoService.Md5AddSecret's result for "admin", not the literal
            ' text.
            userMaster.password = CryptoService.Md5AddSecret("admin")
            userMaster.gender = "M"
            userMaster.role = "A"
            userMaster.created_date = Now
            userMaster.active = True
            context.AddToom_user_master(userMaster)
            context.SaveChanges()
        End If
        ' The server's first company, which a first-time directory user joins (LSDb.GetFirstCompanyID).
        If Not context.om_company_master.Any() Then
            ' The check above looks for any company at all, not one named Default, so an existing
            ' company of any name suppresses this insert.
            context.AddToom_company_master(New om_company_master With {.company_name = "Default"})
            context.SaveChanges()
        End If
    End Sub
End Class
End Namespace
