' Service contract for the remote web action endpoint, consumed through WebActionClient, which
' forwards each operation unchanged. Every operation is request-reply: each names a reply action
' and none is marked one-way. Even the Sub operations therefore wait for the service's response
' and surface its faults. The contract namespace and action strings must match the service
' exactly, or calls fail at dispatch.
Option Strict On
Option Explicit On


Namespace LinkServerPro
''' <summary>
''' ConfigurationName is the contract name that client endpoint entries in configuration must
''' reference.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(Namespace:="http://OM.VelneLix", ConfigurationName:="LinkServerPro.IWebAction")>  _
Public Interface IWebAction
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/Process", ReplyAction:="http://OM.VelneLix/IWebAction/ProcessResponse")>  _
    Function Process(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As String) As String
    
    ''' <summary>
    ''' Same shape as Process, but it carries the payload as a byte array instead of a string.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/ProcessB", ReplyAction:="http://OM.VelneLix/IWebAction/ProcessBResponse")>  _
    Function ProcessB(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data() As Byte) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/ProcessMessage", ReplyAction:="http://OM.VelneLix/IWebAction/ProcessMessageResponse")>  _
    Function ProcessMessage(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/Refresh", ReplyAction:="http://OM.VelneLix/IWebAction/RefreshResponse")>  _
    Function Refresh(ByVal key As String, ByVal data As String, ByVal details As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/CSStatus", ReplyAction:="http://OM.VelneLix/IWebAction/CSStatusResponse")>  _
    Function CSStatus(ByVal key As String, ByVal flag As String, ByVal data As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/GetLinkserverID", ReplyAction:="http://OM.VelneLix/IWebAction/GetLinkserverIDResponse")>  _
    Function GetLinkserverID() As Long
    
    ''' <summary>
    ''' ByRef parameters travel both ways: the caller's userkey and accessToken values are sent, and
    ''' the service's values replace them on return.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/ValidatePluginToken", ReplyAction:="http://OM.VelneLix/IWebAction/ValidatePluginTokenResponse")>  _
    Function ValidatePluginToken(ByVal pluginToken As String, ByRef userkey As String, ByRef accessToken As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/GetCompanyName", ReplyAction:="http://OM.VelneLix/IWebAction/GetCompanyNameResponse")>  _
    Function GetCompanyName() As String
    
    ''' <summary>
    ''' Takes an array of user IDs, so one call can apply the same UserState to several users.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/ChangeUser", ReplyAction:="http://OM.VelneLix/IWebAction/ChangeUserResponse")>  _
    Sub ChangeUser(ByVal uState As UserState, ByVal userID() As Integer)
    
    ''' <summary>
    ''' The ClusterLinkserverState argument is serialized by member name, so its members must match
    ''' the service's definition.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://OM.VelneLix/IWebAction/RefreshClusterLinkserver", ReplyAction:="http://OM.VelneLix/IWebAction/RefreshClusterLinkserverResponse")>  _
    Sub RefreshClusterLinkserver(ByVal clusterLinkserverID As Integer, ByVal linkserverUniqueID As Integer, ByVal cLinkserverState As ClusterLinkserverState)
End Interface
End Namespace
