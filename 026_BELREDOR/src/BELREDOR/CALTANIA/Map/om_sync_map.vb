' Maps om_sync to the om_sync table with sync_id as the key. server_id and app_code are marked
' required.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_sync_map
        Inherits EntityTypeConfiguration(Of om_sync)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(s) s.sync_id)

            ' Properties
            Me.Property(Function(s) s.server_id) _
              .IsRequired()

            ' app_code may hold at most two characters. action, configured next, is limited to one
            ' character but is not marked required.
            Me.Property(Function(s) s.app_code) _
                .HasMaxLength(2) _
                            .IsRequired()

            Me.Property(Function(s) s.action) _
                .HasMaxLength(1)

            ' Table & Column Mappings
            Me.ToTable("om_sync")
        End Sub
    End Class
End Namespace
