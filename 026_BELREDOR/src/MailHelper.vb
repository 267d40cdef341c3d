Imports System.Net.Mail
Imports System.Text
Imports BELREDOR.CALTANIA

''' <summary>
''' Every method here is Shared, so callers use the class directly and no state is kept between
''' calls.
''' </summary>
Public Class MailHelper

    ''' <summary>
    ''' Reads the seven keys E1 to E7 for the first company and maps them in order onto server, user
    ''' name, password, from name, from email, port and SSL flag. A key with no stored entry comes
    ''' back from GetSettings as an empty string, so it gives an empty field, port 0 and SSL False.
    ''' </summary>
    Public Shared Function GetSMTPSettings(ls As LSDb) As SMTPSettings
        Dim companyId As Long = ls.GetFirstCompanyID()
        Dim settingsList = ls.GetSettings(companyId, New String() {"E1", "E2", "E3", "E4", "E5", "E6", "E7"})
        Dim objSMTPSettings As New SMTPSettings
        objSMTPSettings.Server = GetSettings(settingsList, "E1")
        objSMTPSettings.UserName = GetSettings(settingsList, "E2")
        objSMTPSettings.Password = GetSettings(settingsList, "E3")
        objSMTPSettings.FromName = GetSettings(settingsList, "E4")
        objSMTPSettings.FromEmail = GetSettings(settingsList, "E5")
        ' Val reads leading digits, so "587" gives 587, while an empty or non-numeric value gives
        ' 0, which SendMail treats as "keep the client's default port".
        objSMTPSettings.Port = Val(GetSettings(settingsList, "E6"))
        objSMTPSettings.IsSSL = CStrToBoolean(GetSettings(settingsList, "E7"))
        Return objSMTPSettings
    End Function

    ''' <summary>
    ''' Returns True only when the ByRef overload returns True. Any exception thrown while loading
    ''' or checking the settings, including its "required" message, is swallowed and becomes False,
    ''' and the loaded values are discarded.
    ''' </summary>
    Public Shared Function ValidateSMTPSettings(ls As LSDb) As Boolean
        Try
            Dim server As String = String.Empty
            Dim userName As String = String.Empty
            Dim password As String = String.Empty
            Dim fromName As String = String.Empty
            Dim fromEmail As String = String.Empty
            Dim port As Integer
            Dim isSSL As Boolean
            If ValidateSMTPSettings(ls, server, userName, password, fromName, fromEmail, port, isSSL) Then
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every setting is copied into the ByRef outputs before anything is checked, so callers get
    ''' the loaded values even when this throws. Only server and from email are required; user name,
    ''' password, port and SSL are passed through unchecked. The result is either True or an
    ''' exception.
    ''' </summary>
    Public Shared Function ValidateSMTPSettings(ls As LSDb, ByRef server As String, ByRef userName As String, ByRef password As String, ByRef fromName As String, ByRef fromEmail As String, ByRef port As Integer, ByRef isSSL As Boolean) As Boolean
        Dim settings = GetSMTPSettings(ls)
        Dim sb As New StringBuilder
        server = settings.Server
        userName = settings.UserName
        password = settings.Password
        fromName = settings.FromName
        fromEmail = settings.FromEmail
        port = settings.Port
        isSSL = settings.IsSSL
        If String.IsNullOrEmpty(server) Then
            sb.Append("Server, ")
        End If
        If String.IsNullOrEmpty(fromEmail) Then
            sb.Append("From Email, ")
        End If
        If sb.Length > 0 Then
            ' Drops the trailing ", " that the last Append left behind.
            sb.Remove(sb.Length - 2, 2)
            Dim errStr As String = sb.ToString()
            ' Worked example: with both fields missing the text is "Server, From Email", which
            ' splits into two parts and reads "SMTP Server, From Email are required!". With one
            ' missing there is one part, giving "SMTP Server is required!".
            If errStr.Split(","c).Count > 1 Then
                errStr = String.Format("SMTP {0} are required!", errStr)
            Else
                errStr = String.Format("SMTP {0} is required!", errStr)
            End If
            Throw New Exception(errStr)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Sends with the stored settings. Nothing here catches the "required" exception from
    ''' validation or a send failure, so both reach the caller.
    ''' </summary>
    Public Shared Function SendMail(ls As LSDb, toAddress As String, subject As String, body As String) As Boolean
        Dim server As String = String.Empty
        Dim userName As String = String.Empty
        Dim password As String = String.Empty
        Dim fromName As String = String.Empty
        Dim fromEmail As String = String.Empty
        Dim port As Integer
        Dim isSSL As Boolean
        If Not ValidateSMTPSettings(ls, server, userName, password, fromName, fromEmail, port, isSSL) Then
            Return False
        End If
        Return SendMail(server, userName, password, fromName, fromEmail, port, isSSL, toAddress, subject, body)
    End Function

    Public Shared Function SendMail(server As String, userName As String, password As String, fromName As String, fromEmail As String, port As Integer, isSSL As Boolean, toAddress As String, subject As String, body As String, Optional ByVal isHtmlBody As Boolean = False) As Boolean
        ' Both the message and the client are disposed when the Using block ends, also when Send
        ' throws. True is returned only after Send completes.
        Using mail As New MailMessage, smtp As New SmtpClient(server)
            ' A null or empty display name is replaced by a fixed sender name.
            If String.IsNullOrEmpty(fromName) Then
                fromName = "Output Messenger Server"
            End If
            mail.From = New MailAddress(fromEmail, fromName)
            ' MailAddressCollection.Add takes a string that may hold several comma-separated
            ' addresses.
            mail.To.Add(toAddress)
            mail.Subject = subject
            mail.Body = body
            mail.IsBodyHtml = isHtmlBody
            ' A port of 0 or less leaves SmtpClient's default port in place.
            If port > 0 Then
                smtp.Port = port
            End If
            ' Credentials are set on every call, even when the user name and password are empty.
            smtp.Credentials = New System.Net.NetworkCredential(userName, password)
            smtp.EnableSsl = isSSL
            smtp.Send(mail)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Returns the Value of the first entry whose Type matches the key. When the list is Nothing,
    ''' no entry matches, or the lookup throws (the exception is logged), the result is an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetSettings(settingsList As List(Of DTO.Settings), type As String) As String
        Dim value As String = String.Empty
        Try
            If settingsList IsNot Nothing Then
                Dim val As DTO.Settings
                val = (From s In settingsList Where s.Type = type).FirstOrDefault
                If val IsNot Nothing Then
                    value = val.Value
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return value
    End Function

End Class

''' <summary>
''' Plain holder for the values read by GetSMTPSettings, where Port 0 means no port was stored.
''' </summary>
Public Class SMTPSettings
    Public Server As String
    Public UserName As String
    Public Password As String
    Public FromName As String
    Public FromEmail As String
    Public Port As Integer
    Public IsSSL As Boolean
End Class
