' Gives the partial LSDb class a delegate type for event handlers that take no arguments and
' return nothing.
Namespace BELREDOR.CALTANIA
    Partial Public Class LSDb

        Public Delegate Sub ReassignServerUpdatedDatesEventHandler()

    End Class
End Namespace
