''' <summary>
''' Pairs an error text with one extra argument, both auto-implemented string properties.
''' </summary>
Public Class ErrorResult
    Public Property [Error] As String
    Public Property Arg1 As String
End Class
