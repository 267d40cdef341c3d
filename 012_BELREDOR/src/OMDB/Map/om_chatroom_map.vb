' Configures the two chatroom entities. om_chatroom gets its key, text length limits and an
' optional notification flag. om_chatroom_user must have a chatroom, a server user and a role.
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.Model
namespace OMDB.Map
Public Class om_chatroom_map
    Inherits EntityTypeConfiguration(Of om_chatroom)

    Public Sub New()

        HasKey(Function(g) g.chatroom_id)
        Me.Property(Function(g) g.chatroom_name).HasMaxLength(50)
        Me.Property(Function(g) g.chatroom_key).HasMaxLength(50)
        Me.Property(Function(g) g.chatroom_new_name).HasMaxLength(100)
        Me.Property(Function(g) g.chatroom_new_key).HasMaxLength(100)
        Me.Property(Function(g) g.photo_key).HasMaxLength(100)
        Me.Property(Function(g) g.chatroom_Notification).IsOptional()
        Me.Property(Function(g) g.last_message_id).HasMaxLength(50)
        ' pin_message and draft_message have no length cap.
        Me.Property(Function(g) g.pin_message).IsMaxLength()
        Me.Property(Function(g) g.draft_message).IsMaxLength()
        ToTable("om_chatroom")


    End Sub
End Class

Public Class om_chatroom_user_map
    Inherits EntityTypeConfiguration(Of om_chatroom_user)

    Public Sub New()

        HasKey(Function(g) g.chatroom_user_id)

        Me.Property(Function(g) g.chatroom_id).IsRequired()

        Me.Property(Function(g) g.server_user_id).IsRequired()

        Me.Property(Function(g) g.role).IsRequired()
        Me.Property(Function(g) g.user_display_name).HasMaxLength(50)
        ' Each chatroom user belongs to exactly one chatroom through chatroom_id and appears in
        ' that chatroom's chatroomusers collection. Cascade delete is on, so deleting a chatroom
        ' also deletes its user rows.
        HasRequired(Function(g) g.chatroom).WithMany(Function(g) g.chatroomusers).HasForeignKey(Function(g) g.chatroom_id).WillCascadeOnDelete(True)
        ToTable("om_chatroom_user")
    End Sub
End Class
End Namespace
