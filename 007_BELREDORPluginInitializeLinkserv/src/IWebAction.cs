/*
 * Declares the WCF service contract that a client proxy uses to call a remote SOAP service, with
 * one operation per method. ConfigurationName links the contract to an endpoint entry in
 * configuration, so renaming it means changing that entry too.
 */
namespace BELREDOR.PluginInitialize.LinkserverPro {
    
    
    /// <remarks/>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [global::System.ServiceModel.ServiceContractAttribute(Namespace="http://OM.VelneLix", ConfigurationName="LinkserverPro.IWebAction")]
    internal interface IWebAction {
        
        /// <summary>
        /// WCF matches requests to operations by the Action URI, so editing an Action or
        /// ReplyAction string here stops the call from matching the service.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/Process", ReplyAction="http://OM.VelneLix/IWebAction/ProcessResponse")]
        string Process(string key, ushort flag, string dest, string data);
        
        /// <summary>
        /// Takes the same parameters as Process, but the payload is a byte array, which the default
        /// serializer carries as base64 text.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/ProcessB", ReplyAction="http://OM.VelneLix/IWebAction/ProcessBResponse")]
        string ProcessB(string key, ushort flag, string dest, byte[] data);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/ProcessMessage", ReplyAction="http://OM.VelneLix/IWebAction/ProcessMessageResponse")]
        string ProcessMessage(string key, ushort flag, string dest, string data);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/Refresh", ReplyAction="http://OM.VelneLix/IWebAction/RefreshResponse")]
        bool Refresh(string key, string data, string details);
        
        /// <summary>
        /// Unlike the Process operations, this one takes its flag as a string rather than a ushort.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/CSStatus", ReplyAction="http://OM.VelneLix/IWebAction/CSStatusResponse")]
        string CSStatus(string key, string flag, string data);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/GetLinkserverID", ReplyAction="http://OM.VelneLix/IWebAction/GetLinkserverIDResponse")]
        long GetLinkserverID();
        
        /// <summary>
        /// Both ref parameters go out in the request and come back in the reply, so callers read
        /// userkey and accessToken after the call returns.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/ValidatePluginToken", ReplyAction="http://OM.VelneLix/IWebAction/ValidatePluginTokenResponse")]
        bool ValidatePluginToken(string pluginToken, ref string userkey, ref string accessToken);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://OM.VelneLix/IWebAction/GetCompanyName", ReplyAction="http://OM.VelneLix/IWebAction/GetCompanyNameResponse")]
        string GetCompanyName();
    }
}
