' Tells Entity Framework how to store om_group_message in the om_group_message table, with
' group_message_id as the key. It follows the same pattern as the custom message mapping, with
' group_key in place of message_key.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_group_message_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_group_message)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(m) m.group_message_id)

            ' Properties
            Me.Property(Function(m) m.message_id) _
              .HasMaxLength(50)

            Me.Property(Function(m) m.group_key) _
                .HasMaxLength(50)

            ' Both message_id and group_key are limited to 50 characters, but the message body has
            ' no length limit.
            Me.Property(Function(m) m.message) _
                .IsMaxLength()

            ' Table & Column Mappings
            Me.ToTable("om_group_message")
        End Sub
    End Class
End Namespace
