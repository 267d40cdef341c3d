' Maps groups to om_group_master, keyed on group_id. The name is required and capped at 100
' characters, and filter_type holds at most two characters.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_group_master_map
        Inherits EntityTypeConfiguration(Of om_group_master)

        Public Sub New()
            MyBase.New()
            HasKey(Function(o) o.group_id)

            [Property](Function(o) o.name).HasMaxLength(100).IsRequired()
            [Property](Function(o) o.filter_type).HasMaxLength(2)
            ToTable("om_group_master")
        End Sub
    End Class
End Namespace
