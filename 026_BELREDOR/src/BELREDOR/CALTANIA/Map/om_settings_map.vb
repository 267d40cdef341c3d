' Maps settings to om_settings, keyed on setting_id. Short settings use type and value, at 2 and
' 500 characters. big_type allows 100 characters, and big_value has no length limit.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_settings_map
        Inherits EntityTypeConfiguration(Of om_settings)

        Public Sub New()
            MyBase.New()

            HasKey(Function(s) s.setting_id)

            [Property](Function(s) s.type).HasMaxLength(2)
            [Property](Function(s) s.value).HasMaxLength(500)
            [Property](Function(s) s.big_type).HasMaxLength(100)
            [Property](Function(s) s.big_value).IsMaxLength()

            ToTable("om_settings")
        End Sub
    End Class
End Namespace
