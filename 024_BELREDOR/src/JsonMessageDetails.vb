''' <summary>
''' Describes one message entry in which every property starts with a value, empty strings and False
''' for IsHtml, so a fresh instance holds no Nothing. Flags such as IsFile, IsDriveFile and
''' IsQuoteSelect are stored as strings, unlike IsHtml.
''' </summary>
Friend NotInheritable Class JsonMessageDetails
    Public Property Displayname As String = String.Empty
    Public Property [Date] As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property FileHash As String = String.Empty
    Public Property IsFile As String = String.Empty
    Public Property ParentKey As String = String.Empty
    Public Property IsHtml As Boolean = False
    Public Property ChildMessage As String = String.Empty
    Public Property IsDriveFile As String = String.Empty
    Public Property IsQuoteSelect As String = String.Empty
End Class
