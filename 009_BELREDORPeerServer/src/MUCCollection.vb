' Tracks multi-user chat rooms in process-wide shared state, keyed by the bare JID that a presence
' is addressed to. A presence either creates a room, making its sender the owner, or joins an
' existing room, while a message only bumps a counter and restarts a single-shot ten-minute idle
' timer. When that timer fires, the room empties itself, leaves the collection and puts its key on
' an expired list, which a later join for that key clears. Users leaving can also drop a room.
' Init must run before any other member, because every collection here is created there.
#Region "Imports"

Imports System.Linq
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Threading

Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Common

#End Region

''' <summary>
''' * jabber:client:message        XEP 45- - Multi User Chat
''' Thread safe MUCCollection class
''' </summary>
Friend Class MUCCollection

#Region "Private Fields"

    ''' <summary>
    ''' Active rooms keyed by bare room JID; _hasGroupChat is set by Add and recomputed only in
    ''' Remove.
    ''' </summary>
    Private Shared _groupChat As SafeDictionary(Of String, MUCGroupChat)
    Private Shared _hasGroupChat As Boolean

    ''' <summary>
    ''' Keys of rooms closed by their idle timer; a key is held here only while no active room has
    ''' it.
    ''' </summary>
    Private Shared _expiredGroupChat As List(Of String)

    ''' <summary>
    ''' Guards the check-then-act sequences below; VB SyncLock is re-entrant, so nested locking from
    ''' RemoveUser into Remove does not deadlock.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Reports whether any room exists, not whether rooms have users.
    ''' </summary>
    Public Shared ReadOnly Property HasUsers() As Boolean
        Get
            Return _hasGroupChat
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Shared Sub Init()
        _groupChat = New SafeDictionary(Of String, MUCGroupChat)()
        _expiredGroupChat = New List(Of String)()
    End Sub

    ''' <summary>
    ''' jabber:client:presence
    ''' </summary>
    Public Shared Function Add(pre As Presence, ukey As Jid) As MUCGroupChat
        Return Add(pre, ukey, "", "", "")
    End Function 'Add

    Public Shared Function Add(pre As Presence, ukey As Jid, pluginID As String, title As String, subject As String) As MUCGroupChat
        ' Rooms are keyed by the bare JID, so all resources of the same room address map to one
        ' entry.
        Dim key As String = pre.To.BareJid.ToString()

        Dim mucGroupChat As MUCGroupChat
        SyncLock _lock
            ' Lookup and creation run under one lock so two simultaneous first joins cannot both
            ' create the room.
            mucGroupChat = GetGroupChat(key)
            If mucGroupChat Is Nothing Then
                mucGroupChat = New MUCGroupChat()
                mucGroupChat.Key = key

                ' Rejoining an expired key revives it, so the key stops counting as expired.
                RemoveExpiredGroupChat(key)

                ' Room details are kept only when a title is given; the short overload passes "",
                ' so it never produces a fixed room.
                If Not String.IsNullOrEmpty(title) Then
                    mucGroupChat.PluginID = pluginID
                    mucGroupChat.Title = title
                    mucGroupChat.Subject = subject
                End If
                ' The creating user is the owner; later joiners are added as non-owners.
                mucGroupChat.AddUser(ukey, pre, True)
                _groupChat.Add(key, mucGroupChat)
            Else
                mucGroupChat.AddUser(ukey, pre, False)
            End If
            _hasGroupChat = True
        End SyncLock

        Return mucGroupChat
    End Function 'Add

    ''' <summary>
    ''' jabber:client:message
    ''' </summary>
    Public Shared Sub Add(msg As Message)
        ' Runs without the collection lock; a message to an unknown room is silently ignored.
        Dim mucGroupChat As MUCGroupChat = GetGroupChat(msg.To.BareJid.ToString())
        If mucGroupChat IsNot Nothing Then
            mucGroupChat.AddMessage(msg)
        End If
    End Sub 'Add

    Public Shared Sub Remove(key As String)
        Try
            SyncLock _lock
                Dim mucGroupChat As MUCGroupChat = GetGroupChat(key)
                If mucGroupChat IsNot Nothing Then
                    ' Stopping first keeps the idle timer from firing on a room that is already
                    ' gone.
                    mucGroupChat.StopMessageTimer()
                End If

                _groupChat.Remove(key)
                _hasGroupChat = _groupChat.Count > 0
            End SyncLock
        Catch ex As Exception
            Common.Func.LogData("*** Error in MUCCollection-Remove", ex)
        End Try
    End Sub 'Remove

    Public Shared Sub RemoveUser(key As String, ukey As String)
        Try
            RemoveUser(GetGroupChat(key), ukey)
        Catch ex As Exception
            Common.Func.LogData("*** Error in MUCCollection-RemoveUser", ex)
        End Try
    End Sub 'RemoveUser

    Public Shared Sub RemoveUser(mucGroupChat As MUCGroupChat, ukey As String)
        Dim isOwner As Boolean
        Try
            If mucGroupChat IsNot Nothing Then
                SyncLock _lock
                    ' The owner flag must be read before the user is removed, since the user can
                    ' no longer be found afterwards.
                    Dim userItem As MUCUser = (From _u In mucGroupChat.UserList Where (_u.UserKey = ukey)).FirstOrDefault()
                    If userItem IsNot Nothing Then
                        isOwner = userItem.IsOwner
                    End If
                    mucGroupChat.RemoveUser(ukey)

                    ' Example: the owner leaves with three users left; if MessageCount is 0 the
                    ' room is dropped, and if it is 2 the room stays.
                    If mucGroupChat.UserList.Count = 0 OrElse (isOwner AndAlso mucGroupChat.MessageCount = 0) Then
                        Remove(mucGroupChat.Key)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Common.Func.LogData("*** Error in MUCCollection-RemoveUser", ex)
        End Try
    End Sub 'RemoveUser

    Public Shared Function CheckGroupChatExists(key As String) As Boolean
        Return _groupChat.ContainsKey(key)
    End Function 'CheckGroupChatExists

    Public Shared Function GetGroupChat(key As String) As MUCGroupChat
        Dim mucGroupChat As MUCGroupChat = Nothing
        Try
            ' Any exception, including an uninitialized dictionary, is swallowed and yields
            ' Nothing.
            If CheckGroupChatExists(key) Then
                mucGroupChat = _groupChat(key)
            End If
        Catch ex As Exception
        End Try
        Return mucGroupChat
    End Function 'GetGroupChat

    Public Shared Function GetGroupChats() As MUCGroupChat()
        Return _groupChat.Copy()
    End Function 'GetGroupChats

    Public Shared Function GetGroupChatCounts() As Integer
        Return _groupChat.Count()
    End Function 'GetGroupChatCounts

    Public Shared Sub AddExpiredGroupChat(key As String)
        Try
            SyncLock _lock
                ' Only keys with no active room and no existing expired entry are added, so the
                ' list holds no duplicates.
                If Not CheckExpiredGroupChatExists(key) AndAlso Not CheckGroupChatExists(key) Then
                    _expiredGroupChat.Add(key)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub 'AddExpiredGroupChat

    Public Shared Sub RemoveExpiredGroupChat(key As String)
        Try
            SyncLock _lock
                If CheckExpiredGroupChatExists(key) Then
                    _expiredGroupChat.Remove(key)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub 'RemoveExpiredGroupChat

    Public Shared Function CheckExpiredGroupChatExists(key As String) As Boolean
        Try
            Return _expiredGroupChat.Contains(key)
        Catch ex As Exception
        End Try
        Return False
    End Function 'CheckExpiredGroupChatExists

    Public Shared Sub RemoveAllExpiredGroupChat(key As String)
        Try
            SyncLock _lock
                ' Clears every expired key, whatever key is passed.
                _expiredGroupChat.Clear()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub 'RemoveAllExpiredGroupChat

#End Region

End Class 'MUCCollection

Friend Class MUCGroupChat

#Region "Private Fields"

    Private _messageTimer As System.Timers.Timer
    Private _subject As String
    Private _pluginID As String

    ''' <summary>
    ''' Shared, so user-list changes in all rooms are serialized on one lock.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

#End Region

#Region "Public Properties"

    Public Key As String
    Public IsFixedRoom As Boolean 'Not time limit
    Public Title As String
    Public UserList As List(Of MUCUser)
    Public MessageList As List(Of Message)
    Public MessageCount As Long
    Public IsSecureChat As Boolean

#End Region

#Region "Public Properties"

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property

    Public Property PluginID() As String
        Get
            Return _pluginID
        End Get
        Set(value As String)
            _pluginID = value
            ' A non-empty plugin ID makes the room fixed, and ResetMessageTimer then never starts
            ' an idle timer.
            IsFixedRoom = Not String.IsNullOrEmpty(value)
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        UserList = New List(Of MUCUser)()
        MessageList = New List(Of Message)()
    End Sub

#End Region

#Region "Public Methods"

    Public Sub AddUser(ukey As Jid, pre As BELREDOR.Packet.protocol.client.Presence, isOwner As Boolean)
        SyncLock _lock
            ' Users are deduplicated by bare JID, so a second resource of the same account does
            ' not add another entry.
            If Not UserList.Exists(Function(u) (u.UserKey = ukey.Bare)) Then
                UserList.Add(New MUCUser(ukey, pre, isOwner))
            End If
        End SyncLock
    End Sub 'AddUser

    Public Sub RemoveUser(ukey As String)
        SyncLock _lock
            Dim userItem As MUCUser = (From _u In UserList Where (_u.UserKey = ukey)).FirstOrDefault()
            If userItem IsNot Nothing Then
                UserList.Remove(userItem)
            End If
        End SyncLock
    End Sub 'RemoveUser

    Public Function GetUsers() As MUCUser()
        Dim _result As MUCUser()

        SyncLock _lock
            ' The upper bound is Count - 1, so an empty list gives a zero-length array; more than
            ' 32768 users would overflow the CShort conversion.
            Dim _list(CShort(UserList.Count - 1)) As MUCUser
            UserList.CopyTo(_list)
            _result = _list
        End SyncLock
        Return _result
    End Function 'GetUsers

    Public Sub AddMessage(msg As Message)
        Try
            ' Only the count changes here; msg is not stored in MessageList.
            MessageCount += 1
            ResetMessageTimer()
        Catch ex As Exception
            Common.Func.LogData("AddMessage", ex)
        End Try
    End Sub 'AddMessage

    Private Sub StartMessageTimer()
        Try
            _messageTimer = New System.Timers.Timer()
            _messageTimer.Enabled = True
            _messageTimer.AutoReset = False
            ' Because AutoReset is False, the timer fires once, 600000 ms after the last start;
            ' the first message creates it.
            _messageTimer.Interval = 600000 '10 min
            AddHandler _messageTimer.Elapsed, AddressOf MessageTimerElapsed
        Catch ex As Exception
            Common.Func.LogData("StartMessageTimer", ex)
        End Try
    End Sub 'StartMessageTimer

    Public Sub ResetMessageTimer()
        Try
            If IsFixedRoom Then
                Return
            End If

            If _messageTimer Is Nothing Then
                StartMessageTimer()
            Else
                _messageTimer.Stop()
                ' Stop then Start restarts the full ten-minute countdown after each message.
                _messageTimer.Start()
            End If
        Catch ex As Exception
            Common.Func.LogData("ResetMessageTimer", ex)
        End Try
    End Sub 'ResetMessageTimer

    ''' <summary>
    ''' Runs on a timer thread; the handler takes no arguments, relying on VB relaxed delegate
    ''' conversion.
    ''' </summary>
    Private Sub MessageTimerElapsed()
        Try
            If _messageTimer Is Nothing Then
                Return
            End If

            StopMessageTimer()

            SyncLock _lock
                UserList.Clear()
            End SyncLock
            MessageCount = 0
            MessageList.Clear()

            ' The room must leave the collection first, because AddExpiredGroupChat skips keys
            ' that still have an active room.
            MUCCollection.Remove(Key)
            MUCCollection.AddExpiredGroupChat(Key)
        Catch ex As Exception
            Common.Func.LogData("MessageTimerElapsed", ex)
        End Try
    End Sub 'MessageTimerElapsed

    Public Sub StopMessageTimer()
        Try
            If _messageTimer Is Nothing Then
                Return
            End If

            _messageTimer.Stop()
            ' The timer object is kept, so a later ResetMessageTimer restarts it instead of
            ' creating a new one.
            _messageTimer.Enabled = False
        Catch ex As Exception
            Common.Func.LogData("StopMessageTimer", ex)
        End Try
    End Sub 'StopMessageTimer

#End Region

End Class 'MUCGroupChat

Friend Class MUCUser

#Region "Public Properties"

    Public UserKey As String
    Public UserJid As Jid
    Public UserPresence As BELREDOR.Packet.protocol.client.Presence
    Public IsOwner As Boolean

#End Region

#Region "Constructor"

    Public Sub New(ukey As Jid, pre As BELREDOR.Packet.protocol.client.Presence, owner As Boolean)
        UserJid = ukey
        ' UserKey holds the bare JID string, and RemoveUser callers must pass that same bare form
        ' to match.
        UserKey = UserJid.Bare
        UserPresence = pre
        IsOwner = owner
    End Sub 'New

#End Region

End Class 'MUCUser
