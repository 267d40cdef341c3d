' Maps plugins to om_plugins, keyed on plugin_id. The title is required and limited to 200
' characters, while physical_path has no length limit.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_plugins_map
        Inherits EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_plugins)

        Public Sub New()
            MyBase.New()

            HasKey(Function(n) n.plugin_id)

            [Property](Function(n) n.title).HasMaxLength(200).IsRequired()
            [Property](Function(n) n.physical_path).IsMaxLength()
            ToTable("om_plugins")
        End Sub
    End Class
End Namespace
