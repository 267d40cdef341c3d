' Maps the rows that link users to notes into om_notes_user, keyed on note_user_id. The note id
' and user id are required, and role is one character.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_notes_user_map
        Inherits EntityTypeConfiguration(Of om_notes_user)

        Public Sub New()
            MyBase.New()
            HasKey(Function(u) u.note_user_id)

            [Property](Function(u) u.note_id).IsRequired()
            [Property](Function(u) u.user_id).IsRequired()
            [Property](Function(u) u.role).HasMaxLength(1)

            ' The note lists these rows through NotesUser. Deleting a note deletes its user rows
            ' by cascade.
            HasRequired(Of om_notes)(Function(u) u.Notes) _
                .WithMany(Function(n) n.NotesUser) _
                .HasForeignKey(Function(u) u.note_id) _
                .WillCascadeOnDelete(True)
            ToTable("om_notes_user")
        End Sub
    End Class
End Namespace
