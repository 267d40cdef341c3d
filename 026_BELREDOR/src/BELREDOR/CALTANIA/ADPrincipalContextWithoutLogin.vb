' Supplies PrincipalContext objects bound with the current security context's credentials, as an
' IADPrincipalContext implementation.
Imports System.DirectoryServices.AccountManagement

Namespace BELREDOR.CALTANIA
Public Class ADPrincipalContextWithoutLogin
    Implements IADPrincipalContext

    Public Function GetPrincipalContext(ldapContextType As ContextType, hostName As String, Optional ou As String = "") As PrincipalContext Implements IADPrincipalContext.GetPrincipalContext
        ' As in the login variant, a null or empty ou means no container is passed.
        If (Not String.IsNullOrEmpty(ou)) Then
            Return New PrincipalContext(ldapContextType, hostName, ou)
        Else
            Return New PrincipalContext(ldapContextType, hostName)
        End If

    End Function
End Class
End Namespace
