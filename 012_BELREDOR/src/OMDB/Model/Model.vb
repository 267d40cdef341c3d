' Plain entity classes that Entity Framework materializes from and saves to the om_ tables, with
' keys, lengths and relationships set by the matching classes in OMDB.Map. Every class has an
' empty constructor and auto-implemented properties marked Bindable(True), so instances can be
' bound directly to data-bound controls. Nullable value types here only govern in-memory state;
' where a map marks such a property required, Nothing still cannot be saved. The only links
' between classes are the Overridable navigation properties pairing om_notes with om_notes_user
' and om_user_master with om_user_photo.
Imports System.ComponentModel

Namespace OMDB.Model

Public Class om_escape_message
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Bindable(True) only affects data binding in designers and controls; EF ignores it when
    ''' building the model.
    ''' </summary>
    <Bindable(True)> _
    Public Property escapemsg_id() As Long

    <Bindable(True)> _
    Public Property escapemsg() As String

End Class

Public Class om_groupchat
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property groupchat_id() As Long

    ''' <summary>
    ''' groupchat_key also appears in om_groupchat_user, om_starred_messages and
    ''' om_offline_read_message_ids, but no navigation property links them, so joins on these keys
    ''' must be written in queries.
    ''' </summary>
    <Bindable(True)> _
    Public Property groupchat_key() As String

    <Bindable(True)> _
    Public Property groupchat_new_key() As String

    <Bindable(True)> _
    Public Property title() As String
End Class

Public Class om_groupchat_user
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property groupchat_user_id() As Long

    <Bindable(True)> _
    Public Property groupchat_key() As String

    <Bindable(True)> _
    Public Property groupchat_new_key() As String

    <Bindable(True)> _
    Public Property user_key() As String

    <Bindable(True)> _
    Public Property display_name() As String
End Class

Public Class om_hide_usergroup

    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property filter_id() As Long

    <Bindable(True)> _
    Public Property user_id() As Long

    <Bindable(True)> _
    Public Property groupname() As String

End Class

Public Class om_notes

    ''' <summary>
    ''' The constructor leaves notesusers as Nothing; EF fills it when loading, lazily through a
    ''' proxy because it is Overridable or eagerly with Include, so code adding users to a newly
    ''' created note must assign a collection first.
    ''' </summary>
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property note_id() As Long

    <Bindable(True)> _
    Public Property title() As String

    <Bindable(True)> _
    Public Property description() As String

    ''' <summary>
    ''' revision is a non-nullable Integer, so a new note starts at 0 unless set.
    ''' </summary>
    <Bindable(True)> _
    Public Property revision() As Integer

    ''' <summary>
    ''' Nullable here, but om_notes_map marks this and the next two flags required, so Nothing is
    ''' allowed only until the note is saved.
    ''' </summary>
    <Bindable(True)> _
    Public Property is_deleted() As Boolean?

    <Bindable(True)> _
    Public Property is_stickynotes() As Boolean?

    <Bindable(True)> _
    Public Property is_lockedstickynotes() As Boolean?

    ''' <summary>
    ''' Also nullable in memory yet required by om_notes_map.
    ''' </summary>
    <Bindable(True)> _
    Public Property last_modifiedby() As Integer?

    <Bindable(True)> _
    Public Property lastmodifieddate() As DateTime

    ''' <summary>
    ''' user_id is an Integer here, whereas om_notes_user.user_id and om_hide_usergroup.user_id are
    ''' Long; comparing them relies on VB's implicit widening.
    ''' </summary>
    <Bindable(True)> _
    Public Property user_id() As Integer

    <Bindable(True)> _
    Public Property message_id() As String

    <Bindable(True)> _
    Public Property msg_format() As String

    <Bindable(True)> _
    Public Property type() As String

    <Bindable(True)> _
    Public Property arg1() As String

    <Bindable(True)> _
    Public Property arg2() As String

    <Bindable(True)> _
    Public Property module_type() As String

    ' control tracking
    <Bindable(True)> _
    Public Overridable Property notesusers() As ICollection(Of om_notes_user)

End Class

Public Class om_notes_user

    ''' <summary>
    ''' Setting note_id alone links a new row to an existing note; notes is Overridable so EF can
    ''' load it lazily through a proxy on first access.
    ''' </summary>
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property note_user_id() As Long

    <Bindable(True)> _
    Public Property note_id() As Long

    <Bindable(True)> _
    Public Property user_id() As Long

    <Bindable(True)> _
    Public Property role() As String

    <Bindable(True)> _
    Public Property is_active() As Boolean

    <Bindable(True)> _
    Public Property user_display_name() As String

    ' control tracking
    <Bindable(True)> _
    Public Overridable Property notes() As om_notes
End Class

Public Class om_starred_messages
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property log_id() As Long

    <Bindable(True)> _
    Public Property type() As String

    <Bindable(True)> _
    Public Property message_id() As String

    <Bindable(True)> _
    Public Property message() As String

    <Bindable(True)> _
    Public Property file_name() As String

    <Bindable(True)> _
    Public Property file_path() As String

    <Bindable(True)> _
    Public Property groupchat_key() As String

    <Bindable(True)> _
    Public Property from_name() As String
End Class

Public Class om_preset_message
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property presetmsg_id() As Long

    <Bindable(True)> _
    Public Property presetmsg() As String

    <Bindable(True)> _
    Public Property shortcut() As String

    <Bindable(True)> _
    Public Property instantsend() As String
End Class

Public Class om_reminder
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property reminder_id() As Long

    <Bindable(True)> _
    Public Property title() As String

    <Bindable(True)> _
    Public Property details() As String

    <Bindable(True)> _
    Public Property hostIp() As String

    <Bindable(True)> _
    Public Property key() As String

    <Bindable(True)> _
    Public Property repeat() As String

    <Bindable(True)> _
    Public Property type() As String

    <Bindable(True)> _
    Public Property users() As String

    <Bindable(True)> _
    Public Property clear() As String

    ''' <summary>
    ''' isEdit is the only property of this class not named in om_reminder_map, so it gets no length
    ''' or nullability facets.
    ''' </summary>
    <Bindable(True)> _
    Public Property isEdit() As String

    <Bindable(True)> _
    Public Property application() As String

    <Bindable(True)> _
    Public Property rdate() As String

    <Bindable(True)> _
    Public Property repeat_option() As String

    ''' <summary>
    ''' Nullable here, but om_reminder_map requires it, so a reminder cannot be saved with is_sent
    ''' left as Nothing.
    ''' </summary>
    <Bindable(True)> _
    Public Property is_sent() As Boolean?
End Class

Public Class om_offline_read_message_ids
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property read_message_id() As Long

    <Bindable(True)> _
    Public Property message_id() As String

    <Bindable(True)> _
    Public Property table_name() As String

    <Bindable(True)> _
    Public Property groupchat_key() As String

    <Bindable(True)> _
    Public Property type() As String
End Class

Public Class om_settings
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property settings_id() As Long

    <Bindable(True)> _
    Public Property type() As String

    <Bindable(True)> _
    Public Property value() As String

    <Bindable(True)> _
    Public Property big_value() As String
End Class

Public Class om_offline_message
    Public Sub New()
    End Sub

    ''' <summary>
    ''' messageid is a String key, unlike the Long keys of the other entities, so lookups by key
    ''' take a string.
    ''' </summary>
    <Bindable(True)> _
    Public Property messageid() As String

    <Bindable(True)> _
    Public Property fromid() As Long

    <Bindable(True)> _
    Public Property userid() As Long

    <Bindable(True)> _
    Public Property pluginid() As Long

    <Bindable(True)> _
    Public Property fromname() As String

    <Bindable(True)> _
    Public Property toname() As String

    <Bindable(True)> _
    Public Property ccusers() As String

    ''' <summary>
    ''' createdtime is not nullable, so an unset value keeps DateTime's default, which cannot be
    ''' stored in a SQL Server datetime column.
    ''' </summary>
    <Bindable(True)> _
    Public Property createdtime() As DateTime

    <Bindable(True)> _
    Public Property message() As String

    <Bindable(True)> _
    Public Property format() As String

    <Bindable(True)> _
    Public Property subject() As String

    <Bindable(True)> _
    Public Property plugin() As String

    <Bindable(True)> _
    Public Property serverkey() As String

    <Bindable(True)> _
    Public Property priority() As String

    <Bindable(True)> _
    Public Property readusers() As String

    ''' <summary>
    ''' These Boolean flags are non-nullable, so a new message saves False for any flag not set.
    ''' </summary>
    <Bindable(True)> _
    Public Property isfile() As Boolean

    <Bindable(True)> _
    Public Property isunread() As Boolean

    <Bindable(True)> _
    Public Property ischatroom() As Boolean

    <Bindable(True)> _
    Public Property ismail() As Boolean

    <Bindable(True)> _
    Public Property isannouncement() As Boolean

    <Bindable(True)> _
    Public Property mtype() As Boolean

    <Bindable(True)> _
    Public Property autoclose() As String

    <Bindable(True)> _
    Public Property filename() As String

    <Bindable(True)> _
    Public Property filepath() As String

    <Bindable(True)> _
    Public Property filesattached() As String

    <Bindable(True)> _
    Public Property filesize() As String

    <Bindable(True)> _
    Public Property filemode() As String

    <Bindable(True)> _
    Public Property sid() As String

    <Bindable(True)> _
    Public Property action_type() As String
End Class

Public Class om_user_master
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property user_id() As Long

    <Bindable(True)> _
    Public Property user_key() As String

    <Bindable(True)> _
    Public Property display_name() As String

    <Bindable(True)> _
    Public Property gender() As String

    <Bindable(True)> _
    Public Property group_name() As String

    <Bindable(True)> _
    Public Property new_group_name() As String

    <Bindable(True)> _
    Public Property email() As String

    <Bindable(True)> _
    Public Property phone() As String

    <Bindable(True)> _
    Public Property chatformat() As String

    <Bindable(True)> _
    Public Property personal_message() As String

    <Bindable(True)> _
    Public Property status() As String

    <Bindable(True)> _
    Public Property api_personal_message() As String

    <Bindable(True)> _
    Public Property pin_message() As String

    ''' <summary>
    ''' UserPhoto starts as Nothing because the constructor is empty; EF fills it on load (lazily,
    ''' since it is Overridable), and the map deletes these photos when the user row is deleted.
    ''' </summary>
    <Bindable(True)> _
    Public Overridable Property UserPhoto() As ICollection(Of om_user_photo)
End Class

Public Class om_user_photo
    Public Sub New()
    End Sub

    <Bindable(True)> _
    Public Property photo_id() As Long

    <Bindable(True)> _
    Public Property user_id() As Long

    <Bindable(True)> _
    Public Property photo_key() As String

    <Bindable(True)> _
    Public Property photo_format() As String

    ''' <summary>
    ''' User is the required parent named by user_id; assigning either User or user_id links the
    ''' photo, and EF reconciles the two when it detects changes.
    ''' </summary>
    <Bindable(True)> _
    Public Overridable Property User() As om_user_master
End Class

End Namespace
