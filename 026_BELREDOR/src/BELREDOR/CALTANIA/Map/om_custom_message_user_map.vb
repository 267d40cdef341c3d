' Maps om_custom_message_user rows to the om_custom_message_user table and links each row to
' exactly one om_custom_message through custom_message_id. Those rows make up the message's
' CustomMessageUser collection. Deleting the message cascades to them.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_custom_message_user_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_custom_message_user)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(m) m.custom_message_user_id)

            ' Relationships
            Me.HasRequired(Function(m) m.CustomMessage).WithMany(Function(t) t.CustomMessageUser).HasForeignKey(Function(d) d.custom_message_id).WillCascadeOnDelete(True)

            ' Table & Column Mappings
            Me.ToTable("om_custom_message_user")
        End Sub
    End Class
End Namespace
