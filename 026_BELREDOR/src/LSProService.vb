Imports System.ServiceModel

Friend Class LSProService

#Region "LinkServerPro"
    ''' <summary>
    ''' A single client is built in the shared constructor from ProxyHelper's binding and endpoint
    ''' and is reused by every call; nothing here recreates it.
    ''' </summary>
    Shared _lsProAction As LinkServerPro.WebActionClient
    Shared Sub New()
        _lsProAction = New LinkServerPro.WebActionClient(ProxyHelper.GetBinding(), ProxyHelper.GetEndpoint())
    End Sub

    ''' <summary>
    ''' Sends state Other with user ID 0, wrapped as a one-element array.
    ''' </summary>
    Public Shared Sub ChangeUser()
        ChangeUser(LinkServerPro.UserState.Other, 0)
    End Sub
    Public Shared Sub ChangeUser(ByVal cLinkserverState As LinkServerPro.UserState, ByVal userID As Integer)
        Try
            ChangeUser(cLinkserverState, New Integer() {userID})
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Any exception from the service call is caught and dropped, so callers get no sign that a
    ''' notification failed.
    ''' </summary>
    Public Shared Sub ChangeUser(ByVal cLinkserverState As LinkServerPro.UserState, ByVal aUserID As Integer())
        Try
            _lsProAction.ChangeUser(cLinkserverState, aUserID)

        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub RefreshClusterLinkserver(ByVal clusterLinkserverID As Integer, ByVal linkserverUniqueID As Integer, ByVal cLinkserverState As LinkServerPro.ClusterLinkserverState)
        Try
            _lsProAction.RefreshClusterLinkserver(clusterLinkserverID, linkserverUniqueID, cLinkserverState)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Passes 0 for both the cluster link server ID and the unique ID.
    ''' </summary>
    Public Shared Sub RefreshClusterLinkserver(ByVal cLinkserverState As LinkServerPro.ClusterLinkserverState)
        RefreshClusterLinkserver(0, 0, cLinkserverState)
    End Sub

#End Region
End Class
