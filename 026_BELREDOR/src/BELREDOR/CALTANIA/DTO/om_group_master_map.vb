' Entity Framework mapping for om_group_master: group_id is the key, name is required up to 100
' characters, and filter_type holds at most two.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO
Public Class om_group_master_map
    Inherits EntityTypeConfiguration(Of om_group_master)

    Public Sub New()

        HasKey(Function(o) o.group_id)

        Me.Property(Function(o) o.name).IsRequired.HasMaxLength(100)

        Me.Property(Function(o) o.filter_type).HasMaxLength(2)

        '# begin to create each Table
        ToTable("om_group_master")

    End Sub
End Class
End Namespace
