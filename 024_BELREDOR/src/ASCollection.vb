''' <summary>
''' Keeps one shared, keyed registry of ApplicationServer objects. Init must run before any other
''' member, because every member uses the dictionary it creates. Add assigns a generated lowercase
''' key when none is given and writes it onto the server. It then closes and removes any server
''' already held under that key before storing the new one. Lookups return Nothing for unknown keys.
''' GetApplicationServers returns a copy without temp servers, and Dispose closes each connection
''' and then empties the registry.
''' </summary>
Public Class ASCollection

    Private Shared _applicationServer As BELREDOR.ValvaTec.SafeDictionary(Of String, ApplicationServer)

    Public Shared Sub Init()
        _applicationServer = New BELREDOR.ValvaTec.SafeDictionary(Of String, ApplicationServer)
    End Sub

    Public Shared Sub Add(aServer As ApplicationServer, key As String)
        If String.IsNullOrEmpty(key) Then
            key = KeySeries.NextKeyCode().ToLower
        End If
        aServer.Key = key

        If CheckApplicationServerExists(key) Then
            Try
                Dim oldOne As ApplicationServer = GetApplicationServer(key)
                If oldOne IsNot Nothing Then
                    ' Any error while closing or removing the old server is swallowed, so the new
                    ' server is still stored.
                    oldOne.CloseConnection()
                    Remove(key)
                End If
            Catch ex As Exception

            End Try
        End If

        _applicationServer.Add(aServer.Key, aServer)
    End Sub

    Public Shared Sub Remove(key As String)
        _applicationServer.Remove(key)
    End Sub

    Public Shared Function CheckApplicationServerExists(key As String) As Boolean
        Return _applicationServer.ContainsKey(key)
    End Function

    Public Shared Function GetApplicationServer(key As String) As ApplicationServer
        Dim info As ApplicationServer = Nothing
        Try
            If CheckApplicationServerExists(key) Then
                info = _applicationServer.Item(key)
            End If
        Catch ex As Exception

        End Try

        Return info
    End Function

    Public Shared Function GetApplicationServers() As ApplicationServer()
        Return _applicationServer.Copy().Where(Function(u) Not u.IsTempServer).ToArray()
    End Function

    Public Shared Function GetApplicationServerCount() As Integer
        Return _applicationServer.Count
    End Function

    Public Shared Sub Dispose()
        ' A failure closing one connection is ignored, so the rest are still closed and the
        ' registry is still cleared.
        For Each app In _applicationServer.Copy()
            Try
                app.CloseConnection()
            Catch

            End Try
        Next
        _applicationServer.Clear()
    End Sub

End Class
