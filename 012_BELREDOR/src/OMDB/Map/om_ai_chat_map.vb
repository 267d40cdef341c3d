' Maps the om_ai_chat entity to the om_ai_chat table with aichat_id as its key. The text columns
' get length limits, except system_prompt, which is left at maximum length.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.OMDB.Model
namespace OMDB.Map
Public Class om_ai_chat_map
    Inherits EntityTypeConfiguration(Of om_ai_chat)

    Public Sub New()

        HasKey(Function(g) g.aichat_id)

        Me.Property(Function(g) g.aichat_name).HasMaxLength(100)
        Me.Property(Function(g) g.server_url).HasMaxLength(500)
        Me.Property(Function(g) g.api_key).HasMaxLength(500)
        Me.Property(Function(g) g.model_name).HasMaxLength(100)
        Me.Property(Function(g) g.system_prompt).IsMaxLength()
        Me.Property(Function(g) g.provider_name).HasMaxLength(100)

        ToTable("om_ai_chat")


    End Sub
End Class
End Namespace
