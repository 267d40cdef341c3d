Imports System.Threading

''' <summary>
''' Wrapper to support generation of pseudo-random values in a multi-threaded environment.
''' </summary>
Public NotInheritable Class RandomProvider
    ''' <summary>
    ''' Each new thread takes the next seed after the starting tick count, so threads created
    ''' together still get different sequences.
    ''' </summary>
    Private Shared seed As Integer = Environment.TickCount
    Private Shared randomWrapper As New ThreadLocal(Of Random)(Function() As Random
                                                                   Return New Random(Interlocked.Increment(seed))
                                                               End Function)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The method to access a thread-local random Generator.
    ''' This method generates a new Random instance for every new thread.
    ''' </summary>
    Public Shared Function GetThreadRandom() As Random
        Return randomWrapper.Value
    End Function
End Class
