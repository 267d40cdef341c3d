' Maps om_group_message_user to its own table and requires each row to point at one
' om_group_message through group_message_id. Those rows fill GroupMessageUser. Deleting the group
' message removes them by cascade.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.Map
    Public Class om_group_message_user_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_group_message_user)
        Public Sub New()

            ' Primary Key
            Me.HasKey(Function(m) m.group_message_user_id)

            ' Relationships
            Me.HasRequired(Function(m) m.GroupMessage).WithMany(Function(t) t.GroupMessageUser).HasForeignKey(Function(d) d.group_message_id).WillCascadeOnDelete(True)

            ' Table & Column Mappings
            Me.ToTable("om_group_message_user")
        End Sub
    End Class
End Namespace
