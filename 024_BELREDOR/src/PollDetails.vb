''' <summary>
''' Holds a question and its option list; Options is never created here, and MultiAnswer is a
''' string.
''' </summary>
Public Class PollDetails
    Public Question As String
    Public Options As List(Of String)
    Public MultiAnswer As String
End Class
