''' <summary>
''' Holds a type tag, a token and an email string, with no behaviour.
''' </summary>
Public Class LoginDetailsWithToken
    Public Property type As String
    Public Property token As String
    Public Property email As String
End Class
