''' <summary>
''' Keeps a shared list of unique string keys. Init must run before Remove or CheckIPExists, which
''' use the list directly. Add re-appends an existing key at the end and swallows errors, and
''' Dispose drops the list until Init runs again.
''' </summary>
Public NotInheritable Class ExceptionIPCollection
    Protected Shared _ips As List(Of String)

    Public Shared Sub Init()
        If _ips IsNot Nothing Then
            _ips.Clear()
            _ips = Nothing
        End If
        _ips = New List(Of String)
    End Sub

    Public Shared Sub Add(key As String)
        Try
            If _ips.Contains(key) Then _ips.Remove(key)
            _ips.Add(key)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Remove(key As String)
        _ips.Remove(key)
    End Sub

    Public Shared Function CheckIPExists(ByVal key As String) As Boolean
        Return _ips.Contains(key)
    End Function

    Public Shared Sub Dispose()
        If _ips IsNot Nothing Then _ips.Clear()
        _ips = Nothing
    End Sub
End Class
