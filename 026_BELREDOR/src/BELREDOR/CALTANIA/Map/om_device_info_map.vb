' Maps the om_device_info entity to the om_device_info table for Entity Framework. device_info_id
' is the key, and device_id, access_key and old_accesskey are limited to 100 characters each.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_device_info_map
        Inherits EntityTypeConfiguration(Of Model.om_device_info)


        Public Sub New()

            'primary key
            Me.HasKey(Function(m) m.device_info_id)

            'properties

            Me.Property(Function(m) m.device_id).HasMaxLength(100)
            Me.Property(Function(m) m.access_key).HasMaxLength(100)
            ' device_info has no length limit and uses the provider's maximum-length column type.
            Me.Property(Function(m) m.device_info).IsMaxLength
            Me.Property(Function(m) m.old_accesskey).HasMaxLength(100)

            Me.ToTable("om_device_info")
        End Sub


    End Class
End Namespace
