' Keeps a process-wide registry of XUser objects keyed by string, held entirely in shared fields.
' Init must run before any other member, because the dictionary field starts as Nothing. Add
' replaces any user already stored under the same key. Add and Remove keep the HasUsers flag in
' step with the count. Dispose closes every stored connection and then empties the registry.
Imports BELREDOR
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMUser

Public Class SASCollection
    Private Shared _applicationServer As SafeDictionary(Of String, XUser)
    Private Shared _hasApplicationServer As Boolean
    Private Shared _lastKey As String = String.Empty

    Public Shared ReadOnly Property HasUsers As Boolean
        Get
            Return _hasApplicationServer
        End Get
    End Property

    Public Shared Sub Init()
        _applicationServer = New SafeDictionary(Of String, XUser)
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal user As XUser)
        ' A repeated key therefore replaces the earlier user instead of adding a second entry.
        Remove(key)
        _applicationServer.Add(key, user)
        _hasApplicationServer = True
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        If _applicationServer.ContainsKey(key) Then
            _applicationServer.Remove(key)
        End If

        ' This is recomputed even when the key was absent, so HasUsers turns False as soon as the
        ' last entry is removed.
        _hasApplicationServer = (_applicationServer.Count > 0)
    End Sub

    Public Shared Function CheckApplicationServerExists(ByVal key As String) As Boolean
        Return _applicationServer.ContainsKey(key)
    End Function

    Public Shared Function GetApplicationServer(ByVal key As String) As XUser
        Dim user As XUser = Nothing
        Try

            ' Returns Nothing both for an unknown key and for a lookup that throws, because the
            ' Catch swallows the error.
            If CheckApplicationServerExists(key) Then
                user = _applicationServer(key)
            End If
        Catch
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
        ' The loop iterates a copy rather than the live dictionary. A failed close is ignored so
        ' the remaining users are still closed before the registry is cleared.
        For Each lUser As XUser In _applicationServer.Copy
            Try
                lUser.CloseConnection()
            Catch
            End Try
        Next
        _applicationServer.Clear()
        _hasApplicationServer = False
    End Sub
End Class
