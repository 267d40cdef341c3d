Namespace BELREDOR.Plugin
''' <summary>
''' Values start at 1, so an unset RemoteServerCmd (0) matches no member. Each value is explicit, so
''' reordering members leaves the numbers unchanged.
''' </summary>
Public Enum RemoteServerCmd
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

End Enum
End Namespace
