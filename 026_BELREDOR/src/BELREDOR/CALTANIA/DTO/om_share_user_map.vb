' Entity Framework mapping for om_share_user, keyed on share_user_id, that requires
' cluster_linkserver_id, user_id and group_id; this mapping declares no relationships between
' tables.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO
Public Class om_share_user_map
    Inherits EntityTypeConfiguration(Of om_share_user)

    Public Sub New()
        'primary key
        HasKey(Function(o) o.share_user_id)
        Me.Property(Function(o) o.cluster_linkserver_id).IsRequired()
        Me.Property(Function(o) o.user_id).IsRequired()
        Me.Property(Function(o) o.group_id).IsRequired()

        '# begin to create each Table
        ToTable("om_share_user")

    End Sub
End Class
End Namespace
