''' <summary>
''' Collects fixed text for sign-in, sign-out, connection, authentication and user-limit failures as
''' compile-time constants; Friend keeps them inside this assembly, and NotInheritable blocks
''' subclassing.
''' </summary>
Friend NotInheritable Class AuthErrorMessages
    Public Const SignedInAnotherLocation As String = "Signed in from another location!"
    Public Const SignedOutAnotherLocation As String = "Signed out from another location!"
    Public Const ContactServerNotConnected As String = "Contact Server is not connected!"
    Public Const AuthenticationFailed As String = "Authentication Failed!"
    Public Const UserLimitExceeded As String = "User Limit Exceeded!"
End Class
