' Client proxy for the web action service: each IWebAction method forwards its arguments to the
' channel that ClientBase builds from the chosen endpoint, then returns the service's reply.
' Construction only chooses the endpoint; the channel opens on first use. A failed call raises the
' service fault or communication error to the caller. After a faulted channel, the instance must
' be aborted and replaced rather than reused.
Option Strict On
Option Explicit On


Namespace LinkServerPro
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class WebActionClient
    Inherits System.ServiceModel.ClientBase(Of LinkServerPro.IWebAction)
    Implements LinkServerPro.IWebAction
    
    ''' <summary>
    ''' Uses the single configured endpoint for this contract; construction throws when there are
    ''' none or several.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Takes binding and behaviors from the named configuration entry but overrides its address.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Builds the client entirely from code, needing no configuration entry.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    Public Function Process(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As String) As String Implements LinkServerPro.IWebAction.Process
        Return MyBase.Channel.Process(key, flag, dest, data)
    End Function
    
    Public Function ProcessB(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data() As Byte) As String Implements LinkServerPro.IWebAction.ProcessB
        Return MyBase.Channel.ProcessB(key, flag, dest, data)
    End Function
    
    Public Function ProcessMessage(ByVal key As String, ByVal flag As UShort, ByVal dest As String, ByVal data As String) As String Implements LinkServerPro.IWebAction.ProcessMessage
        Return MyBase.Channel.ProcessMessage(key, flag, dest, data)
    End Function
    
    Public Function Refresh(ByVal key As String, ByVal data As String, ByVal details As String) As Boolean Implements LinkServerPro.IWebAction.Refresh
        Return MyBase.Channel.Refresh(key, data, details)
    End Function
    
    Public Function CSStatus(ByVal key As String, ByVal flag As String, ByVal data As String) As String Implements LinkServerPro.IWebAction.CSStatus
        Return MyBase.Channel.CSStatus(key, flag, data)
    End Function
    
    Public Function GetLinkserverID() As Long Implements LinkServerPro.IWebAction.GetLinkserverID
        Return MyBase.Channel.GetLinkserverID
    End Function
    
    Public Function ValidatePluginToken(ByVal pluginToken As String, ByRef userkey As String, ByRef accessToken As String) As Boolean Implements LinkServerPro.IWebAction.ValidatePluginToken
        ' userkey and accessToken are updated in place with the service's returned values when the
        ' call completes.
        Return MyBase.Channel.ValidatePluginToken(pluginToken, userkey, accessToken)
    End Function
    
    Public Function GetCompanyName() As String Implements LinkServerPro.IWebAction.GetCompanyName
        Return MyBase.Channel.GetCompanyName
    End Function
    
    Public Sub ChangeUser(ByVal uState As UserState, ByVal userID() As Integer) Implements LinkServerPro.IWebAction.ChangeUser
        ' Returns nothing, yet still blocks until the service's reply arrives, as the contract is
        ' request-reply.
        MyBase.Channel.ChangeUser(uState, userID)
    End Sub
    
    Public Sub RefreshClusterLinkserver(ByVal clusterLinkserverID As Integer, ByVal linkserverUniqueID As Integer, ByVal cLinkserverState As ClusterLinkserverState) Implements LinkServerPro.IWebAction.RefreshClusterLinkserver
        ' Same request-reply wait as ChangeUser; the enum argument is sent by member name.
        MyBase.Channel.RefreshClusterLinkserver(clusterLinkserverID, linkserverUniqueID, cLinkserverState)
    End Sub
End Class
End Namespace
