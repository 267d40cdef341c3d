' Stand-in for System.DirectoryServices.AccountManagement.UserPrincipal (Windows account look-up), which Mono
' does not ship. It answers with the signed-in account of the machine.
Namespace System.DirectoryServices.AccountManagement
    Public Class UserPrincipal
        Public Shared ReadOnly Property Current As UserPrincipal
            Get
                Return New UserPrincipal()
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Environment.UserName
            End Get
        End Property
    End Class
End Namespace
