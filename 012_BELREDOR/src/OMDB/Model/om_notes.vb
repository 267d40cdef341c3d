' Holds one note's data as plain auto-implemented properties with no logic of its own. The users
' linked to the note are held in notesusers, and each of those records points back here through
' its notes property. The optional fields are Nullable, so Nothing can mean "unset", while value
' fields such as revision and lastmodifieddate start at 0 and Date.MinValue until assigned.
Namespace OMDB.Model
Public Class om_notes


    Public Property note_id As Long
    Public Property title As String
    Public Property description As String
    Public Property is_deleted As Nullable(Of Boolean)
    Public Property revision As Integer
    Public Property lastmodifieddate As Date
    Public Property last_modifiedby As Nullable(Of Integer)
    Public Property user_id As Integer
    Public Property message_id As String
    Public Property is_star As Nullable(Of Boolean)
    Public Property is_stickynotes As Nullable(Of Boolean)
    Public Property is_lockedstickynotes As Nullable(Of Boolean)
    Public Property xlocation As Nullable(Of Integer)
    Public Property ylocation As Nullable(Of Integer)
    Public Property stickywidth As Nullable(Of Integer)
    Public Property stickyheight As Nullable(Of Integer)
    Public Property stickycolor As String
    Public Property msg_format As String
    Public Property created_date As Nullable(Of Date)
    Public Property type As String
    Public Property arg1 As String
    Public Property arg2 As String
    Public Property server_note_id As Nullable(Of Long)
    Public Property module_type As String
    Public Property module_id As Nullable(Of Long)
    Public Property snooze_time As Nullable(Of Date)
    Public Property remote_server_id As Nullable(Of Long)


    ''' <summary>
    ''' This collection is not initialized here, so it is Nothing until something assigns it; set it
    ''' before adding users.
    ''' </summary>
    Public Overridable Property notesusers As ICollection(Of om_notes_user)
End Class
End Namespace
