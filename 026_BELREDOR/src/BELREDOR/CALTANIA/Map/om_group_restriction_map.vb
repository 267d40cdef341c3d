' Configures how Entity Framework maps om_group_restriction to the om_group_restriction table,
' with restriction_id as key and length caps on temp_id and type.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map

    Public Class om_group_restriction_map
        Inherits EntityTypeConfiguration(Of om_group_restriction)

        Public Sub New()
            Me.HasKey(Function(o) o.restriction_id)

            Me.Property(Function(o) o.temp_id).HasMaxLength(100)
            Me.Property(Function(o) o.type).HasMaxLength(1)

            Me.ToTable("om_group_restriction")
        End Sub

    End Class

End Namespace
