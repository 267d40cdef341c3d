' Maps drive file records to om_drive_files, with file_id as the key. Column widths are 100
' characters for the keys, 200 for the file name, 500 for the subfolder and 600 for the full path.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_drive_files_map
        Inherits EntityTypeConfiguration(Of om_drive_files)

        Public Sub New()
            MyBase.New()
            HasKey(Function(p) p.file_id)

            [Property](Function(p) p.room_key).HasMaxLength(100)
            [Property](Function(p) p.file_key).HasMaxLength(100)
            [Property](Function(p) p.file_name).HasMaxLength(200)
            [Property](Function(p) p.file_path).HasMaxLength(600)
            [Property](Function(p) p.sub_folder).HasMaxLength(500)

            ' versions has no length limit, while the single version_key stays at 100 characters.
            [Property](Function(p) p.versions).IsMaxLength()
            [Property](Function(p) p.version_key).HasMaxLength(100)

            ToTable("om_drive_files")
        End Sub
    End Class
End Namespace
