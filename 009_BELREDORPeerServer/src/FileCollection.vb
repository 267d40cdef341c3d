' The peer server's registry of running transfers (FileListener/SSActions), keyed by file hash; the
' members SSActions and SSListener call, as in 024's FileCollection, over 009's ExFileRouter.
Friend Class FileCollection
    Shared _files As SafeDictionary(Of String, ExFileRouter)

    Shared Sub Init()
        _files = New SafeDictionary(Of String, ExFileRouter)
    End Sub
    Shared Sub Add(ByVal key As String, ByVal fRouter As ExFileRouter)
        Try
            _files.Add(key, fRouter)
        Catch ex As Exception
        End Try
    End Sub
    Shared Sub Remove(ByVal key As String)
        Try
            _files.Remove(key)
        Catch ex As Exception
        End Try
    End Sub
    Shared Function CheckFileExists(ByVal key As String) As Boolean
        Return _files.ContainsKey(key)
    End Function
    Shared Function GetFile(ByVal key As String) As ExFileRouter
        If CheckFileExists(key) Then Return _files(key)
        Return Nothing
    End Function
    Shared Function GetFiles() As ExFileRouter()
        Return _files.Copy()
    End Function
    Shared Sub Dispose()
        For Each ft In _files.Copy()
            Try
                ft.FleRouter.CloseTransfer(True)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class
