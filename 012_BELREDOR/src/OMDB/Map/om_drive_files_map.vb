' Maps om_drive_files to the om_drive_files table with file_id as the key. Each text column gets a
' length cap, from one character for role up to 600 for file_path.
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.OMDB.Model
namespace OMDB.Map
Public Class om_drive_files_map
    Inherits EntityTypeConfiguration(Of om_drive_files)

    Public Sub New()
        HasKey(Function(d) d.file_id)
        Me.Property(Function(d) d.room_key).HasMaxLength(100)
        Me.Property(Function(d) d.file_key).HasMaxLength(100)
        Me.Property(Function(d) d.file_name).HasMaxLength(200)
        Me.Property(Function(d) d.file_path).HasMaxLength(600)
        Me.Property(Function(d) d.version_key).HasMaxLength(100)
        Me.Property(Function(d) d.role).HasMaxLength(1)
        Me.Property(Function(d) d.created_by_name).HasMaxLength(100)
        ToTable("om_drive_files")
    End Sub
End Class
End Namespace
