Imports BELREDOR.Packet
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.ValvaTec

''' <summary>
''' Implements IOnlineUser from the in-memory LSUserCollection and reports that nothing is saved to
''' the database.
''' </summary>
Public Class CollectionOnlineUser
    Implements IOnlineUser
    Public ReadOnly Property IsSaveToDB As Boolean Implements IOnlineUser.IsSaveToDB
        Get
            Return False
        End Get
    End Property

    Public Sub UpdateOnline(userID As Long, userKey As String, isOnline As Boolean) Implements IOnlineUser.UpdateOnline

    End Sub

    Public Sub UpdateUserStatus(userID As Long, status As String) Implements IOnlineUser.UpdateUserStatus

    End Sub

    ''' <summary>
    ''' A missing online entry yields network ID 0 and a non-terminal client. If an exception is
    ''' logged, the function also returns 0.
    ''' </summary>
    Public Function GetNetworkId(onlineU As MultiUser, dtoU As User, ByRef isTerminalClient As Boolean) As Short Implements IOnlineUser.GetNetworkId
        Try
            Dim networkId As Short = 0
            isTerminalClient = False
            If onlineU IsNot Nothing Then
                networkId = onlineU.NetworkID
                isTerminalClient = onlineU.IsTerminalClient
            End If
            Return networkId
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Public Function GetOnlineUserIDs() As Long() Implements IOnlineUser.GetOnlineUserIDs
        Return LSUserCollection.GetOnlineUserIDs
    End Function

    Public Function GetDesktopOnlineUserIDs() As Long() Implements IOnlineUser.GetDesktopOnlineUserIDs
        Return LSUserCollection.GetDesktopOnlineUserIDs
    End Function

    ''' <summary>
    ''' Lists every collected user except the caller and those whose status is Offline. Each entry
    ''' is cast to MultiUser, and a NONE status becomes an empty string while other statuses become
    ''' their enum name. If an exception is logged, the result is Nothing.
    ''' </summary>
    Public Function GetOnlineUserList(companyID As Long, userID As Long, onlineUserIDs() As Long) As User() Implements IOnlineUser.GetOnlineUserList
        Try
            Return (From u In LSUserCollection.GetUsers Where u.User_Id <> userID AndAlso CType(u, MultiUser).UserStatus <> protocol.client.ShowType.Offline _
                       Select New User() With {
                           .UserID = u.User_Id,
                           .UserKey = u.Key,
                           .DisplayName = CType(u, MultiUser).Display_Name,
                           .Status = IIf(CType(u, MultiUser).UserStatus = protocol.client.ShowType.NONE, "", CType(u, MultiUser).UserStatus.ToString),
                           .RemoteServerID = CType(u, MultiUser).RemoteServerID
                           }).ToArray
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the overload below with a new empty User.
    ''' </summary>
    Public Function GetOnlineUserStatus(onlineU As MultiUser, dbStatus As String) As String Implements IOnlineUser.GetOnlineUserStatus
        Return GetOnlineUserStatus(onlineU, New User)
    End Function

    ''' <summary>
    ''' A missing online entry gives "F". A NONE status gives an empty string, and any other status
    ''' gives its enum name.
    ''' </summary>
    Public Function GetOnlineUserStatus(onlineU As MultiUser, dtoU As User) As String Implements IOnlineUser.GetOnlineUserStatus
        Dim showType As String = String.Empty
        Try
            If Not Equals(onlineU, Nothing) Then
                If Not onlineU.UserStatus = protocol.client.ShowType.NONE Then
                    showType = onlineU.UserStatus.ToString
                End If
            Else
                showType = "F"
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try

        Return showType
    End Function

    ''' <summary>
    ''' When onlineU is Nothing, nothing is returned explicitly, so the caller gets the enum's
    ''' default value.
    ''' </summary>
    Public Function GetUserShowType(onlineU As MultiUser, dtoU As User) As protocol.client.ShowType Implements IOnlineUser.GetUserShowType
        Try
            If Not Equals(onlineU, Nothing) Then
                Return onlineU.UserStatus
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts a user as offline when there is no online entry or the status is Offline or Delete.
    ''' If an exception is logged, the result is False.
    ''' </summary>
    Public Function IsOfflineUser(onlineU As MultiUser, dtoU As User) As Boolean Implements IOnlineUser.IsOfflineUser
        Try
            Return Equals(onlineU, Nothing) OrElse onlineU.UserStatus = protocol.client.ShowType.Offline OrElse onlineU.UserStatus = protocol.client.ShowType.Delete
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Public Function UpdateNetworkID(userID As Long, networkID As Short) As Boolean Implements IOnlineUser.UpdateNetworkID
        Return True
    End Function

End Class
