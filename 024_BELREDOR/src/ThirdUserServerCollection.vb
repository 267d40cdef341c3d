Imports BELREDOR.ValvaTec
Imports BELREDOR.Plugin

''' <summary>
''' Shared registry of ThirdUser entries grouped by server ID. Init must run before Add, because
''' _thirdUserServers stays Nothing until then and the dictionary Add call would throw.
''' </summary>
Public Class ThirdUserServerCollection
    Protected Shared _thirdUserServers As SafeDictionary(Of Long, ThirdUserServer)
    ''' <summary>
    ''' Held by Add and RemoveUser so that checking for a server and then creating it, or removing a
    ''' user and then dropping an empty server, cannot interleave; Remove, the lookups and ClearAll
    ''' do not take it.
    ''' </summary>
    Private Shared ReadOnly _lock As Object = New Object()

    Public Shared Sub Init()
        _thirdUserServers = New SafeDictionary(Of Long, ThirdUserServer)()
    End Sub

    ''' <summary>
    ''' The server entry is created on the first user for that ID. A user whose RemoteServerUserID
    ''' is already in the list is silently ignored, so adding remote user 10 twice to server 5
    ''' leaves one entry.
    ''' </summary>
    Public Shared Sub Add(ByVal serverID As Long, ByVal U As ThirdUser)
        Dim _thirdUserServer As ThirdUserServer
        SyncLock _lock
            _thirdUserServer = GetThirdUserServer(serverID)
            If _thirdUserServer Is Nothing Then
                _thirdUserServer = New ThirdUserServer()
                _thirdUserServer.AddUser(U)
                _thirdUserServers.Add(serverID, _thirdUserServer)
            Else
                _thirdUserServer.AddUser(U)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Any exception from the dictionary removal is swallowed, so a failed removal passes
    ''' unnoticed.
    ''' </summary>
    Public Shared Sub Remove(ByVal serverID As Long)
        Try
            _thirdUserServers.Remove(serverID)
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops the whole server entry once its last user is gone. For example, with users 10 and 11
    ''' on server 5, removing 10 keeps the server and then removing 11 removes server 5.
    ''' </summary>
    Public Shared Sub RemoveUser(ByVal serverID As Long, ByVal remoteUserID As Long)
        Try
            SyncLock _lock
                Dim _thirdUserServer As ThirdUserServer = GetThirdUserServer(serverID)
                If _thirdUserServer IsNot Nothing Then
                    Dim un_user = _thirdUserServer.GetUser(remoteUserID)
                    _thirdUserServer.RemoveUser(remoteUserID)
                    If _thirdUserServer.UserList.Count = 0 Then
                        Remove(serverID)
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            ' Unlike the lookups, failures here are logged rather than silently ignored.
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any exception from the indexer yields Nothing, so callers test for Nothing instead of
    ''' catching.
    ''' </summary>
    Public Shared Function GetThirdUserServer(ByVal serverID As Long) As ThirdUserServer
        Dim _thirdUserServer As ThirdUserServer = Nothing
        Try
            _thirdUserServer = _thirdUserServers(serverID)
        Catch e As Exception
        End Try
        Return _thirdUserServer
    End Function

    ''' <summary>
    ''' Two-level lookup that returns Nothing when either the server or the user is absent.
    ''' </summary>
    Public Shared Function GetThirdUser(ByVal serverID As Long, ByVal remoteUserID As Long) As ThirdUser
        Dim _thirdUser As ThirdUser = Nothing
        Try
            Dim _thirdUserServer As ThirdUserServer = _thirdUserServers(serverID)
            If _thirdUserServer IsNot Nothing Then
                _thirdUser = _thirdUserServer.GetUser(remoteUserID)
            End If
        Catch e As Exception
        End Try
        Return _thirdUser
    End Function

    Public Shared Function GetThirdUserByName(ByVal serverID As Long, ByVal remoteUserName As String) As ThirdUser
        Dim _thirdUser As ThirdUser = Nothing
        Try
            Dim _thirdUserServer As ThirdUserServer = _thirdUserServers(serverID)
            If _thirdUserServer IsNot Nothing Then
                _thirdUser = _thirdUserServer.GetUserByName(remoteUserName)
            End If
        Catch e As Exception
        End Try
        Return _thirdUser
    End Function

    ''' <summary>
    ''' Matches against LocalDisplayName, which falls back to DisplayName, so a user without a local
    ''' name is also found by its remote display name.
    ''' </summary>
    Public Shared Function GetThirdUserByLocalName(ByVal serverID As Long, ByVal remoteUserName As String) As ThirdUser
        Dim _thirdUser As ThirdUser = Nothing
        Try
            Dim _thirdUserServer As ThirdUserServer = _thirdUserServers(serverID)
            If _thirdUserServer IsNot Nothing Then
                _thirdUser = _thirdUserServer.GetUserByLocalName(remoteUserName)
            End If
        Catch e As Exception
        End Try
        Return _thirdUser
    End Function

    ''' <summary>
    ''' The dictionary stays allocated after clearing, so Add still works without another Init;
    ''' Dispose does the same.
    ''' </summary>
    Public Shared Sub ClearAll()
        If _thirdUserServers IsNot Nothing Then
            _thirdUserServers.Clear()
        End If
    End Sub

    Public Shared Sub Dispose()
        If _thirdUserServers IsNot Nothing Then
            _thirdUserServers.Clear()
        End If
    End Sub


End Class


''' <summary>
''' Holds the users of one server. The list itself is not synchronised, so callers outside the
''' collection's lock share it unguarded.
''' </summary>
Public Class ThirdUserServer
    Public UserList As List(Of ThirdUser)

    Public Sub New()
        UserList = New List(Of ThirdUser)()
    End Sub

    Public Sub AddUser(ByVal U As ThirdUser)
        ' Uniqueness is kept by RemoteServerUserID only; different users may share a display name,
        ' and the name lookups then return the first match.
        If Not UserList.Exists(Function(_u) _u.RemoteServerUserID = U.RemoteServerUserID) Then
            UserList.Add(U)
        End If
    End Sub

    Public Sub RemoveUser(ByVal remoteUserID As Long)
        ' Because AddUser keeps IDs unique, at most one entry can match here.
        Dim _u As ThirdUser = UserList.Where(Function(_user) _user.RemoteServerUserID = remoteUserID).FirstOrDefault()
        If _u IsNot Nothing Then
            UserList.Remove(_u)
        End If
    End Sub

    Public Function GetUser(ByVal remoteUserID As Long) As ThirdUser
        Return UserList.Where(Function(_u) _u.RemoteServerUserID = remoteUserID).FirstOrDefault()
    End Function

    Public Function GetUserByName(ByVal displayName As String) As ThirdUser
        Return UserList.Where(Function(_u) _u.DisplayName = displayName).FirstOrDefault()
    End Function

    Public Function GetUserByLocalName(ByVal displayName As String) As ThirdUser
        Return UserList.Where(Function(_u) _u.LocalDisplayName = displayName).FirstOrDefault()
    End Function
End Class

Public Class ThirdUser
    Public Property RemoteServerUserID As Long
    Public Property LocalServerUserID As Long
    Public Property DisplayName As String
    Private _localDisplayName As String
    ''' <summary>
    ''' The getter falls back to DisplayName when no local name has been set or it is empty. Setting
    ''' "" therefore makes the getter return DisplayName again.
    ''' </summary>
    Public Property LocalDisplayName() As String
        Get
            Dim Result As String
            If (Not String.IsNullOrEmpty(_localDisplayName)) Then
                Result = _localDisplayName
            Else
                Result = DisplayName
            End If
            Return Result
        End Get
        Set(value As String)
            _localDisplayName = value
        End Set
    End Property
    Public Property LoginName As String
    Public Property JKey As BELREDOR.Packet.Jid

End Class
