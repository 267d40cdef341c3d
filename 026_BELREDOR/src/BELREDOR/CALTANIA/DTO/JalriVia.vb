Imports System.Data.Entity

Namespace BELREDOR.CALTANIA.DTO
    ''' <summary>
    ''' Entity Framework code-first context; DbContext fills in the DbSet properties when it is
    ''' constructed, and the mapping classes added in OnModelCreating shape the model behind them.
    ''' </summary>
    Public Class JalriVia
        Inherits DbContext

        ''' <summary>
        ''' The argument is passed on to DbContext, which takes either a full connection string or
        ''' the name of one in the configuration file.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Entity Framework runs this once per context type when it first builds the model, and
        ''' caches the model for later instances, so changes here take effect only in a fresh
        ''' process.
        ''' </summary>
        Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)

            ' Each mapping class configures how one entity maps to its table and columns.
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_client_settings_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_group_master_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_user_master_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_group_restriction_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_user_status_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_cluster_linkserver_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_share_user_map())
            modelBuilder.Configurations.Add(New BELREDOR.CALTANIA.om_cluster_user_map())

            ' Removing IncludeMetadataConvention stops Entity Framework from creating or checking
            ' the EdmMetadata table, so a database that lacks it can still be used.
            modelBuilder.Conventions.Remove(Of System.Data.Entity.Infrastructure.IncludeMetadataConvention)()
            MyBase.OnModelCreating(modelBuilder)
        End Sub

        Public Property om_client_settings() As DbSet(Of BELREDOR.CALTANIA.om_client_settings)
        Public Property om_group_master() As DbSet(Of BELREDOR.CALTANIA.om_group_master)
        Public Property om_user_master() As DbSet(Of BELREDOR.CALTANIA.om_user_master)
        Public Property om_user_status() As DbSet(Of BELREDOR.CALTANIA.om_user_status)
        Public Property om_group_restriction() As DbSet(Of BELREDOR.CALTANIA.om_group_restriction)
        Public Property om_cluster_linkserver() As DbSet(Of BELREDOR.CALTANIA.om_cluster_linkserver)
        Public Property om_share_user() As DbSet(Of BELREDOR.CALTANIA.om_share_user)
        Public Property om_cluster_user() As DbSet(Of BELREDOR.CALTANIA.om_cluster_user)

        ''' <summary>
        ''' The AddTo methods only mark an entity as Added in the change tracker, and nothing
        ''' reaches the database until SaveChanges is called on this context.
        ''' </summary>
        Public Sub AddToom_client_settings(ByVal om_client_setting As BELREDOR.CALTANIA.om_client_settings)
            Me.om_client_settings.Add(om_client_setting)
        End Sub

        Public Sub AddToom_group_master(om_group_master As BELREDOR.CALTANIA.om_group_master)
            Me.om_group_master.Add(om_group_master)
        End Sub

        Public Sub AddToom_user_master(om_user_master As BELREDOR.CALTANIA.om_user_master)
            Me.om_user_master.Add(om_user_master)
        End Sub

        Public Sub AddToom_group_restriction(om_group_restriction As BELREDOR.CALTANIA.om_group_restriction)
            Me.om_group_restriction.Add(om_group_restriction)
        End Sub

        Public Sub AddToom_user_status(om_user_status As BELREDOR.CALTANIA.om_user_status)
            Me.om_user_status.Add(om_user_status)
        End Sub

        Public Sub AddToom_cluster_linkserver(om_cluster_linkserver As BELREDOR.CALTANIA.om_cluster_linkserver)
            Me.om_cluster_linkserver.Add(om_cluster_linkserver)
        End Sub

        Public Sub AddToom_share_user(om_share_user As BELREDOR.CALTANIA.om_share_user)
            Me.om_share_user.Add(om_share_user)
        End Sub

        Public Sub AddToom_cluster_user(om_cluster_user As BELREDOR.CALTANIA.om_cluster_user)
            Me.om_cluster_user.Add(om_cluster_user)
        End Sub

        ''' <summary>
        ''' Sends the SQL text unchanged and without parameters, bypassing the change tracker, and
        ''' discards the affected-row count that Entity Framework returns.
        ''' </summary>
        Public Sub ExecuteSqlCommand(ByVal sql As String)
            Me.Database.ExecuteSqlCommand(sql)
        End Sub

    End Class
End Namespace
