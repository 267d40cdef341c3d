' Keeps a shared registry of NSConnection objects keyed by string, held in a SafeDictionary. Init
' must run before any other member, since until then _users is Nothing. Every member swallows its
' own exceptions, so callers see failures only as a Nothing, False or zero result. Dispose closes
' each stored connection and then empties the registry.
Imports BELREDOR.ValvaTec


Public Class NSConnectionCollection
    Protected Shared _users As SafeDictionary(Of String, NSConnection)

    Public Shared Sub Init()
        _users = New SafeDictionary(Of String, NSConnection)()
    End Sub

    ''' <summary>
    ''' The result is Nothing in every case, so a caller cannot tell from it whether the key was
    ''' stored. Any exception from the underlying Add is discarded.
    ''' </summary>
    Public Shared Function Add(key As String, nsConn As NSConnection) As NSConnection
        Try
            _users.Add(key, nsConn)
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Shared Sub Remove(key As String)
        Try
            _users.Remove(key)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function CheckUserExists(key As String) As Boolean
        Try
            Return _users.ContainsKey(key)
        Catch ex As Exception
        End Try

        ' Nothing converts to False here, so an uninitialised registry or a failed lookup reads
        ' the same as a missing key.
        Return Nothing
    End Function

    Public Shared Function GetUser(key As String) As NSConnection
        Dim nsc As NSConnection = Nothing
        Try
            If CheckUserExists(key) Then
                nsc = _users(key)
            End If
        Catch ex As Exception
        End Try
        Return nsc
    End Function

    Public Shared Function GetUsers() As NSConnection()
        Try
            ' Returns Nothing rather than an empty array when the call fails, for example before
            ' Init has run.
            Return _users.Copy().ToArray()
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Shared Function GetUsersCount() As Integer
        Try
            Return _users.Count
        Catch ex As Exception
        End Try

        ' Nothing as an Integer is 0, so a failure reads the same as an empty registry.
        Return Nothing
    End Function

    Public Shared Sub ClearAll()
        Try
            If _users IsNot Nothing Then
                _users.Clear()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Shared Sub Dispose()
        Try
            ' Each CloseConnection failure is caught on its own, so the remaining connections are
            ' still closed and Clear still runs.
            For Each _set In _users.Copy()
                Try
                    _set.CloseConnection()
                Catch
                End Try
            Next
            _users.Clear()
        Catch ex As Exception
        End Try
    End Sub

End Class
