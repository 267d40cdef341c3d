''' <summary>
''' Request body that EmailController.UpdatePassword parses from JSON or query-string payloads.
''' </summary>
Public Class ForgotPasswordArgs

    Public Property email As String
    Public Property code As String
    Public Property newpassw As String

End Class
