''' <summary>
''' Builds the recipients text of a sent mail row (frmMail.AddMailSendGrid): each entry of the
''' users list ("name", "id" or "id|flag") adds its name and ";" to strto.
''' </summary>
Public Class RecipientsTextBuilder
    Public strto As String = ""

    Public Sub AddEntry(ByVal entry As String)
        Dim name As String = entry.Split("|"c)(0)
        If IsNumeric(name) Then
            Dim u = BELREDOR.User.UserServices.GetUser(CLng(name))
            If u IsNot Nothing Then name = u.Name
        End If
        strto &= name & ";"
    End Sub
End Class
