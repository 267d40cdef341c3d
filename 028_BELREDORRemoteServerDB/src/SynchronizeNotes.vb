''' <summary>
''' Data shapes for syncing notes: SynchronizeNotes carries a revision and user, the changed Notes,
''' and the deleted notes as strings. Each Notes item holds content, audit and module fields, and
''' its NotesUserList links users to the note with a role.
''' </summary>
Public Class SynchronizeNotes
    Public Property Revision As Integer
    Public Property UserID As Integer
    Public Property Notes As List(Of Notes)
    Public Property DeletedNotes As List(Of String)

End Class
Public Class Notes
    Public Property NoteID As Long
    Public Property Title As String
    Public Property Description As String
    Public Property IsDeleted As Boolean
    Public Property Revision As Integer
    Public Property LastModifiedDate As DateTime
    Public Property LastModifiedBy As Long
    Public Property UserID As Long
    Public Property CompanyID As Long
    Public Property MessageID As String
    Public Property MsgFormat As String
    ''' <summary>
    ''' CreatedDate and ModuleID are nullable and may be Nothing when no value is present.
    ''' </summary>
    Public Property CreatedDate As Date?
    Public Property Type As String
    Public Property Arg1 As String
    Public Property Arg2 As String
    Public Property TempDate As DateTime
    Public Property ModuleType As String
    Public Property ModuleID As Long?
    Public Property NotesUserList As List(Of NotesUser)
End Class
Public Class NotesUser
    Public Property NoteUserID As Long
    Public Property NoteID As Long
    Public Property UserID As Long
    Public Property Role As String
    Public Property IsActive As Boolean
    ''' <summary>
    ''' Both name properties start as an empty string, so they read as Nothing only if explicitly
    ''' set so.
    ''' </summary>
    Public Property UserDisplayName As String = String.Empty
    Public Property UserLoginName As String = String.Empty
End Class
