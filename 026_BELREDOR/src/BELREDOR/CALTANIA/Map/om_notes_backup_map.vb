' Maps note backups to om_notes_backup, keyed on note_backup_id. Each backup carries a required
' title of up to 200 characters, a description with no length limit, and a msg_format of up to 60
' characters.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_notes_backup_map
        Inherits EntityTypeConfiguration(Of om_notes_backup)

        Public Sub New()
            MyBase.New()
            HasKey(Function(n) n.note_backup_id)

            [Property](Function(u) u.note_id).IsRequired()
            [Property](Function(n) n.title).HasMaxLength(200).IsRequired()
            [Property](Function(n) n.description).IsMaxLength()
            [Property](Function(n) n.msg_format).HasMaxLength(60)

            ' A backup cannot exist without its note. note_id is required, and deleting the note
            ' removes all its backups by cascade.
            HasRequired(Of om_notes)(Function(u) u.Notes) _
                .WithMany(Function(n) n.NotesBackup) _
                .HasForeignKey(Function(u) u.note_id) _
                .WillCascadeOnDelete(True)
            ToTable("om_notes_backup")
        End Sub
    End Class
End Namespace
