Imports System.DirectoryServices.AccountManagement

Namespace BELREDOR.CALTANIA
''' <summary>
''' Makes the Active Directory context LSDb searches (written from its two implementers).
''' </summary>
Public Interface IADPrincipalContext
    Function GetPrincipalContext(ldapContextType As ContextType, hostName As String, Optional ou As String = "") As PrincipalContext
End Interface
End Namespace
