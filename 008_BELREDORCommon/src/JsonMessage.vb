Public Class JsonMessage
    Public Property Message As String
    Public Property FileID As String
    Public Property RoomID As String
    ''' <summary>
    ''' UsersMessages is a field that starts as an empty list, so it is never Nothing unless
    ''' reassigned.
    ''' </summary>
    Public UsersMessages As New List(Of JsonMessageDetails)
End Class

''' <summary>
''' String members default to empty rather than Nothing. IsFile, IsDriveFile and IsQuoteSelect hold
''' text, unlike the Boolean IsHtml.
''' </summary>
Public Class JsonMessageDetails
    Public Property Displayname As String = String.Empty
    Public Property [Date] As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property IsFile As String = String.Empty 
    Public Property FileHash As String = String.Empty
    Public Property ParentKey As String = String.Empty
    Public Property IsHtml As Boolean = False
    Public Property ChildMessage As String = String.Empty
    Public Property IsDriveFile As String = String.Empty
    Public Property IsQuoteSelect As String = String.Empty
    Public Property CreatedName As String = String.Empty
End Class
