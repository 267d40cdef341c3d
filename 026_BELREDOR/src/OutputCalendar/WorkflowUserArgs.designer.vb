Option Strict Off
Option Explicit On

Namespace OutputCalendar
    Public Class WorkflowUserArgs

        Public user_id As Long

        Public type As String

        Public key As String

        Public Sub New()
        End Sub
    End Class

End Namespace
