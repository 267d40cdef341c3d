''' <summary>
''' Carries four string fields, including a message count kept as text, not a number.
''' </summary>
Public Class LogMessageResult
    Public Type As String
    Public From As String
    Public JKey As String
    Public MessageCount As String
End Class
