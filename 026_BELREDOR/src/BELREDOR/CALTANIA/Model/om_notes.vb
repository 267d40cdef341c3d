' Describes a note with its text, revision count, star and deleted flags, owner and company, and
' optional module fields, plus its user rows and backups.
Namespace BELREDOR.CALTANIA.Model

Public Class om_notes

    Public Property note_id As Long

    Public Property title As String

    Public Property description As String

    Public Property is_deleted As Boolean

    Public Property is_star As Boolean?

    Public Property revision As Integer

    Public Property lastmodifieddate As Date?

    ''' <summary>
    ''' These three ids are Integer, while om_notes_user.user_id is Long.
    ''' </summary>
    Public Property last_modifiedby As Integer

    Public Property user_id As Integer

    Public Property company_id As Integer

    Public Property message_id As String

    Public Property msg_format As String

    Public Property created_date As Date?

    Public Property type As String

    Public Property arg1 As String

    Public Property arg2 As String

    Public Property module_type As String

    Public Property module_id As Long?


    ''' <summary>
    ''' No constructor fills NotesUser or NotesBackup, so both are Nothing on a new note until they
    ''' are assigned, unlike ChatRoomUser in om_chat_room.
    ''' </summary>
    Public Overridable Property NotesUser As ICollection(Of om_notes_user)

    Public Overridable Property NotesBackup As ICollection(Of om_notes_backup)


End Class
End Namespace
