' Maps om_custom_status to its table with cusstatus_id as the key. status is capped at 200
' characters, chatwindow at 30, and replymsg must have a value.
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.OMDB.Model
namespace OMDB.Map
Public Class om_custom_status_map
    Inherits EntityTypeConfiguration(Of om_custom_status)

    Public Sub New()

        HasKey(Function(u) u.cusstatus_id)
        Me.Property(Function(u) u.status).HasMaxLength(200)
        Me.Property(Function(u) u.replymsg).IsRequired()
        Me.Property(Function(u) u.chatwindow).HasMaxLength(30)
        ToTable("om_custom_status")

    End Sub
End Class
End Namespace
