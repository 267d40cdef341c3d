Imports BELREDOR.CALTANIA

''' <summary>
''' Password reset by e-mail: a six-digit code is mailed to the user's address (valid 30 minutes, kept in
''' memory), checked, and then lets the password be changed.
''' </summary>
Public Class ForgotPasswordActions
    Private Shared ReadOnly _codes As New Concurrent.ConcurrentDictionary(Of String, (Code As String, Expires As Date))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _random As New Random()

    Private Shared Function FindUser(email As String) As DTO.User
        If String.IsNullOrEmpty(email) Then Return Nothing
        Return gLS.GetUserList(gCOMPANYID).FirstOrDefault(Function(u) String.Equals(u.Email, email.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function SendCode(email As String, productname As String, ByRef err As String) As Boolean
        Try
            If FindUser(email) Is Nothing Then err = "No user has this e-mail address." : Return False
            Dim code As String
            SyncLock _random
                code = _random.Next(0, 1000000).ToString("000000")
            End SyncLock
            _codes(email.Trim()) = (code, Now.AddMinutes(30))
            Return MailHelper.SendMail(gLS, email.Trim(), String.Format("{0} password reset code", productname),
                                       String.Format("Your password reset code is {0}. It is valid for 30 minutes.", code))
        Catch ex As Exception
            err = ex.Message
        End Try
        Return False
    End Function

    Public Shared Function ValidateCode(email As String, code As String, ByRef err As String) As Boolean
        Dim entry As (Code As String, Expires As Date)
        If email Is Nothing OrElse Not _codes.TryGetValue(email.Trim(), entry) OrElse entry.Code <> code Then err = "Invalid code." : Return False
        If entry.Expires < Now Then err = "The code has expired." : Return False
        Return True
    End Function

    Public Shared Function UpdatePassword(email As String, code As String, newpassw As String, ByRef err As String) As Boolean
        If Not ValidateCode(email, code, err) Then Return False
        If String.IsNullOrEmpty(newpassw) Then err = "The new password is empty." : Return False
        gLS.UpdatePassword(FindUser(email).UserID, newpassw)
        Dim removed As (Code As String, Expires As Date)
        _codes.TryRemove(email.Trim(), removed)
        Return True
    End Function

    ''' <summary>
    ''' A request in a stream's tempmsg: "FORGOTPASSW|email" sends a code, "|email|code" checks it, "|email|code|password"
    ''' sets the password. The answer is "FORGOTPASSW|1" or "FORGOTPASSW|0|reason".
    ''' </summary>
    Public Shared Function Process(tmpmsg As String) As String
        Dim p = tmpmsg.Split("|"c)
        Dim err As String = String.Empty
        Dim ok As Boolean
        Select Case p.Length
            Case 2 : ok = SendCode(p(1), "BELREDOR", err)
            Case 3 : ok = ValidateCode(p(1), p(2), err)
            Case Is >= 4 : ok = UpdatePassword(p(1), p(2), p(3), err)
        End Select
        Return If(ok, "FORGOTPASSW|1", "FORGOTPASSW|0|" & err)
    End Function
End Class
