' Maps custom groups and their members to the om_custom_group_new and om_custom_group_user_new
' tables. It sets keys and name lengths, and requires each member row to link to its group.
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.Model
namespace OMDB.Map
Public Class om_custom_group_map
    Inherits EntityTypeConfiguration(Of om_custom_group_new)

    Public Sub New()

        HasKey(Function(g) g.custom_group_id)


        Me.Property(Function(g) g.custom_group_name).HasMaxLength(100)

        ToTable("om_custom_group_new")
    End Sub
End Class

Public Class om_custom_group_user_map
    Inherits EntityTypeConfiguration(Of om_custom_group_user_new)

    Public Sub New()

        HasKey(Function(g) g.custom_group_user_id)

        Me.Property(Function(g) g.custom_group_id).IsRequired()

        Me.Property(Function(g) g.group_name).HasMaxLength(100)
        Me.Property(Function(g) g.chatroom_key).HasMaxLength(100)

        ' Each member is listed in its group's CustomGroupUsers collection, and deleting a custom
        ' group also deletes its member rows.
        HasRequired(Function(g) g.CustomGroup).WithMany(Function(g) g.CustomGroupUsers).HasForeignKey(Function(g) g.custom_group_id).WillCascadeOnDelete(True)

        ToTable("om_custom_group_user_new")
    End Sub
End Class
End Namespace
