' Maps favorites to om_user_favorite, keyed on favorite_id. Both user_id and favorite_user_id are
' required, and this class sets up no relationship to the user table.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_user_favorite_map
        Inherits EntityTypeConfiguration(Of om_user_favorite)

        Public Sub New()
            MyBase.New()
            HasKey(Function(o) o.favorite_id)

            [Property](Function(o) o.user_id).IsRequired()
            [Property](Function(o) o.favorite_user_id).IsRequired()
            ToTable("om_user_favorite")
        End Sub
    End Class
End Namespace
