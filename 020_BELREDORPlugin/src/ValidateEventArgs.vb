' Carries a validation outcome, message and alert flag between callers.
Namespace BELREDOR.Plugin
    Public Class ValidateEventArgs
        Public Sub New()
            ' Starts as valid, so a handler must set IsValid to False to reject.
            Me.IsValid = True
        End Sub

        Public Property IsValid As Boolean
        Public Property ErrorMessage As String
        Public Property ShowAlert As Boolean
    End Class
End Namespace
