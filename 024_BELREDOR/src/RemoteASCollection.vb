' Keeps one process-wide registry of RemoteAS objects under string keys, held in a shared
' SafeDictionary. Init must run before any other member; until then the dictionary is Nothing, and
' each call fails inside its Try block. Every error is swallowed, so callers get False, Nothing or
' 0 instead of an exception. RemoveLinkservers takes all entries offline and then empties the
' registry.
Imports BELREDOR.ValvaTec

Friend Class RemoteASCollection
    Private Shared _applicationServers As SafeDictionary(Of String, BELREDOR.VelneLix.RemoteAS)
    Public Shared Sub Init()
        _applicationServers = New SafeDictionary(Of String, BELREDOR.VelneLix.RemoteAS)
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal applicationServer As BELREDOR.VelneLix.RemoteAS)
        Try
            ' Removing first makes Add replace an existing entry for the key instead of failing on
            ' a duplicate.
            Remove(key)
            _applicationServers.Add(key, applicationServer)
        Catch ex As Exception

        End Try
    End Sub

#Region "Client remove"
    Public Shared Sub Remove(ByVal key As String)
        Try
            If _applicationServers.ContainsKey(key) Then
                _applicationServers.Remove(key)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Public Shared Function CheckApplicationServerExists(ByVal key As String) As Boolean
        Dim result As Boolean
        Try
            result = _applicationServers.ContainsKey(key)
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown key, or when Init has not run.
    ''' </summary>
    Public Shared Function GetApplicationServer(ByVal key As String) As BELREDOR.VelneLix.RemoteAS
        Dim result As BELREDOR.VelneLix.RemoteAS = Nothing
        Try
            If CheckApplicationServerExists(key) Then
                result = _applicationServers(key)
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    Public Shared Function GetApplicationServers() As BELREDOR.VelneLix.RemoteAS()
        ' Stays Nothing if Copy throws, so callers must handle a Nothing array.
        Dim result As BELREDOR.VelneLix.RemoteAS()

        Try
            result = _applicationServers.Copy
        Catch ex As Exception

        End Try

        Return result
    End Function
    Public Shared Function GetApplicationServersCount() As Integer
        Dim result As Integer

        Try
            result = _applicationServers.Count
        Catch ex As Exception

        End Try

        Return result
    End Function

    Public Shared Sub RemoveLinkservers()
        Try
            ' Also covers Init never having been called.
            If _applicationServers Is Nothing OrElse _applicationServers.Count <= 0 Then
                Exit Sub
            End If

            ' The loop walks the array returned by Copy, so the Clear below cannot affect it. The
            ' inner Try means one failing OfflineLS does not skip the rest.
            For Each ls In GetApplicationServers()
                Try
                    ls.OfflineLS()
                Catch

                End Try
            Next

            _applicationServers.Clear()
        Catch ex3 As Exception

        End Try
    End Sub


End Class
