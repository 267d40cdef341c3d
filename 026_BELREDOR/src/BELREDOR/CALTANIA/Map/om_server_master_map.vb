' Maps servers to om_server_master, keyed on server_id. server_ip is required and takes up to 50
' characters.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_server_master_map
        Inherits EntityTypeConfiguration(Of om_server_master)

        Public Sub New()
            MyBase.New()
            HasKey(Function(n) n.server_id)

            [Property](Function(n) n.server_ip).HasMaxLength(50).IsRequired()
            ToTable("om_server_master")
        End Sub
    End Class
End Namespace
