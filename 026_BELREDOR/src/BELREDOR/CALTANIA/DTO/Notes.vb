' Notes holds one note record together with the users it is linked to. NotesList inherits every
' member and adds OwnerName and UserCount. The constructors set nothing, so every reference member
' starts as Nothing.
Namespace BELREDOR.CALTANIA.DTO

    Public Class Notes

        Sub New()
            MyBase.New()
        End Sub
		
		Public Property NoteID() As Long

		Public Property Title() As String

		Public Property Description() As String

		Public Property IsDeleted() As Boolean

		''' <summary>
		''' IsStar can be Nothing, while IsDeleted always has a value and defaults to False.
		''' </summary>
		Public Property IsStar() As System.Nullable(Of Boolean)

		Public Property Revision() As Integer

		Public Property LastModifiedDate() As Date

		Public Property LastModifiedBy() As Long

        Public Property UserID() As Long

		Public Property CompanyID() As Long

        Public Property MessageID() As String
        Public Property MsgFormat() As String
        Public Property CreatedDate() As System.Nullable(Of DateTime)
        Public Property Type() As String
        Public Property Arg1() As String
        Public Property Arg2() As String
        ''' <summary>
        ''' Arg3 and Arg4 are fields, so QueryableExtension.OrderBy cannot sort on them, because its
        ''' GetProperty lookup finds only properties.
        ''' </summary>
        Public Arg3 As String
        Public Arg4 As String
        Public Property TempDate() As DateTime
        Public Property ModuleType() As String
        Public Property ModuleID() As System.Nullable(Of Long)


        ''' <summary>
        ''' This list is not created in the constructor, so callers must check for Nothing before
        ''' adding.
        ''' </summary>
        Public Property NotesUserList() As List(Of NotesUser)
        ''' <summary>
        ''' Holds the om_notes_user model rows, visible only inside this assembly.
        ''' </summary>
        Friend Property INotesUser() As IEnumerable(Of Model.om_notes_user) '--Internal Purpose Only
    End Class

    Public Class NotesList
        Inherits Notes

        Sub New()
            MyBase.New()
        End Sub

        Public Property OwnerName() As String
        Public Property UserCount() As Int16
    End Class
End Namespace
