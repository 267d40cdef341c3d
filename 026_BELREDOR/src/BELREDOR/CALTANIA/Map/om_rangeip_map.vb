' Configures om_rangeip with rangeip_id as the key. ipaddress must be present and is at most 100
' characters, and is_single must also be present.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_rangeip_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_rangeip)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(n) n.rangeip_id)

            ' Properties
            Me.Property(Function(n) n.ipaddress) _
                .HasMaxLength(100) _
                .IsRequired

            ' No ToTable call is made here, so the table name comes from Entity Framework's naming
            ' conventions instead of an explicit name.
            Me.Property(Function(n) n.is_single) _
                .IsRequired
        End Sub
    End Class
End Namespace
