''' <summary>
''' Holds one user, group or chat room entry for search results. The group flags default to false
''' and CanDelete defaults to true.
''' </summary>
Public Class SearchUser

    Public Property UserId As Long
    Public Property Name As String
    Public Property OriginalName As String
    Public Property UserKey As String
    Public Property IsGroup As Boolean = False
    Public Property IsCustomGroup As Boolean = False
    Public Property IsChatRoom As Boolean
    Public Property Role As String
    Public Property CanDelete As Boolean = True
    Public Property Rank As Long

End Class
