' Supplies PrincipalContext objects bound with a user name and password fixed at construction, as
' one IADPrincipalContext implementation; callers choose the context type, host and optional
' container per call.
Imports System.DirectoryServices.AccountManagement

Namespace BELREDOR.CALTANIA
Public Class ADPrincipalContextWithLogin
    Implements IADPrincipalContext
    Private _userName As String
    Private _password As String
    Public Sub New(uName As String, passw As String)
        _userName = uName
        _password = passw
    End Sub

    Public Function GetPrincipalContext(ldapContextType As ContextType, hostName As String, Optional ou As String = "") As PrincipalContext Implements IADPrincipalContext.GetPrincipalContext
        ' A null or empty ou selects the overload with no container, so PrincipalContext uses its
        ' own default container.
        If (Not String.IsNullOrEmpty(ou)) Then
            Return New PrincipalContext(ldapContextType, hostName, ou, _userName, _password)
        Else
            Return New PrincipalContext(ldapContextType, hostName, _userName, _password)
        End If
    End Function
End Class
End Namespace
