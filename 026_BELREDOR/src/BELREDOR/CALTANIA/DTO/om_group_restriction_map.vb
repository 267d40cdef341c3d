' Entity Framework mapping for om_group_restriction, keyed on restriction_id, that caps temp_id at
' 100 characters and names the table.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO
Public Class om_group_restriction_map
    Inherits EntityTypeConfiguration(Of om_group_restriction)

    Public Sub New()
        'primary key
        HasKey(Function(o) o.restriction_id)
        Me.Property(Function(o) o.temp_id).HasMaxLength(100)

        '# begin to create each Table
        ToTable("om_group_restriction")

    End Sub
End Class
End Namespace
