''' <summary>
''' The server's client socket (024's OboClient and CSFileBaseConnection): 017's WinClientSocket.vb, compiled here
''' by link, with the three-argument Connect those callers use.
''' </summary>
Partial Public Class WinClientSocket
    Public Function Connect(ByVal server As String, ByVal port As Integer, ByVal clientproxy As Object) As Boolean
        Return Connect(server, port)
    End Function
End Class
