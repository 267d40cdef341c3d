' Numbered commands for exchanges with a remote server. The values run from 1 to 31 with no gaps.
' Several commands pair a request with a Return member numbered one above it, for example
' GetLocalUsers as 18 and GetLocalUsersReturn as 19.
Namespace BELREDOR.Plugin
Public Enum RemoteServerCmd
    ''' <summary>
    ''' No member has the value 0, so an uninitialised RemoteServerCmd matches no named command.
    ''' </summary>
    ReConnect = 1
    NewServerConnect = 2
    RemoteServerDetails = 3
    RemoteServerDetailsReturn = 4
    RemoteServerDetailsReturnUpdate = 5
    RSDetailsResponse = 6
    RSDetailsResponseReturn = 7
    SendRemoteServerDetails = 8
    SendRemoteServerDetailsReturn = 9
    NewUserAvailable = 10
    RefreshRemoteServerDetails = 11
    DeleteRemoteServer = 12
    ConnectDisconnectAll = 13
    DisconnectAllClients = 14
    ServerUserProfiles = 15
    ServerSingleUserProfile = 16
    CheckRSExists = 17
    GetLocalUsers = 18
    GetLocalUsersReturn = 19
    SendLocalUsers = 20
    SendLocalUsersReturn = 21
    SyncLocalUsers = 22
    RemoteServerDetails_ResponseConfirm = 23
    RemoveRemoteServer = 24
    RemoveRemoteServers = 25
    CheckRSExistsForDelete = 26
    GetUserProfileFile = 27
    Create_chat = 28
    Invite_user = 29
    check_file_exists = 30
    Remove_from_collection = 31

End Enum
End Namespace
