' Entity Framework mapping for om_client_settings: client_setting_id is the key, and the entity is
' bound to the om_client_settings table.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO
Public Class om_client_settings_map
    Inherits EntityTypeConfiguration(Of om_client_settings)

    Public Sub New()
        'primary key
        HasKey(Function(o) o.client_setting_id)

        ' A voice_server_ip longer than 50 characters fails validation when changes are saved.
        Me.Property(Function(o) o.voice_server_ip).HasMaxLength(50)

        '# begin to create each Table
        ToTable("om_client_settings")

    End Sub
End Class
End Namespace
