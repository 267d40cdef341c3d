''' <summary>
''' Extends MessageResult with two extra text fields: a subject and a display name.
''' </summary>
Public Class AnnoucementMessageResult
    Inherits MessageResult
    Public Subject As String
    Public DisplayName As String
End Class
