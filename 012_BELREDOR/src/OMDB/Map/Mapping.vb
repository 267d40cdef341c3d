' Entity Framework 6 code-first fluent configuration for the om_ entities: each class derives from
' EntityTypeConfiguration and, in its constructor, names the key, sets column length and
' nullability facets and binds the entity to its table. The facets shape the generated schema and
' are also checked by DbContext validation on SaveChanges, so an over-long string or a Nothing in
' a required property fails before reaching the database. Two classes also declare required
' one-to-many relationships with cascade delete. The classes take effect once added to a model
' builder's Configurations collection.
Imports System.Data.Entity.ModelConfiguration
Imports BELREDOR.OMDB.Model
Namespace OMDB.Map
''' <summary>
''' Under EF's default convention a single Long key becomes an identity column, so new rows get
''' escapemsg_id from the database; the same holds for every Long key in this file.
''' </summary>
Public Class om_escape_message_map
    Inherits EntityTypeConfiguration(Of om_escape_message)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(n) n.escapemsg_id)

        ' Properties
        Me.Property(Function(n) n.escapemsg).IsRequired()

        'Table
        Me.ToTable("om_escape_message")
    End Sub
End Class

Public Class om_groupchat_map
    Inherits EntityTypeConfiguration(Of om_groupchat)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(g) g.groupchat_id)

        ' Properties
        Me.Property(Function(g) g.groupchat_key).HasMaxLength(50)
        ' The 50 and 100 character limits on groupchat_key and groupchat_new_key match the same
        ' pair in om_groupchat_user, so a key taken from one table always fits the other; change
        ' them together.
        Me.Property(Function(g) g.groupchat_new_key).HasMaxLength(100)
        Me.Property(Function(g) g.title).HasMaxLength(100)

        'Table
        Me.ToTable("om_groupchat")
    End Sub
End Class

Public Class om_groupchat_user_map
    Inherits EntityTypeConfiguration(Of om_groupchat_user)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(g) g.groupchat_user_id)

        ' Properties
        Me.Property(Function(g) g.groupchat_key).HasMaxLength(50)
        Me.Property(Function(g) g.groupchat_new_key).HasMaxLength(100)
        ' user_key has no configuration here, so it keeps EF's convention mapping as a nullable
        ' string without a length limit.
        Me.Property(Function(g) g.display_name).HasMaxLength(50)

        'Table
        Me.ToTable("om_groupchat_user")
    End Sub
End Class

Public Class om_hide_usergroup_map
    Inherits EntityTypeConfiguration(Of om_hide_usergroup)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(u) u.filter_id)

        ' Properties
        Me.Property(Function(u) u.user_id).IsRequired()
        ' IsRequired on the Long user_id only restates what the non-nullable type already
        ' enforces; a groupname over 150 characters fails validation.
        Me.Property(Function(u) u.groupname).HasMaxLength(150)

        'Table
        Me.ToTable("om_hide_usergroup")
    End Sub
End Class

Public Class om_notes_map
    Inherits EntityTypeConfiguration(Of om_notes)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(n) n.note_id)

        ' Properties
        Me.Property(Function(n) n.title).HasMaxLength(200).IsRequired()
        ' description is unbounded (nvarchar(max) on SQL Server) while title is capped at 200
        ' characters and may not be Nothing.
        Me.Property(Function(n) n.description).IsMaxLength()
        Me.Property(Function(n) n.revision).IsRequired()
        ' is_deleted, is_stickynotes, is_lockedstickynotes and last_modifiedby are nullable types
        ' in om_notes, yet IsRequired makes their columns NOT NULL, so validation rejects a note
        ' whose value is Nothing; set them before saving a new note.
        Me.Property(Function(n) n.is_deleted).IsRequired()
        Me.Property(Function(n) n.is_stickynotes).IsRequired()
        Me.Property(Function(n) n.is_lockedstickynotes).IsRequired()
        Me.Property(Function(n) n.last_modifiedby).IsRequired()
        ' lastmodifieddate is a plain DateTime; left unset it keeps its default value, which lies
        ' outside the range of the SQL Server datetime type EF6 uses by default, and the insert
        ' fails.
        Me.Property(Function(n) n.lastmodifieddate).IsRequired()
        Me.Property(Function(n) n.user_id).IsRequired()
        Me.Property(Function(n) n.message_id).HasMaxLength(20)
        Me.Property(Function(n) n.msg_format).HasMaxLength(60)
        ' type and module_type hold at most 2 characters: a 3-character value fails validation on
        ' SaveChanges.
        Me.Property(Function(n) n.type).HasMaxLength(2)
        Me.Property(Function(n) n.arg1).HasMaxLength(200)
        Me.Property(Function(n) n.arg2).HasMaxLength(200)
        Me.Property(Function(n) n.module_type).HasMaxLength(2)

        'Table
        Me.ToTable("om_notes")
    End Sub
End Class

Public Class om_notes_user_map
    Inherits EntityTypeConfiguration(Of om_notes_user)

    ''' <summary>
    ''' Each om_notes_user belongs to exactly one om_notes through note_id, and om_notes reaches its
    ''' users through notesusers. Cascade delete is set on the database foreign key, so deleting a
    ''' note also deletes its om_notes_user rows; inserting a row whose note_id matches no note
    ''' fails the constraint.
    ''' </summary>
    Public Sub New()
        'Primary Key
        Me.HasKey(Function(n) n.note_user_id)

        ' Properties
        Me.Property(Function(u) u.note_id).IsRequired()
        Me.Property(Function(u) u.user_id).IsRequired()
        Me.Property(Function(u) u.role).IsRequired()
        Me.Property(Function(u) u.is_active).IsRequired()
        Me.Property(Function(u) u.user_display_name).HasMaxLength(50)

        'Table
        Me.ToTable("om_notes_user")

        ' Relationships
        Me.HasRequired(Function(u) u.notes) _
            .WithMany(Function(u) u.notesusers) _
            .HasForeignKey(Of Long)(Function(u) u.note_id) _
            .WillCascadeOnDelete(True)
    End Sub
End Class

Public Class om_starred_messages_map
    Inherits EntityTypeConfiguration(Of om_starred_messages)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(g) g.log_id)

        ' Properties
        Me.Property(Function(g) g.type).HasMaxLength(1)
        ' message_id is capped at 50 here and in om_offline_read_message_ids, but at 20 in
        ' om_notes, so a 50-character id stored here will not fit there.
        Me.Property(Function(g) g.message_id).HasMaxLength(50)
        Me.Property(Function(g) g.message).IsMaxLength()
        Me.Property(Function(g) g.file_name).IsMaxLength()
        Me.Property(Function(g) g.file_path).IsMaxLength()
        Me.Property(Function(g) g.groupchat_key).HasMaxLength(50)
        Me.Property(Function(g) g.from_name).IsMaxLength()

        'Table
        Me.ToTable("om_starred_messages")
    End Sub
End Class

Public Class om_preset_message_map
    Inherits EntityTypeConfiguration(Of om_preset_message)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(n) n.presetmsg_id)

        ' Properties
        Me.Property(Function(n) n.presetmsg).HasMaxLength(200).IsRequired()
        ' All three columns are NOT NULL; a shortcut over 10 characters or an instantsend over 5,
        ' for example a 6-character value, fails validation.
        Me.Property(Function(n) n.shortcut).HasMaxLength(10).IsRequired()
        Me.Property(Function(n) n.instantsend).HasMaxLength(5).IsRequired()

        'Table
        Me.ToTable("om_preset_message")
    End Sub
End Class

Public Class om_reminder_map
    Inherits EntityTypeConfiguration(Of om_reminder)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(n) n.reminder_id)

        ' Properties
        Me.Property(Function(n) n.title).IsRequired()
        Me.Property(Function(n) n.details).IsMaxLength
        Me.Property(Function(n) n.hostIp).IsRequired()
        ' key through repeat_option get no facets, so these calls only name the properties and the
        ' columns keep EF's convention mapping: nullable and unbounded.
        Me.Property(Function(n) n.key)
        Me.Property(Function(n) n.repeat)
        Me.Property(Function(n) n.type)
        Me.Property(Function(n) n.users)
        Me.Property(Function(n) n.clear)
        Me.Property(Function(n) n.application)
        Me.Property(Function(n) n.rdate)
        Me.Property(Function(n) n.repeat_option)
        ' is_sent is Boolean? in the model but required here, so a reminder must hold True or
        ' False before saving.
        Me.Property(Function(n) n.is_sent).IsRequired()

        'Table
        Me.ToTable("om_reminder")
    End Sub
End Class

Public Class om_offline_read_message_ids_map
    Inherits EntityTypeConfiguration(Of om_offline_read_message_ids)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(u) u.read_message_id)

        ' Properties
        Me.Property(Function(u) u.message_id).HasMaxLength(50)
        Me.Property(Function(u) u.table_name).HasMaxLength(50)
        Me.Property(Function(u) u.groupchat_key).HasMaxLength(50)
        Me.Property(Function(u) u.type).HasMaxLength(50)

        'Table
        Me.ToTable("om_offline_read_message_ids")
    End Sub
End Class

Public Class om_settings_map
    Inherits EntityTypeConfiguration(Of om_settings)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(u) u.settings_id)

        ' Properties
        Me.Property(Function(u) u.type).HasMaxLength(50)
        ' value is capped at 150 characters and big_value is unbounded, so text longer than 150
        ' characters can only be stored in big_value.
        Me.Property(Function(u) u.value).HasMaxLength(150)
        Me.Property(Function(u) u.big_value).IsMaxLength()

        'Table
        Me.ToTable("om_settings")
    End Sub
End Class

Public Class om_offline_message_map
    Inherits EntityTypeConfiguration(Of om_offline_message)

    ''' <summary>
    ''' Unlike the other maps, the key here is the String messageid, which the database does not
    ''' generate, so each message needs a unique messageid set before it is added.
    ''' </summary>
    Public Sub New()
        'Primary Key
        Me.HasKey(Function(g) g.messageid)

        ' Properties
        Me.Property(Function(g) g.fromid).IsRequired()
        Me.Property(Function(g) g.userid).IsRequired()
        Me.Property(Function(g) g.pluginid).IsRequired()
        Me.Property(Function(g) g.fromname).IsMaxLength()
        Me.Property(Function(g) g.toname).IsMaxLength()
        Me.Property(Function(g) g.ccusers).IsMaxLength()
        Me.Property(Function(g) g.createdtime).IsRequired()
        Me.Property(Function(g) g.message).IsMaxLength()
        Me.Property(Function(g) g.format).IsMaxLength()
        Me.Property(Function(g) g.subject).IsMaxLength()
        Me.Property(Function(g) g.plugin).IsMaxLength()
        Me.Property(Function(g) g.serverkey).IsMaxLength()
        Me.Property(Function(g) g.priority).HasMaxLength(2)
        Me.Property(Function(g) g.readusers).IsMaxLength()
        Me.Property(Function(g) g.isfile).IsRequired()
        Me.Property(Function(g) g.isunread).IsRequired()
        Me.Property(Function(g) g.ischatroom).IsRequired()
        Me.Property(Function(g) g.ismail).IsRequired()
        Me.Property(Function(g) g.isannouncement).IsRequired()
        Me.Property(Function(g) g.mtype).IsRequired()
        ' autoclose is a String yet required, so unlike the Boolean flags above it can be Nothing
        ' in memory and must be set before saving.
        Me.Property(Function(g) g.autoclose).IsRequired()
        Me.Property(Function(g) g.filename).HasMaxLength(100)
        Me.Property(Function(g) g.filepath).IsMaxLength()
        Me.Property(Function(g) g.filesattached).IsMaxLength()
        Me.Property(Function(g) g.filesize).HasMaxLength(50)
        Me.Property(Function(g) g.filemode).HasMaxLength(50)
        Me.Property(Function(g) g.sid).HasMaxLength(100)
        Me.Property(Function(g) g.action_type).HasMaxLength(25)

        'Table
        Me.ToTable("om_offline_message")
    End Sub
End Class

Public Class om_user_master_map
    Inherits EntityTypeConfiguration(Of om_user_master)

    Public Sub New()
        'Primary Key
        Me.HasKey(Function(u) u.user_id)

        ' Properties
        Me.Property(Function(u) u.user_key).HasMaxLength(50)
        ' display_name is the only required string on a user: at most 50 characters and never
        ' Nothing.
        Me.Property(Function(u) u.display_name).HasMaxLength(50).IsRequired()
        Me.Property(Function(u) u.gender).HasMaxLength(1)
        Me.Property(Function(u) u.group_name).HasMaxLength(50)
        Me.Property(Function(u) u.new_group_name).HasMaxLength(100)
        Me.Property(Function(u) u.email).HasMaxLength(100)
        Me.Property(Function(u) u.phone).HasMaxLength(20)
        Me.Property(Function(u) u.chatformat).HasMaxLength(100)
        Me.Property(Function(u) u.personal_message).HasMaxLength(150)
        Me.Property(Function(u) u.status).HasMaxLength(50)
        Me.Property(Function(u) u.api_personal_message).HasMaxLength(150)
        Me.Property(Function(u) u.pin_message).IsMaxLength()

        'Table
        Me.ToTable("om_user_master")
    End Sub
End Class

Public Class om_user_photo_map
    Inherits EntityTypeConfiguration(Of om_user_photo)

    ''' <summary>
    ''' Each om_user_photo belongs to one om_user_master through user_id, and the user exposes its
    ''' photos through UserPhoto; deleting a user in the database cascades to its photo rows, and a
    ''' photo whose user_id matches no user cannot be inserted.
    ''' </summary>
    Public Sub New()
        'Primary Key
        Me.HasKey(Function(p) p.photo_id)

        ' Properties
        Me.Property(Function(p) p.user_id).IsRequired()
        Me.Property(Function(p) p.photo_key).HasMaxLength(100).IsRequired()
        Me.Property(Function(p) p.photo_format).HasMaxLength(20)
        'Table
        Me.ToTable("om_user_photo")

        ' Relationships
        Me.HasRequired(Function(p) p.User) _
            .WithMany(Function(u) u.UserPhoto) _
            .HasForeignKey(Of Long)(Function(p) p.user_id) _
            .WillCascadeOnDelete(True)
    End Sub
End Class

End Namespace
