''' <summary>
''' Holds the access_token and error fields read from an OAuth POST body.
''' </summary>
Public Class WallOAuthArgs
    Public Property access_token As String
    Public Property [error] As String
End Class
