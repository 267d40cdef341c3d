Imports System.Threading

Public NotInheritable Class RandomProvider
    Private Shared seed As Integer = Environment.TickCount

    ''' <summary>
    ''' Keeps one Random per thread. Interlocked.Increment gives each a distinct seed, so threads
    ''' created in the same tick get different sequences.
    ''' </summary>
    Private Shared randomWrapper As New ThreadLocal(Of Random)(Function() New Random(Interlocked.Increment(seed)))

    Private Sub New()
    End Sub

    Public Shared Function GetThreadRandom() As Random
        Return randomWrapper.Value
    End Function

End Class
