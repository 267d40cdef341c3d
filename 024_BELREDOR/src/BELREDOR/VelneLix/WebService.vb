' Declares the WCF service contract that remote callers use to exchange keyed messages, status and
' refresh requests with this server, plus two enums that say how a set of users or a cluster link
' server changed. WCF exposes only the members marked OperationContract.
Imports System.ServiceModel
Imports System.Collections.Generic

Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.CryptoHelper
Imports OM.OMLinkServerDB
Imports BELREDOR.VelneLix.Membership
Namespace BELREDOR.VelneLix
''' <summary>
''' Values run from 0 to 3 in declaration order, and callers send these numbers, so inserting or
''' reordering members changes their meaning.
''' </summary>
Public Enum UserState
    NewUser = 0
    UpdateUser
    DeleteUser
    Other
End Enum

Public Enum ClusterLinkserverState
    NewClusterLinkserver = 0
    UpdateClusterLinkserver
    DeleteClusterLinkserver
    RestartClusterLinkserver
    RestartClusterLinkservers
End Enum

<ServiceContract(Namespace:="http://OM.VelneLix")>
Public Interface IWebAction
    <OperationContract()>
    Function Process(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As String) As String

    <OperationContract()>
    Function ProcessB(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As Byte()) As String

    <OperationContract()>
    Function ProcessMessage(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As String) As String

    <OperationContract()>
    Function Refresh(ByVal key As String, ByVal data As String, ByVal details As String) As Boolean

    <OperationContract()>
    Function CSStatus(ByVal key As String, ByVal flag As String, ByVal data As String) As String

    <OperationContract()>
    Function GetLinkserverID() As Long

    ''' <summary>
    ''' Besides the Boolean result, the user key and access token come back to the caller through
    ''' the ByRef parameters.
    ''' </summary>
    <OperationContract()>
    Function ValidatePluginToken(ByVal pluginToken As String, ByRef userkey As String, ByRef accessToken As String) As Boolean

    <OperationContract()>
    Function GetCompanyName() As String

    <OperationContract()>
    Sub ChangeUser(uState As UserState, userID As List(Of Integer))

    <OperationContract()>
    Sub RefreshClusterLinkserver(clusterLinkserverID As Integer, linkserverUniqueID As Integer, cLinkserverState As ClusterLinkserverState)

End Interface

End Namespace
