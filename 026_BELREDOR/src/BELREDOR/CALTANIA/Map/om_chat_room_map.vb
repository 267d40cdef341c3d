' Maps chat rooms to om_chat_room, with chat_room_id as the key. The room name, room key and photo
' key are limited to 100 characters. The pinned message is stored without a length limit.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    ''' <summary>
    ''' Map the chat room model with entity framework model builder
    ''' </summary>
    Public Class om_chat_room_map
        Inherits EntityTypeConfiguration(Of om_chat_room)

        Public Sub New()
            MyBase.New()

            HasKey(Function(m) m.chat_room_id)

            [Property](Function(m) m.room_name).HasMaxLength(100)
            [Property](Function(m) m.room_key).HasMaxLength(100)
            [Property](Function(m) m.photo_key).HasMaxLength(100)

            [Property](Function(g) g.pin_message).IsMaxLength()

            ToTable("om_chat_room")

        End Sub

    End Class
End Namespace
