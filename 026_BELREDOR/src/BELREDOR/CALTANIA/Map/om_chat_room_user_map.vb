' Maps chat room membership rows to om_chat_room_user, keyed on chat_room_user_id. user_key is
' limited to 50 characters and role to one character.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_chat_room_user_map
        Inherits EntityTypeConfiguration(Of om_chat_room_user)

        Public Sub New()
            MyBase.New()

            HasKey(Function(m) m.chat_room_user_id)

            [Property](Function(m) m.user_key).HasMaxLength(50)
            [Property](Function(m) m.role).HasMaxLength(1)

            ' Each membership row must belong to a room through chat_room_id. Deleting a room
            ' deletes its membership rows by cascade.
            HasRequired(Of om_chat_room)(Function(m) m.ChatRoom).
                WithMany(Function(m) m.ChatRoomUser).
                HasForeignKey(Function(m) m.chat_room_id).WillCascadeOnDelete(True)

            ToTable("om_chat_room_user")

        End Sub
    End Class
End Namespace
