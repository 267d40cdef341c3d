' Configures the Entity Framework mapping of om_user_master onto the om_user_master table. user_id
' is the key, and login_name and display_name are required. Most string columns get fixed length
' caps, and notes and custom_departments are left uncapped.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map

    Public Class om_user_master_map
        Inherits EntityTypeConfiguration(Of om_user_master)

        Public Sub New()
            ' user_id is the sole Long key with no generation option set here, so EF's convention
            ' of treating a lone integer key as database-generated applies.
            Me.HasKey(Function(o) o.user_id)

            Me.Property(Function(o) o.user_key).HasMaxLength(50)
            ' IsRequired makes login_name and display_name non-nullable columns, and saving a user
            ' with either left Nothing fails EF validation.
            Me.Property(Function(o) o.login_name).HasMaxLength(100).IsRequired()
            Me.Property(Function(o) o.display_name).HasMaxLength(50).IsRequired()
            Me.Property(Function(o) o.password).HasMaxLength(100)
            Me.Property(Function(o) o.role).HasMaxLength(1)
            Me.Property(Function(o) o.local_time_zone).HasMaxLength(30)
            Me.Property(Function(o) o.business_phone).HasMaxLength(20)
            Me.Property(Function(o) o.mobile_phone).HasMaxLength(20)
            Me.Property(Function(o) o.fax).HasMaxLength(20)
            Me.Property(Function(o) o.gender).HasMaxLength(1)
            ' IsMaxLength maps notes, and custom_departments below, to the provider's maximum-size
            ' string type, such as nvarchar(max) on SQL Server, instead of a capped length.
            Me.Property(Function(o) o.notes).IsMaxLength()
            Me.Property(Function(o) o.ml).HasMaxLength(8)
            Me.Property(Function(o) o.email).HasMaxLength(200)
            Me.Property(Function(o) o.photo).HasMaxLength(100)
            Me.Property(Function(o) o.personal_message).HasMaxLength(150)
            Me.Property(Function(o) o.status).HasMaxLength(50)
            Me.Property(Function(o) o.resource).HasMaxLength(20)
            Me.Property(Function(o) o.system_user_name).HasMaxLength(50)
            Me.Property(Function(o) o.host_name).HasMaxLength(50)
            Me.Property(Function(o) o.host_ip).HasMaxLength(20)
            Me.Property(Function(o) o.client_key).HasMaxLength(200)
            Me.Property(Function(o) o.register_key).HasMaxLength(500)
            Me.Property(Function(o) o.operating_system).HasMaxLength(50)
            Me.Property(Function(o) o.host_ip6).HasMaxLength(100)
            Me.Property(Function(o) o.password_code).HasMaxLength(20)
            Me.Property(Function(o) o.custom_departments).IsMaxLength()
            Me.Property(Function(o) o.ad_domain_name).HasMaxLength(200)

            ' The table name is set explicitly so it does not depend on EF's naming conventions
            ' for the class.
            Me.ToTable("om_user_master")
        End Sub

    End Class

End Namespace
