Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

' Maps ServerDbContext names but Map/ lacked (written from the Model classes and ServerDbContext.OnModelCreating).
Namespace BELREDOR.CALTANIA.Map
    Public Class om_company_master_map
        Inherits EntityTypeConfiguration(Of om_company_master)
        Public Sub New()
            HasKey(Function(o) o.company_id)
            ToTable("om_company_master")
        End Sub
    End Class

    Public Class om_company_user_map
        Inherits EntityTypeConfiguration(Of om_company_user)
        Public Sub New()
            HasKey(Function(o) o.company_user_id)
            HasRequired(Function(o) o.Company).WithMany(Function(c) c.CompanyUser).HasForeignKey(Function(o) o.company_id)
            HasRequired(Function(o) o.User).WithMany(Function(u) u.CompanyUser).HasForeignKey(Function(o) o.user_id)
            ToTable("om_company_user")
        End Sub
    End Class

    Public Class om_user_photo_map
        Inherits EntityTypeConfiguration(Of om_user_photo)
        Public Sub New()
            HasKey(Function(o) o.photo_id)
            HasRequired(Function(o) o.User).WithMany(Function(u) u.UserPhoto).HasForeignKey(Function(o) o.user_id)
            ToTable("om_user_photo")
        End Sub
    End Class

    Public Class om_notes_map
        Inherits EntityTypeConfiguration(Of om_notes)
        Public Sub New()
            HasKey(Function(o) o.note_id)
            ToTable("om_notes")
        End Sub
    End Class
End Namespace
