' Process-wide registry of ClusterLS links keyed by integer, held in a shared SafeDictionary. Init
' must run before any other member, since the dictionary is created only there. Add, Remove and
' RemoveLinkservers keep _hasLinkservers in step and stop a link's reconnect timer before dropping
' it.
Imports BELREDOR.ValvaTec

Public Class ClusterLSCollection
    Private Shared _linkservers As SafeDictionary(Of Integer, ClusterLS)
    Private Shared _hasLinkservers As Boolean

    Public Shared ReadOnly Property HasLinkservers As Boolean
        Get
            Return _hasLinkservers
        End Get
    End Property

    Public Shared Sub Init()
        _linkservers = New SafeDictionary(Of Integer, ClusterLS)
    End Sub

    ''' <summary>
    ''' Adding an existing key stops the old link's timer and replaces it. Errors, including calls
    ''' before Init, are swallowed.
    ''' </summary>
    Public Shared Sub Add(ByVal key As Integer, ByVal linkserver As ClusterLS)
        Try
            Remove(key)
            _linkservers.Add(key, linkserver)
            _hasLinkservers = True
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As Integer)
        Try
            If _linkservers.ContainsKey(key) Then
                _linkservers(key).LSTimerStop()
                _linkservers.Remove(key)
            End If
            _hasLinkservers = _linkservers.Count > 0
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function CheckLinkserverExists(ByVal key As Integer) As Boolean
        Return _linkservers.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Any lookup exception is swallowed, and Nothing is returned.
    ''' </summary>
    Public Shared Function GetLinkserver(ByVal key As Integer) As ClusterLS
        Dim linkserver As ClusterLS = Nothing
        Try
            linkserver = _linkservers(key)
        Catch ex As Exception
        End Try
        Return linkserver
    End Function

    Public Shared Function GetLinkservers() As ClusterLS()
        Return _linkservers.Copy
    End Function

    Public Shared Function GetUsersCount() As Integer
        Return _linkservers.Count
    End Function

    Public Shared Sub RemoveLinkservers()
        ' Timers are stopped on a snapshot, and a failure on one link does not stop the loop.
        Dim arr() As ClusterLS = _linkservers.Copy()
        For Each u As ClusterLS In arr
            Try
                u.LSTimerStop()
            Catch
            End Try
        Next
        _linkservers.Clear()
        _hasLinkservers = False
    End Sub
End Class
