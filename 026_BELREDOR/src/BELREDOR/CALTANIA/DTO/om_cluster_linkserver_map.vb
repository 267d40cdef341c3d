' Entity Framework mapping for om_cluster_linkserver, keyed on cluster_linkserver_id, that marks
' which columns must be non-null, sets their length limits and then names the table.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO
Public Class om_cluster_linkserver_map
    Inherits EntityTypeConfiguration(Of om_cluster_linkserver)

    Public Sub New()
        'primary key
        HasKey(Function(o) o.cluster_linkserver_id)
        Me.Property(Function(o) o.linkserver_ip).IsRequired.HasMaxLength(100)
        Me.Property(Function(o) o.unique_identification_name).IsRequired.HasMaxLength(100)
        Me.Property(Function(o) o.unique_id).IsRequired()
        Me.Property(Function(o) o.user_type).HasMaxLength(1)
        ' IsMaxLength lets status_message hold text of unbounded length, unlike the fixed caps
        ' above.
        Me.Property(Function(o) o.status_message).IsMaxLength()

        '# begin to create each Table
        ToTable("om_cluster_linkserver")

    End Sub
End Class
End Namespace
