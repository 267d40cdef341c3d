Imports BELREDOR.ValvaTec

''' <summary>
''' The voice calls that ring and have not been answered (written from ASActions): each called
''' user or chat room (by key) holds the calls made to it, and a chat room the ids of the users
''' who declined its call.
''' </summary>
Public Class VoiceCallCollection
    Private Shared _users As New SafeDictionary(Of String, VoiceCallUser)
    Private Shared ReadOnly _lock As New Object

    ''' <summary>A call from fromKey rings at toKey.</summary>
    Public Shared Sub Add(toKey As String, fromKey As String, voiceKey As String, isChatroom As Boolean)
        SyncLock _lock
            Dim u = GetUser(toKey)
            If u Is Nothing Then
                u = New VoiceCallUser With {.Key = toKey}
                _users.Add(toKey, u)
            End If
            u.VoiceCalls.Add(New VoiceCallUserDetail With {.FromKey = fromKey, .VoiceKey = voiceKey, .IsChatroom = isChatroom})
        End SyncLock
    End Sub

    ''' <summary>The call from fromKey stops ringing at userKey (answered or cancelled).</summary>
    Public Shared Sub Remove(userKey As String, fromKey As String, voiceKey As String)
        SyncLock _lock
            Dim u = GetUser(userKey)
            If u Is Nothing Then Return
            u.VoiceCalls.RemoveAll(Function(v) v.FromKey = fromKey AndAlso v.VoiceKey = voiceKey)
            If u.VoiceCalls.Count = 0 Then _users.Remove(userKey)
        End SyncLock
    End Sub

    ''' <summary>A user who goes offline: the calls to and from the user end.</summary>
    Public Shared Sub RemoveVoiceCall(userKey As String)
        SyncLock _lock
            _users.Remove(userKey)
            For Each u In _users.Copy
                u.VoiceCalls.RemoveAll(Function(v) v.FromKey = userKey)
                If u.VoiceCalls.Count = 0 Then _users.Remove(u.Key)
            Next
        End SyncLock
    End Sub

    Public Shared Function GetUser(key As String) As VoiceCallUser
        If key IsNot Nothing AndAlso _users.ContainsKey(key) Then Return _users.Item(key)
        Return Nothing
    End Function

    ''' <summary>The calls ringing in these chat rooms that userID has not declined.</summary>
    Public Shared Function GetUsers(keys As String(), userID As Long) As VoiceCallUser()
        Return _users.Copy.Where(Function(u) keys.Contains(u.Key) AndAlso Not u.DeclinedUsers.Contains(userID)).ToArray
    End Function

    Public Shared Sub AddDeclinedUser(roomKey As String, userKey As String)
        Dim u = GetUser(roomKey)
        If u IsNot Nothing AndAlso Not u.DeclinedUsers.Contains(UserID(userKey)) Then u.DeclinedUsers.Add(UserID(userKey))
    End Sub

    Public Shared Sub RemoveDeclinedUser(roomKey As String, userKey As String)
        Dim u = GetUser(roomKey)
        If u IsNot Nothing Then u.DeclinedUsers.Remove(UserID(userKey))
    End Sub
End Class
