' Tells Entity Framework how to store om_custom_message in the om_custom_message table.
' custom_message_id is the key, and message_id and message_key are limited to 50 characters.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_custom_message_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_custom_message)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(m) m.custom_message_id)

            ' Properties
            Me.Property(Function(m) m.message_id) _
              .HasMaxLength(50)

            Me.Property(Function(m) m.message_key) _
                .HasMaxLength(50)

            ' Unlike the two key-like strings above, the message body gets no fixed length limit,
            ' so long texts are not cut off by the column width.
            Me.Property(Function(m) m.message) _
                .IsMaxLength()

            ' Table & Column Mappings
            Me.ToTable("om_custom_message")
        End Sub
    End Class
End Namespace
