' Configures the Entity Framework mapping for IP range records and the user rows attached to them,
' with one configuration class per entity. Each constructor sets the key, the column widths and
' the table name. The second class also ties each user row to its range, so deleting a range
' deletes its user rows.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.Map
    Public Class om_ip_range_map
        Inherits EntityTypeConfiguration(Of om_ip_range)

        Public Sub New()
            MyBase.New()
            HasKey(Function(m) m.ip_range_id)
            [Property](Function(m) m.name).HasMaxLength(200)
            ' value has no length limit, unlike the 200-character name. type and user_type below
            ' are one-character columns.
            [Property](Function(m) m.value).IsMaxLength()
            [Property](Function(m) m.type).HasMaxLength(1)
            [Property](Function(m) m.user_type).HasMaxLength(1)
            ToTable("om_ip_range")
        End Sub
    End Class

    Public Class om_ip_range_user_map
        Inherits EntityTypeConfiguration(Of om_ip_range_user)

        Public Sub New()
            MyBase.New()
            HasKey(Function(m) m.ip_range_user_id)

            ' Every user row must point at an existing range through ip_range_id, and the range
            ' lists these rows through IPRangeUser.
            HasRequired(Of om_ip_range)(Function(m) m.IPRange) _
                .WithMany(Function(m) m.IPRangeUser) _
                .HasForeignKey(Function(m) m.ip_range_id) _
                .WillCascadeOnDelete(True)
            ToTable("om_ip_range_user")
        End Sub
    End Class
End Namespace
