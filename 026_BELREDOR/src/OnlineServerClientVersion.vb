Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Net.Security
Imports System.Configuration

Public Class OnlineServerClientVersion

    ''' <summary>
    ''' Builds an update query from the license details and the running assembly's version,
    ''' Base64-encodes it into a single q parameter, sends it as a GET and deserializes the JSON
    ''' reply; network or JSON errors are not caught here and reach the caller.
    ''' </summary>
    Public Shared Function GetVersions(ByVal companyName As String, ByVal lsKey As String, ByVal license As Long, ByVal expireDate As Date, ByVal usersCount As Long, ByVal licenseCount As Long, ByVal isFreePlan As Boolean, Optional vCount As Int16 = 0) As ClientServerVersionResponse
        Dim ver As String = My.Application.Info.Version.ToString
        Dim vCountVal As String = String.Empty
        ' The vcount pair is appended only for a positive count, so the default of 0 leaves it out
        ' of the query entirely.
        If vCount > 0 Then
            vCountVal = "&vcount=" & vCount
        End If
        ' The free flag is sent as 1 or 0, and the expiry date as year/month/day, where the slash
        ' in a .NET custom format is replaced by the current culture's date separator; for
        ' example, isFreePlan True gives free=1.
        Dim q As String = String.Format("oum=update&company={0}&licensekey={1}&license={2}&expiryDate={3}&version={4}&ucount={5}&lcount={6}&free={7}{8}", companyName, lsKey, license, expireDate.ToString("yyyy/MM/dd"), ver, usersCount, licenseCount, IIf(isFreePlan, 1, 0), vCountVal)
        ' The whole query is UTF-8 encoded and then Base64 encoded, so the server must decode q
        ' before reading the individual pairs.
        Dim data As String = ToBase64String(q)
        ' A ServerClientUpdateUri app setting overrides the built-in endpoint; a missing or empty
        ' setting falls back to it.
        Dim Url As String = System.Configuration.ConfigurationManager.AppSettings("ServerClientUpdateUri")
        If String.IsNullOrEmpty(Url) Then
            Url = String.Format("https://www.updates.example?q={0}", data)
        Else
            Url = String.Format("{0}?q={1}", Url, data)
        End If
        Dim res As String = GetWebResponse(Url)
        Return ToClassObject(Of ClientServerVersionResponse)(res)
    End Function

    Private Shared Function ToBase64String(ByVal val As String) As String
        Return System.Convert.ToBase64String(StringToBytes(val))
    End Function

    Shared Function StringToBytes(s As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(s)
    End Function

    ''' <summary>
    ''' Returns True only when newVersion is strictly greater. A Nothing argument throws, and the
    ''' exception is logged; the function then ends without a Return, so it yields the Boolean
    ''' default, False.
    ''' </summary>
    Public Shared Function IsLatestVersion(ByVal newVersion As Version, ByVal curVersion As Version) As Boolean
        Try
            Dim res As Integer = newVersion.CompareTo(curVersion)
            If (res > 0) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Shared Function IsEqualOrLatestVersion(ByVal newVersion As Version, ByVal curVersion As Version) As Boolean
        Try
            Dim res As Integer = newVersion.CompareTo(curVersion)
            If (res >= 0) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Shared Function IsLatestMainVersion(ByVal newVersion As Version, ByVal curVersion As Version) As Boolean
        Try
            Dim newMain As New Version(String.Join(".", newVersion.ToString.Split("."c), 0, 2))
            Dim curMain As New Version(String.Join(".", curVersion.ToString.Split("."c), 0, 2))
            Dim res As Integer = newMain.CompareTo(curMain)
            If (res > 0) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Shared Function IsWithinNotificationDate(ByVal onlineNotificationDate As String) As Boolean
        Dim show As Boolean = True
        Try
            ' This date is a sentinel: while dt keeps a year of 1900 or earlier, the date check
            ' below is skipped and the notification is shown.
            Dim dt As Date = #1985-12-01#
            If Not String.IsNullOrEmpty(onlineNotificationDate) Then
                ConvertDateTimeStringAndAssign(onlineNotificationDate, dt)
            End If
            If (dt.Year > 1900) Then
                ' A positive day difference means the notification date is still in the future, so
                ' nothing is shown yet; for example, two days ahead gives 2 and False, while today
                ' or any past date gives True.
                Dim del As Long = DateDiff(DateInterval.Day, Now.Date, dt.Date)
                If del > 0 Then
                    show = False
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return show
    End Function

    Public Shared Function GetWebResponse(ByVal url As String) As String
        ' Both settings are process-wide, so every later HttpWebRequest in the application uses
        ' these protocols and accepts only certificates with no policy errors.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        ServicePointManager.ServerCertificateValidationCallback = Function(senderX, certificate, chain, policyErrors) policyErrors = SslPolicyErrors.None
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = "GET"
        Dim retVal As String = String.Empty
        ' GetResponse throws a WebException for error status codes, so this method returns a body
        ' only for successful replies.
        Using response As HttpWebResponse = request.GetResponse()
            Dim stream As Stream = response.GetResponseStream()
            Dim r As StreamReader = New StreamReader(stream)
            retVal = r.ReadToEnd()
            r.Close()
            stream.Close()
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Json.NET fills properties by matching JSON keys to property names, so renaming a property in
    ''' the response classes changes which key fills it.
    ''' </summary>
    Shared Function ToClassObject(Of T)(ByVal s As String) As T
        Dim obj As T
        obj = JsonConvert.DeserializeObject(Of T)(s)
        Return obj
    End Function

    ''' <summary>
    ''' Unlike GetVersions, any failure here is swallowed and the function returns Nothing, so
    ''' callers must check the result for Nothing.
    ''' </summary>
    Public Shared Function GetLicenseDetails(ByVal companyName As String, ByVal lsKey As String) As LicenseDetailsResponse
        Try
            Dim preview As String = String.Format("company={0}&key={1}", Uri.EscapeDataString(companyName), lsKey)
            Dim url As String = String.Format("http://www.licensing.example/getdata.php?{0}", preview)
            Dim res As String = GetWebResponse(url)
            Return ToClassObject(Of LicenseDetailsResponse)(res)
        Catch ex As Exception

        End Try
    End Function

End Class

''' <summary>
''' Filled from the GetVersions JSON reply. The version and date fields arrive as strings, and the
''' notification dates are meant for IsWithinNotificationDate.
''' </summary>
Public Class ClientServerVersionResponse
    Public Property ClientVersion As String
    Public Property ServerVersion As String
    Public Property ServerPath As String
    Public Property Server64BitPath As String
    Public Property ClientPath As String
    Public Property Client64BitPath As String
    Public Property ClientNotes As String
    Public Property ServerNotes As String
    Public Property Client_Notes_Path As String
    Public Property Server_Notes_Path As String
    Public Property ServerReleaseDate As String
    Public Property ClientReleaseDate As String
    Public Property NotificationServerDate As String
    Public Property NotificationClientDate As String
    Public Property TN As Boolean
End Class

Public Class ClientServerPathResponse
    Public Property Path As String
    Public Property Notes As String
End Class

''' <summary>
''' Filled from the GetLicenseDetails reply, with every field kept as the raw string the service
''' sends.
''' </summary>
Public Class LicenseDetailsResponse
    Public Property Order_Id As String
    Public Property Register_Id As String
    Public Property Uname As String
    Public Property Email As String
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Country As String
    Public Property Zip As String
    Public Property CompanyName As String
    Public Property OrderedUsers As String
    Public Property UserAmount As String
    Public Property RegisterDate As String
    Public Property RenewDate As String
    Public Property SRenewDate As String
    Public Property Version As String
    Public Property OrderNumber As String
    Public Property RegistrationKey As String
    Public Property LicensedUsers As String
    Public Property Discount As String
    Public Property Amount As String
    Public Property RenewAmount As String
    Public Property Payment_Mode As String
End Class
