' Maps push notification registrations to om_push_notification, keyed on push_notification_id. The
' register key and the voice register key each take up to 200 characters, and the operating system
' up to 50.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_push_notification_map
        Inherits EntityTypeConfiguration(Of om_push_notification)

        Public Sub New()
            MyBase.New()
            HasKey(Function(p) p.push_notification_id)

            [Property](Function(p) p.user_id).IsRequired()
            [Property](Function(p) p.register_key).HasMaxLength(200)
            [Property](Function(p) p.voice_register_key).HasMaxLength(200)
            [Property](Function(p) p.operating_system).HasMaxLength(50)

            ' Every row belongs to a user through user_id, and the user lists these rows as
            ' PushNotifications. Deleting the user deletes the rows.
            HasRequired(Of om_user_master)(Function(p) p.User) _
                .WithMany(Function(p) p.PushNotifications) _
                .HasForeignKey(Function(p) p.user_id) _
                .WillCascadeOnDelete(True)
            ToTable("om_push_notification")
        End Sub
    End Class
End Namespace
