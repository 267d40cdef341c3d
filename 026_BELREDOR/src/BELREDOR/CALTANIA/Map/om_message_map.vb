' Tells Entity Framework how to store om_message in the om_message table. The key is
' message_log_id, not message_id, so one message_id value may appear on several rows.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_message_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_message)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(m) m.message_log_id)

            ' Properties
            Me.Property(Function(m) m.message_id) _
              .HasMaxLength(50)

            Me.Property(Function(m) m.message) _
                .IsMaxLength()

            ' file_status is limited to 20 characters, message_id to 50, and the message body is
            ' unbounded.
            Me.Property(Function(m) m.file_status) _
                            .HasMaxLength(20)


            ' Table & Column Mappings
            Me.ToTable("om_message")
        End Sub
    End Class
End Namespace
