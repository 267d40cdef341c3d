' Maps the API key entity to the om_api_key table, keyed on api_key_id. The table name differs
' from the entity's. Text columns are capped at 100 characters, except template, which has no
' length limit.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_api_map
        Inherits EntityTypeConfiguration(Of om_api)

        Public Sub New()
            MyBase.New()

            HasKey(Function(m) m.api_key_id)

            [Property](Function(m) m.name).HasMaxLength(100)
            [Property](Function(m) m.permissions).HasMaxLength(100)
            [Property](Function(m) m.comments).HasMaxLength(100)
            [Property](Function(m) m.api_key).HasMaxLength(100)

            [Property](Function(m) m.template).IsMaxLength()

            ToTable("om_api_key")

        End Sub

    End Class
End Namespace
