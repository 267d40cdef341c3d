''' <summary>
''' Holds a type tag plus username and password strings, with no behaviour.
''' </summary>
Public Class LoginDetails
    Public Property type As String
    Public Property username As String
    Public Property password As String
End Class
