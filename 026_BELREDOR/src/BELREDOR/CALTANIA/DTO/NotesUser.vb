' Holds a user's membership on a note: role, active and star flags, and display and login names.
Namespace BELREDOR.CALTANIA.DTO
Public Class NotesUser

    ''' <summary>
    ''' Starts both name strings as empty strings, so they are never Nothing unless they are
    ''' assigned later.
    ''' </summary>
    Public Sub New()
        Me.UserDisplayName = String.Empty
        Me.UserLoginName = String.Empty
    End Sub

    Public Property NoteUserID As Long

    Public Property NoteID As Long

    Public Property UserID As Long

    Public Property Role As String

    Public Property IsActive As Boolean

    Public Property IsStar As Nullable(Of Boolean)

    Public Property UserDisplayName As String

    Public Property UserLoginName As String

    ''' <summary>
    ''' Key and Type are public fields, not properties, and stay Nothing because the constructor
    ''' does not set them.
    ''' </summary>
    Public Key As String

    Public Type As String

End Class
End Namespace
