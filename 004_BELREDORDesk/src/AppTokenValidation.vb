''' <summary>
''' Holds two strings, a type tag and a code, with no behaviour.
''' </summary>
Public Class AppTokenValidation
    Public Property type As String
    Public Property code As String
End Class
