' Implements IOnlineUser by reading and writing online state through gLS database calls and the
' DTO user record. IsSaveToDB is always True, the online-ID lists return Nothing, and status, show
' type and network ID come from the DTO's fields. No method reads the MultiUser argument.
' Exceptions are logged with AppendFile, and a function then returns its type's default value.
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol.client

Public Class DBOnlineUser
    Implements IOnlineUser

    Public ReadOnly Property IsSaveToDB As Boolean Implements IOnlineUser.IsSaveToDB
        Get
            Return True
        End Get
    End Property

    Public Sub UpdateOnline(userID As Long, userKey As String, isOnline As Boolean) Implements IOnlineUser.UpdateOnline
        Try
            gLS.UpdateOnline(userID, userKey, isOnline)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub UpdateUserStatus(userID As Long, status As String) Implements IOnlineUser.UpdateUserStatus
        Try
            gLS.UpdateUserStatus(userID, status)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Function GetNetworkId(onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User, ByRef isTerminalClient As Boolean) As Short Implements IOnlineUser.GetNetworkId
        Try
            Dim ret As Short = 0

            ' A missing record or a missing NetworkID gives 0.
            If dtoU IsNot Nothing AndAlso dtoU.NetworkID.HasValue Then
                ret = CType(dtoU.NetworkID, Short)
            End If

            Return ret
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Callers get Nothing here, not an empty array.
    ''' </summary>
    Public Function GetOnlineUserIDs() As Long() Implements IOnlineUser.GetOnlineUserIDs
        Return Nothing
    End Function


    Function GetDesktopOnlineUserIDs() As Long() Implements IOnlineUser.GetDesktopOnlineUserIDs
        Return Nothing
    End Function

    Public Function GetOnlineUserList(companyID As Long, userID As Long, onlineUserIDs As Long()) As BELREDOR.CALTANIA.DTO.User() Implements IOnlineUser.GetOnlineUserList
        Try
            Return gLS.GetOnlineUserList(companyID, userID, onlineUserIDs)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function


    Public Function GetOnlineUserStatus(onlineU As MultiUser, ByVal dbStatus As String) As String Implements IOnlineUser.GetOnlineUserStatus
        Return dbStatus
    End Function

    Public Function GetOnlineUserStatus(onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User) As String Implements IOnlineUser.GetOnlineUserStatus
        Try
            Dim ret As String

            If dtoU IsNot Nothing Then
                ret = dtoU.Status
            End If

            Return ret
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Public Function GetUserShowType(onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User) As ShowType Implements IOnlineUser.GetUserShowType
        Try
            ' An empty status gives -1. A status that is not a ShowType name or number makes Parse
            ' throw, and so does a null dtoU; the result is then 0.
            Dim ret As ShowType = -1

            If Not String.IsNullOrEmpty(dtoU.Status) Then
                ret = CType([Enum].Parse(GetType(ShowType), dtoU.Status), ShowType)
            End If

            Return ret
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function


    Public Function IsOfflineUser(onlineU As MultiUser, dtoU As BELREDOR.CALTANIA.DTO.User) As Boolean Implements IOnlineUser.IsOfflineUser
        Try
            ' The match on "F" is case-sensitive. A null Status throws, and the function then
            ' returns False.
            Return dtoU.Status.Equals("F")
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Public Function UpdateNetworkID(userID As Long, networkID As Short) As Boolean Implements IOnlineUser.UpdateNetworkID
        Try
            Return gLS.UpdateNetworkID(userID, networkID)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

End Class
