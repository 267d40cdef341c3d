' Data contract enums exchanged with the web action service as operation arguments:
' ClusterLinkserverState goes to RefreshClusterLinkserver and UserState goes to ChangeUser.
Option Strict On
Option Explicit On


Namespace LinkServerPro
''' <summary>
''' The contract name and namespace must equal the service's definition, or deserialization fails on
''' either side.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="ClusterLinkserverState", [Namespace]:="http://schemas.datacontract.org/2004/07/BELREDOR.VelneLix")>  _
Public Enum ClusterLinkserverState
    
    ''' <summary>
    ''' Members are sent by name rather than number, so renaming one breaks the exchange even if its
    ''' value stays the same.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    NewClusterLinkserver = 0
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    UpdateClusterLinkserver = 1
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    DeleteClusterLinkserver = 2
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    RestartClusterLinkserver = 3
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    RestartClusterLinkservers = 4
End Enum
End Namespace


Namespace LinkServerPro
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="UserState", [Namespace]:="http://schemas.datacontract.org/2004/07/BELREDOR.VelneLix")>  _
Public Enum UserState
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    NewUser = 0
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    UpdateUser = 1
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    DeleteUser = 2
    
    ''' <summary>
    ''' A value outside these four members cannot be serialized, since only members marked
    ''' EnumMember are allowed.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Other = 3
End Enum
End Namespace
