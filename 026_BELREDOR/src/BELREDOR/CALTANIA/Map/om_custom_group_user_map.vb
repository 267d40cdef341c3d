Namespace BELREDOR.CALTANIA.Map
''' <summary>
''' Entity Framework mapping for om_custom_group_user, keyed by custom_group_user_id; each row must
''' point at one CustomGroup through custom_group_id, and it is deleted along with that group by the
''' cascade set below.
''' </summary>
Public Class om_custom_group_user_map
    Inherits System.Data.Entity.ModelConfiguration.EntityTypeConfiguration(Of BELREDOR.CALTANIA.Model.om_custom_group_user)

    Public Sub New()

        'primary key
        Me.HasKey(Function(g) g.custom_group_user_id)

        ' IsRequired makes these columns non-null.
        Me.Property(Function(g) g.custom_group_id).
            IsRequired()

        Me.Property(Function(g) g.user_id).
            IsRequired()

        ' HasMaxLength caps group_name at 100 characters in the mapped column, and chatroom_key
        ' below gets the same cap.
        Me.Property(Function(g) g.group_name).
            HasMaxLength(100)

        Me.Property(Function(g) g.chatroom_key).
            HasMaxLength(100)

        'Relation

        Me.HasRequired(Function(g) g.CustomGroup).
            WithMany(Function(g) g.CustomGroupUsers).
            HasForeignKey(Function(g) g.custom_group_id).
            WillCascadeOnDelete(True)

        'table mapping
        Me.ToTable("om_custom_group_user")
    End Sub
End Class
End Namespace
