' Keeps one process-wide registry of group chat rooms, keyed by the bare JID that a presence or
' message is addressed to. Add creates a room on its first presence, where the first user becomes
' owner, or adds a user to the room that already exists. Every call to Add refreshes the room's
' LastMessageTime. RemoveUser drops members and removes the whole room once it is empty or once an
' owner leaves before any message. RemoveExpiredGroupChats retires rooms idle for more than 30
' minutes through MUCGroupChat.MessageTimerElapsed, which lists their key as expired until Add
' recreates the room. Init must run before any Add.
Imports System.Drawing
Imports BELREDOR
Imports BELREDOR.Packet

Public Class MUCCollection
    Private Shared _groupChat As ValvaTec.SafeDictionary(Of String, MUCGroupChat)
    ''' <summary>
    ''' Each Add sets this to True, and Remove recomputes it from the room count; nothing else
    ''' changes it.
    ''' </summary>
    Private Shared _hasGroupChat As Boolean
    ''' <summary>
    ''' Keys of rooms retired for idleness. A key leaves this list when Add recreates that room or
    ''' when RemoveAllExpiredGroupChat empties the list.
    ''' </summary>
    Private Shared _expiredGroupChat As List(Of String)

    Public Shared ReadOnly Property HasUsers As Boolean
        Get
            Return _hasGroupChat
        End Get
    End Property

    ''' <summary>
    ''' Must run before Add. Until then, lookups fall into their catch blocks and report no room,
    ''' but inserting into the missing dictionary throws NullReferenceException.
    ''' </summary>
    Public Shared Sub Init()
        _groupChat = New ValvaTec.SafeDictionary(Of String, MUCGroupChat)
        _expiredGroupChat = New List(Of String)
    End Sub

    ''' <summary>
    ''' Guards room creation, member removal and the user checks. Add(msg), GetGroupChat and the
    ''' expired-key list are used without it.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object

    ''' <summary>
    ''' Joins without plugin metadata. The empty title makes the full overload skip PluginID, Title,
    ''' Subject and Icon, and amOwner and isRSSingleChat stay False.
    ''' </summary>
    Public Shared Function Add(cID As Long, pre As protocol.client.Presence, ukey As Jid, Optional remoteServerID As Long = 0, Optional parentUID As Long = 0, Optional userName As String = "") As MUCGroupChat
        Return Add(cID, pre, ukey, String.Empty, String.Empty, String.Empty, Nothing, remoteServerID:=remoteServerID, parentUID:=parentUID, userName:=userName)
    End Function

    Public Shared Function Add(cID As Long, pre As protocol.client.Presence, ukey As Jid, pluginID As String, title As String, subject As String, icon As Image, Optional amOwner As Boolean = False, Optional isRSSingleChat As Boolean = False, Optional remoteServerID As Long = 0, Optional parentUID As Long = 0, Optional userName As String = "") As MUCGroupChat
        Dim gChat As MUCGroupChat
        ' The room key is the bare JID of the presence target; its resource part later becomes the
        ' member's DisplayName.
        Dim gkey As String = pre.To.BareJid.ToString
        SyncLock _lock
            ' Lookup and insert happen under one lock, so two first joins running at the same time
            ' cannot both create the room.
            gChat = GetGroupChat(gkey)
            If gChat Is Nothing Then
                gChat = New MUCGroupChat
                gChat.Key = gkey
                gChat.CId = cID
                gChat.IsRSSingleChat = isRSSingleChat
                If isRSSingleChat Then gChat.RemoteServerID = remoteServerID

                ' A recreated room is no longer treated as expired.
                RemoveExpiredGroupChat(gkey)

                If Not String.IsNullOrEmpty(title) Then
                    gChat.PluginID = pluginID
                    gChat.Title = title
                    gChat.Subject = subject
                    gChat.Icon = icon
                End If

                ' The creating user is flagged as owner; users who join later, in the Else branch,
                ' are not.
                gChat.AddUser(ukey, pre, True, remoteServerID, parentUID, userName)
                _groupChat.Add(gkey, gChat)
            Else
                gChat.AddUser(ukey, pre, False, remoteServerID, parentUID, userName)
            End If

            If amOwner Then
                ' CLng needs the user part of ukey to be numeric, or an InvalidCastException
                ' propagates out of Add.
                gChat.OwnerUserID = CLng(ukey.User)
            End If

            gChat.ResetMessageTimer()

            _hasGroupChat = True
        End SyncLock

        Return gChat
    End Function

    ''' <summary>
    ''' Runs without the lock. A message for an unknown room is dropped; otherwise it raises that
    ''' room's MessageCount and refreshes its LastMessageTime.
    ''' </summary>
    Public Shared Sub Add(msg As protocol.client.Message)
        Dim gChat As MUCGroupChat
        Dim gkey As String = msg.To.BareJid.ToString
        gChat = GetGroupChat(gkey)
        If gChat IsNot Nothing Then
            gChat.AddMessage(msg)
        End If
    End Sub

    Public Shared Sub Remove(key As String)
        Try
            Dim gChat As MUCGroupChat = GetGroupChat(key)
            ' Called for rooms retired by MessageTimerElapsed as well as for emptied ones.
            ' _hasGroupChat turns False only when the last room goes.
            If gChat IsNot Nothing Then gChat.StopMessageTimer()
            SyncLock _lock
                _groupChat.Remove(key)
                _hasGroupChat = _groupChat.Count > 0
            End SyncLock
        Catch ex As Exception
            AppendLog("*** Error in MUCCollection-Remove", ex)
        End Try
    End Sub

    Public Shared Sub RemoveUser(key As String, ukey As String, Optional name As String = "")
        Try
            RemoveUser(GetGroupChat(key), ukey, name)
        Catch ex As Exception
            AppendLog("*** Error in MUCCollection-RemoveUser", ex)
        End Try
    End Sub

    Public Shared Sub RemoveUser(mucGroupChat As MUCGroupChat, ukey As String, Optional name As String = "")
        Try
            Dim isOwner As Boolean

            If mucGroupChat IsNot Nothing Then
                SyncLock _lock
                    ' The owner flag is read before removal, while the user is still in the list (an empty name names no one).
                    Dim user As MUCUser = mucGroupChat.UserList.Where(Function(_u As MUCUser) (_u.UserKey = ukey OrElse (name <> "" AndAlso _u.DisplayName = name))).FirstOrDefault

                    If user IsNot Nothing Then
                        isOwner = user.IsOwner
                    End If

                    ' Key and name are removed independently. If ukey matches one member and name
                    ' matches another, both leave, while the owner flag comes only from the first
                    ' match found above.
                    If Not String.IsNullOrEmpty(ukey) Then
                        mucGroupChat.RemoveUser(ukey)
                    End If

                    If Not String.IsNullOrEmpty(name) Then
                        mucGroupChat.RemoveUserByName(name)
                    End If
                End SyncLock

                ' Checked outside the lock. Example: the owner leaves while two guests remain and
                ' MessageCount is 0, so the whole room is removed; had one message arrived, the
                ' room would stay with the guests.
                If mucGroupChat.UserList.Count = 0 OrElse (isOwner AndAlso mucGroupChat.MessageCount = 0) Then
                    Remove(mucGroupChat.Key)
                End If
            End If
        Catch ex As Exception
            modCommon.AppendLog("*** Error in MUCCollection-RemoveUser", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The display name is checked first; the login user name is tried only when one is given.
    ''' </summary>
    Public Shared Function CheckUserExists(key As String, name As String, Optional userName As String = "") As Boolean
        Try
            Dim gChat As MUCGroupChat
            SyncLock _lock
                gChat = GetGroupChat(key)
                If gChat IsNot Nothing Then
                    If gChat.CheckUserExistsByName(name) Then
                        Return True
                    ElseIf Not String.IsNullOrEmpty(userName) AndAlso gChat.CheckUserExistsByUserName(userName) Then
                        Return True
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            AppendLog(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the login name of the member shown under the given display name, or an empty string
    ''' when the room or member is missing or a lookup throws.
    ''' </summary>
    Public Shared Function GetUserLoginName(key As String, name As String, Optional userName As String = "") As String
        Try
            Dim gChat As MUCGroupChat = GetGroupChat(key)
            If gChat IsNot Nothing Then
                Dim user As MUCUser = gChat.GetUserByName(name)

                If user IsNot Nothing Then
                    Return user.UserName
                End If
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Falls through to the Boolean default, False, when the room is unknown or the check throws.
    ''' </summary>
    Public Shared Function CheckRemoteServerIDExists(key As String, remoteServerID As Long) As Boolean
        Try
            Dim gChat As MUCGroupChat = GetGroupChat(key)
            If gChat IsNot Nothing Then
                Return gChat.CheckRemoteServerIDExists(remoteServerID)
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' Errors, including calls made before Init, are swallowed and yield False.
    ''' </summary>
    Public Shared Function CheckGroupChatExists(key As String) As Boolean
        Try
            Return _groupChat.ContainsKey(key)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Any exception from the exists check or the indexer is swallowed and Nothing is returned, so
    ''' callers only ever test for Nothing.
    ''' </summary>
    Public Shared Function GetGroupChat(key As String) As MUCGroupChat
        Dim gChat As MUCGroupChat = Nothing
        Try
            If CheckGroupChatExists(key) Then
                gChat = _groupChat(key)
            End If
        Catch ex As Exception
        End Try
        Return gChat
    End Function

    ''' <summary>
    ''' Returns Nothing before Init, which RemoveExpiredGroupChats checks for.
    ''' </summary>
    Public Shared Function GetGroupChats() As MUCGroupChat()
        If _groupChat Is Nothing Then
            Return Nothing
        Else
            Return _groupChat.Copy
        End If
    End Function

    Public Shared Function GetGroupChatCounts() As Integer
        If _groupChat Is Nothing Then
            Return 0
        Else
            Return _groupChat.Count
        End If
    End Function

    Public Shared Sub RemoveExpiredGroupChats()
        Try
            Dim gChats As MUCGroupChat() = MUCCollection.GetGroupChats

            If gChats Is Nothing OrElse gChats.Count = 0 Then
                Return
            End If

            For Each gchat As MUCGroupChat In gChats
                ' A room whose LastMessageTime (its last join or message) is more than 30 minutes
                ' old is cleared, removed from the collection and listed as expired.
                If DateDiff(DateInterval.Minute, gchat.LastMessageTime, Now) > 30 Then
                    gchat.MessageTimerElapsed()
                End If
            Next
        Catch ex As Exception
            AppendLog("*** Error in RemoveUserFromMUC", ex)
        End Try
    End Sub

    Public Shared Sub AddExpiredGroupChat(key As String)
        Try
            ' A key that is already listed is not added again.
            If Not CheckExpiredGroupChatExists(key) Then
                _expiredGroupChat.Add(key)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveExpiredGroupChat(key As String)
        Try
            If CheckExpiredGroupChatExists(key) Then
                _expiredGroupChat.Remove(key)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function CheckExpiredGroupChatExists(key As String) As Boolean
        Try
            Return _expiredGroupChat.Contains(key)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub RemoveAllExpiredGroupChat(key As String)
        Try
            _expiredGroupChat.Clear()
        Catch ex As Exception
        End Try
    End Sub

End Class
