' Keeps a process-wide registry of XUser instances keyed by string, held in a shared
' SafeDictionary. Init must run before any other member, because every other method dereferences
' that field. Add replaces any existing entry for the same key. Dispose takes a snapshot of the
' entries, closes each connection while ignoring failures, and then empties the registry.
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMUser

Public Class LASCollection

    Private Shared _applicationServer As SafeDictionary(Of String, XUser)

    Public Shared Sub Init()
        _applicationServer = New SafeDictionary(Of String, XUser)
    End Sub

    Public Shared Sub Add(key As String, user As XUser)
        ' Removing first makes a duplicate key replace the older entry instead of reaching Add
        ' with a key that already exists.
        Remove(key)
        _applicationServer.Add(key, user)
    End Sub

    Public Shared Sub Remove(key As String)
        If _applicationServer.ContainsKey(key) Then _applicationServer.Remove(key)
    End Sub

    Public Shared Function CheckApplicationServerExists(key As String) As Boolean
        Return _applicationServer.ContainsKey(key)
    End Function

    Public Shared Function GetApplicationServer(key As String) As XUser
        Dim user As XUser = Nothing

        Try
            ' A missing key, or a failure during the lookup, leaves the result as Nothing.
            If CheckApplicationServerExists(key) Then user = _applicationServer.Item(key)
        Catch ex As Exception
        End Try

        Return user
    End Function

    Public Shared Function GetApplicationServers() As XUser()
        Return _applicationServer.Copy
    End Function

    Public Shared Function GetApplicationServerCount() As Integer
        Return _applicationServer.Count
    End Function

    Public Shared Sub Dispose()
        Dim users As XUser() = _applicationServer.Copy
        For Each user As XUser In users
            Try
                user.CloseConnection()
            Catch
            End Try
        Next
        _applicationServer.Clear()
    End Sub

End Class
