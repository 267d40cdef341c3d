' Maps om_custom_group for Entity Framework with custom_group_id as the key and custom_group_name
' limited to 100 characters, stored in table om_custom_group.
Namespace BELREDOR.CALTANIA.Map
Public Class om_custom_group_map
	Inherits System.Data.Entity.ModelConfiguration.EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_custom_group)

	Public Sub New()

		'primary key
		Me.HasKey(Function(g) g.custom_group_id)

		Me.Property(Function(g) g.custom_group_name).
		 HasMaxLength(100)

		'table mapping
		Me.ToTable("om_custom_group")
	End Sub
End Class
End Namespace
