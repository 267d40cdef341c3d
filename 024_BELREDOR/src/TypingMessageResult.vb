''' <summary>
''' Four public string fields for a typing notice, none initialized.
''' </summary>
Public Class TypingMessageResult
    Public Type As String
    Public From As String
    Public JKey As String
    Public MType As String
End Class
