Namespace BELREDOR.CALTANIA.Map
''' <summary>
''' Entity Framework mapping for om_drive_shared_users, keyed by drive_user_id; each row needs a
''' DriveFiles parent through file_id and is removed when that file row is deleted.
''' </summary>
Public Class om_drive_shared_users_map
	Inherits System.Data.Entity.ModelConfiguration.EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_drive_shared_users)

	Public Sub New()

		'primary key
		Me.HasKey(Function(d) d.drive_user_id)

		Me.Property(Function(d) d.file_id).
		 IsRequired()

		Me.Property(Function(d) d.user_id).
		 IsRequired()

		' Role holds at most one character.
		Me.Property(Function(d) d.role).
		 HasMaxLength(1)

		' Unlike the one-character role, department allows up to 100 characters.
		Me.Property(Function(d) d.department).
		 HasMaxLength(100)

		'Relation

		Me.HasRequired(Function(d) d.DriveFiles).
			WithMany(Function(d) d.DriveSharedUsers).
			HasForeignKey(Function(d) d.file_id).
			WillCascadeOnDelete(True)


		'table mapping
		Me.ToTable("om_drive_shared_users")
	End Sub
End Class
End Namespace
