' Entity Framework mapping for om_cluster_user keyed on cluster_user_id: linkserver_id, user_id,
' name and login_name are required, and every string column listed here gets a length cap.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO
Public Class om_cluster_user_map
    Inherits EntityTypeConfiguration(Of om_cluster_user)

    Public Sub New()
        'primary key
        HasKey(Function(o) o.cluster_user_id)
        ' If these ids are non-nullable value types, Entity Framework already treats them as
        ' required, so IsRequired changes nothing for them.
        Me.Property(Function(o) o.linkserver_id).IsRequired()
        Me.Property(Function(o) o.user_id).IsRequired()
        Me.Property(Function(o) o.name).IsRequired.HasMaxLength(50)
        Me.Property(Function(o) o.display_name).HasMaxLength(50)
        Me.Property(Function(o) o.login_name).IsRequired.HasMaxLength(100)
        Me.Property(Function(o) o.password).HasMaxLength(100)
        Me.Property(Function(o) o.gender).HasMaxLength(1)
        Me.Property(Function(o) o.mobile_phone).HasMaxLength(20)
        Me.Property(Function(o) o.email).HasMaxLength(200)
        Me.Property(Function(o) o.error_message).HasMaxLength(500)

        '# begin to create each Table
        ToTable("om_cluster_user")

    End Sub
End Class
End Namespace
