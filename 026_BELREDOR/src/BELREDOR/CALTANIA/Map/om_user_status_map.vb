' Maps user status rows to om_user_status, keyed on user_status_id. user_id is required, status
' takes up to 25 characters and device_id up to 100.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_user_status_map
        Inherits EntityTypeConfiguration(Of om_user_status)

        Public Sub New()
            MyBase.New()
            HasKey(Function(o) o.user_status_id)

            [Property](Function(o) o.user_id).IsRequired()
            [Property](Function(o) o.status).HasMaxLength(25)
            [Property](Function(m) m.device_id).HasMaxLength(100)
            ToTable("om_user_status")
        End Sub
    End Class
End Namespace
