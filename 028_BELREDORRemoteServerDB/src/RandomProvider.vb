' ===============================================================================================
' RandomProvider.vb - Generate Random Numbers with Multiple Threads (Multi-Threaded)
' ===============================================================================================


Imports System.Threading

''' <summary>
''' Implement within muti-threads in the same process of the application so that the random numbers
''' have better distribution.
''' </summary>
Public NotInheritable Class RandomProvider
    Private Shared seed As Integer = Environment.TickCount
    Private Shared randomWrapper As New ThreadLocal(Of Random)(Function() New Random(Interlocked.Increment(seed)))
    Private Sub New()
    End Sub
    Public Shared Function GetThreadRandom() As Random
        Return randomWrapper.Value
    End Function
End Class
