' Pairs an integer id with a string value.
Namespace BELREDOR.CALTANIA.Helpers
    Public Class AutocompleList

        Public Property id() As Integer
        Public Property value() As String

    End Class

End Namespace
