''' <summary>
''' Holds a type tag and a token string, with no logic of its own.
''' </summary>
Public Class DeskToken
    Public Property type As String
    Public Property token As String
End Class
