' Holds one group chat room: its members, message count, last-activity time and optional plugin
' metadata. MUCCollection creates the instances and drives them. It adds members through AddUser,
' counts messages through AddMessage and retires idle rooms through MessageTimerElapsed. Every
' member-list method takes a single lock shared by all rooms, so member operations in different
' rooms run one at a time.
Imports System.Drawing
Imports System.Timers
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet

Public Class MUCGroupChat
    ''' <summary>
    ''' Bare JID of the room, which is also its key in MUCCollection.
    ''' </summary>
    Public Key As String
    Public CId As Long
    Public IsFixedRoom As Boolean
    Public SubjectMessageID As String
    Public Title As String
    Public Icon As Image
    Public UserList As New List(Of MUCUser)
    Public MessageList As New List(Of protocol.client.Message)
    Public MessageCount As Long
    Public IsSecureChat As Boolean
    Public OwnerUserID As Long
    Public LastMessageTime As Date
    Public IsRSSingleChat As Boolean
    Public RemoteServerID As Long '(Used for only RS singlechats)
    Private _messageTimer As Timers.Timer
    Private _subject As String
    Private _pluginID As String

    Public Property Subject As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
            ' The subject message ID is generated on the first set only; later subject changes
            ' keep the same ID.
            If String.IsNullOrEmpty(SubjectMessageID) Then
                SubjectMessageID = LSActions.GetUniqueAlphaNumericID(True, True)
            End If
        End Set
    End Property

    Public Property PluginID As String
        Get
            Return _pluginID
        End Get
        Set(value As String)
            _pluginID = value
            ' A room with a plugin ID counts as fixed; setting an empty ID clears the flag.
            IsFixedRoom = Not String.IsNullOrEmpty(value)
        End Set
    End Property

    ''' <summary>
    ''' Shared rather than per instance, so it serializes user-list access across all rooms.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object

    Public Sub AddUser(ukey As Jid, pre As protocol.client.Presence, isOwner As Boolean, Optional remoteServerID As Long = 0, Optional parentUID As Long = 0, Optional userName As String = "")
        SyncLock _lock
            Dim bRemoteServer As Boolean = pre.HasAttribute("remoteserver")

            ' A remoteserver presence whose nickname belongs to a known local user is downgraded
            ' to a normal join, and the attribute is stripped from the presence object itself.
            If bRemoteServer AndAlso LSUserCollection.GetUserByName(pre.To.Resource) IsNot Nothing Then
                pre.RemoveAttribute("remoteserver")
                bRemoteServer = False
            End If

            ' Local joins are deduplicated by bare key; a repeated join leaves the existing member
            ' and its presence unchanged.
            If Not UserList.Exists(Function(u As MUCUser) u.UserKey = ukey.Bare) AndAlso Not bRemoteServer Then
                UserList.Add(New MUCUser(ukey, pre, isOwner, remoteServerID, parentUID, userName))
            ElseIf bRemoteServer Then
                ' Remote joins are deduplicated by nickname instead, and the stored key is the
                ' bare JID prefixed with TH.
                If Not UserList.Exists(Function(u As MUCUser) u.DisplayName = pre.To.Resource) Then
                    Dim _jid As Jid = modCommon.CreateJID(String.Format("TH{0}", ukey.Bare))
                    UserList.Add(New MUCUser(_jid, pre, isOwner, remoteServerID, parentUID, userName))
                End If
            End If
        End SyncLock
    End Sub

    Public Sub RemoveUser(ukey As String)
        SyncLock _lock
            Dim _user As MUCUser = UserList.Where(Function(_u As MUCUser) _u.UserKey = ukey).FirstOrDefault
            If _user IsNot Nothing Then UserList.Remove(_user)
        End SyncLock
    End Sub

    Public Sub RemoveUserByName(name As String)
        SyncLock _lock
            Dim _user As MUCUser = UserList.Where(Function(_u As MUCUser) _u.DisplayName = name).FirstOrDefault
            If _user IsNot Nothing Then UserList.Remove(_user)
        End SyncLock
    End Sub

    Public Function CheckUserExists(ukey As String) As Boolean
        SyncLock _lock
            Return UserList.Where(Function(_u As MUCUser) _u.UserKey = ukey).Count > 0
        End SyncLock
    End Function

    Public Function CheckUserExistsByName(name As String) As Boolean
        SyncLock _lock
            Return UserList.Where(Function(_u As MUCUser) _u.DisplayName = name).Count > 0
        End SyncLock
    End Function

    Public Function CheckUserExistsByUserName(userName As String) As Boolean
        SyncLock _lock
            Return UserList.Where(Function(_u As MUCUser) _u.UserName = userName).Count > 0
        End SyncLock
    End Function

    Public Function CheckRemoteServerIDExists(remoteServerID As Long) As Boolean
        SyncLock _lock
            If UserList.Count > 0 Then
                ' An empty list falls through to the default False.
                Return UserList.Where(Function(_u As MUCUser) _u.RemoteServerID = remoteServerID).Count > 0
            End If
        End SyncLock
    End Function

    Public Function GetUserByName(name As String) As MUCUser
        SyncLock _lock
            Return UserList.Where(Function(_u As MUCUser) _u.DisplayName = name).FirstOrDefault
        End SyncLock
    End Function

    Public Function GetUsers() As MUCUser()
        Dim _users As MUCUser()
        SyncLock _lock
            ' The upper bound is Count - 1, so an empty list gives a zero-length array. CShort
            ' throws OverflowException beyond 32768 members.
            _users = New MUCUser(CShort(UserList.Count - 1)) {}
            UserList.CopyTo(_users)
        End SyncLock
        Return _users
    End Function

    Public Function GetUsersCount() As Short
        SyncLock _lock
            ' CShort throws OverflowException above 32767 members.
            Return CShort(UserList.Count)
        End SyncLock
    End Function

    Public Function GetUsersLimitExceeds() As Boolean
        ' True from 51 members on; read without the lock.
        Return UserList.Count > 50
    End Function

    Public Sub AddMessage(msg As protocol.client.Message)
        Try
            ' Only MessageCount and LastMessageTime change. MessageCount decides whether an
            ' owner's departure deletes the room.
            MessageCount += 1

            ResetMessageTimer()
        Catch ex As Exception
            Func.AppendFile("AddMessage", ex)
        End Try
    End Sub

    Private Sub StartMessageTimer()
    End Sub

    Public Sub ResetMessageTimer()
        Try
            ' LastMessageTime is the clock that RemoveExpiredGroupChats compares against its
            ' 30-minute limit.
            LastMessageTime = Now
        Catch ex As Exception
            Func.AppendFile("ResetMessageTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the room and removes it from the collection, then records its key as expired. A
    ''' later Add for the same key recreates the room and clears the expired mark.
    ''' </summary>
    Public Sub MessageTimerElapsed()
        Try
            SyncLock _lock
                UserList.Clear()
            End SyncLock
            MessageCount = 0
            MessageList.Clear()
            MUCCollection.Remove(Key)

            MUCCollection.AddExpiredGroupChat(Key)
        Catch ex As Exception
            Func.AppendFile("MessageTimerElapsed", ex)
        End Try
    End Sub

    Public Sub StopMessageTimer()
    End Sub
End Class
