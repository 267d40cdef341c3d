' Maps offline messages to om_offline_message, keyed on offline_message_id. The message body has
' no length limit, and client_key is capped at 20 characters.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_offline_message_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_offline_message)

        Public Sub New()
            MyBase.New()

            HasKey(Function(m) m.offline_message_id)

            [Property](Function(m) m.message).IsMaxLength()
            [Property](Function(m) m.client_key).HasMaxLength(20)

            ToTable("om_offline_message")

        End Sub

    End Class
End Namespace
