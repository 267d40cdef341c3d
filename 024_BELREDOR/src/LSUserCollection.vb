Imports BELREDOR.OMUser
Imports BELREDOR.ValvaTec

''' <summary>
''' The signed-in users of this server by key (written from its callers, in the way of the peer
''' server's PeerUserCollection), and the users of remote link servers by their key.
''' </summary>
Public Class LSUserCollection
    Private Shared _users As New SafeDictionary(Of String, User)
    Private Shared _remoteUsers As New SafeDictionary(Of String, User)

    Public Shared Sub Add(ByVal key As String, ByVal user As User)
        ' A duplicate key is ignored, so the first user registered under a key stays.
        If Not _users.ContainsKey(key) Then _users.Add(key, user)
    End Sub

    ''' <summary>
    ''' A new MultiUser for a login the contact server accepted; a sync login is a temp user.
    ''' </summary>
    Public Shared Function Add(ByVal companyID As Long, ByVal isSync As Boolean, ByVal userID As Long, ByVal userKey As String,
                               ByVal displayName As String, ByVal registerKey As String, ByVal displayMobileStatusOnline As Boolean) As MultiUser
        Dim newUser As New MultiUser
        Try
            newUser.C_Id = CInt(companyID)
            newUser.IsTempUser = isSync
            newUser.User_Id = userID
            newUser.Key = userKey
            newUser.Display_Name = displayName
            newUser.RegisterKey = registerKey
            newUser.DisplayMobileStatusOnline = displayMobileStatusOnline
            newUser.SetJID()
            AddHandler newUser.StatusChange, AddressOf PluginAction.UserStatusChangeIntoPlugins
            AddHandler newUser.Logout, AddressOf PluginAction.DisconnectUserFromPlugins
            Add(newUser.Key, newUser)
        Catch ex As Exception
            Func.AppendFile("LSUserCollection-Add", ex)
        End Try
        Return newUser
    End Function

    Public Shared Sub Remove(ByVal key As String)
        Try
            _users.Remove(key)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>True when a user of this server has the given User_Id.</summary>
    Public Shared Function CheckUserExists(ByVal userID As Long) As Boolean
        Return GetUserByID(userID) IsNot Nothing
    End Function

    Public Shared Function CheckRemoteUserExists(ByVal key As String) As Boolean
        Return _remoteUsers.ContainsKey(key)
    End Function

    Public Shared Function GetUser(ByVal key As String) As User
        If key IsNot Nothing AndAlso _users.ContainsKey(key) Then Return _users.Item(key)
        Return Nothing
    End Function

    Public Shared Function GetRemoteUser(ByVal key As String) As User
        If key IsNot Nothing AndAlso _remoteUsers.ContainsKey(key) Then Return _remoteUsers.Item(key)
        Return Nothing
    End Function

    Public Shared Function GetUserByID(ByVal userID As Long) As User
        Return GetUsers().FirstOrDefault(Function(u) u.User_Id = userID)
    End Function

    ''' <summary>Case-insensitive, first match wins.</summary>
    Public Shared Function GetUserByName(ByVal name As String) As User
        If name Is Nothing Then Return Nothing
        Return GetMultiUsers().FirstOrDefault(Function(u) String.Equals(u.Display_Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function GetUsers() As User()
        Return _users.Copy.Where(Function(u) Not u.IsTempUser).ToArray
    End Function

    Public Shared Function GetMultiUsers() As MultiUser()
        Return GetUsers().OfType(Of MultiUser).ToArray
    End Function

    Public Shared Function GetTempUsersCount() As Integer
        Return _users.Copy.Where(Function(u) u.IsTempUser).Count
    End Function

    ''' <summary>The User_Id of each user with at least one connection.</summary>
    Public Shared Function GetOnlineUserIDs() As Long()
        Return GetMultiUsers().Where(Function(u) u.UserConnections IsNot Nothing AndAlso u.UserConnections.Count > 0).Select(Function(u) u.User_Id).Distinct.ToArray
    End Function

    ''' <summary>The User_Id of each user with a connection that is no mobile client.</summary>
    Public Shared Function GetDesktopOnlineUserIDs() As Long()
        Return GetMultiUsers().Where(Function(u) u.UserConnections IsNot Nothing AndAlso u.UserConnections.Copy.Any(Function(c) Not c.IsMobileClient)).Select(Function(u) u.User_Id).Distinct.ToArray
    End Function

    ''' <summary>Closes every user's connections and empties the collection.</summary>
    Public Shared Sub Dispose()
        For Each usr As User In _users.Copy
            Try
                usr.CloseConnection()
            Catch
            End Try
        Next
        _users.Clear()
    End Sub
End Class

''' <summary>
''' The connections that have not signed in yet, by session id (written from its callers).
''' </summary>
Public Class UnauthUserCollection
    Private Shared _users As New SafeDictionary(Of String, User)

    Public Shared Sub Init()
        _users.Clear()
    End Sub

    ''' <summary>False when the session id is already taken.</summary>
    Public Shared Function Add(ByVal sessionID As String, ByVal user As User) As Boolean
        If _users.ContainsKey(sessionID) Then Return False
        _users.Add(sessionID, user)
        Return True
    End Function

    Public Shared Sub Remove(ByVal sessionID As String)
        Try
            _users.Remove(sessionID)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function CheckUserExists(ByVal sessionID As String) As Boolean
        Return _users.ContainsKey(sessionID)
    End Function

    ''' <summary>True when a connection waiting for its answer was let in for the user (CSActions.Login_Process).</summary>
    Public Shared Function CheckUserIDExists(ByVal userID As Long) As Boolean
        Return _users.Copy.Any(Function(u) u.User_Id = userID)
    End Function

    Public Shared Function GetUser(ByVal sessionID As String) As User
        If sessionID IsNot Nothing AndAlso _users.ContainsKey(sessionID) Then Return _users.Item(sessionID)
        Return Nothing
    End Function
End Class
