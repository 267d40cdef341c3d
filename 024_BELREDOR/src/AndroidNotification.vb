' Sends one push message to one Android device through the legacy GCM HTTP endpoint, as a
' form-encoded POST authorized by the shared API key. SendMessage hands off to Send, which builds
' the field collection, encodes it with GetPostStringFrom, writes it and returns the first line of
' the service's reply. Any exception is written to the log with AppendFile, and Nothing is
' returned instead.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Web
Imports BELREDOR.ValvaTec

Class AndroidNotification
    Implements IPushNotification
    Private Shared ApiKey As String = "YOUR_ANDROID_API_KEY"

    Public Function SendMessage(ByVal registrationID As String, ByVal fromKey As String, ByVal message As String, ByVal messageCount As Integer, Optional ByVal additionalMessage As String = "", Optional isVoiceMessage As Boolean = False) As String Implements IPushNotification.SendMessage
        Dim result As String = Nothing
        Try
            ' Only the registration ID and the message reach the request; fromKey, messageCount
            ' and the optional arguments are not sent.
            result = Send(registrationID, fromKey, message, messageCount)
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return result
    End Function

    Private Function Send(registrationID As String, ByVal fromKey As String, ByVal message As String, messageCount As Integer) As String
        Dim result As String = Nothing
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create("https://android.googleapis.com/gcm/send")
            request.Method = "POST"
            request.KeepAlive = False

            Dim postFieldNameValue As New NameValueCollection()
            postFieldNameValue.Add("registration_id", registrationID)
            ' A fixed collapse key lets the service keep only the newest pending message for a
            ' device rather than queuing each one.
            postFieldNameValue.Add("collapse_key", "1")
            postFieldNameValue.Add("delay_while_idle", "0")
            postFieldNameValue.Add("data.message", message)
            Dim postString As String = GetPostStringFrom(postFieldNameValue)
            Dim postBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postString)
            request.ContentType = "application/x-www-form-urlencoded;charset=UTF-8"
            ' ContentLength must be the UTF-8 byte count of the encoded form, which exceeds the
            ' character count when the message holds non-ASCII letters.
            request.ContentLength = postBytes.Length
            request.Headers.Add(HttpRequestHeader.Authorization, "key=" & ApiKey)

            Dim requestStream As IO.Stream = request.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()

            Dim response As WebResponse = request.GetResponse()
            Select Case CType(response, HttpWebResponse).StatusCode
                Case HttpStatusCode.Unauthorized, HttpStatusCode.Forbidden
                    result = "Unauthorized - need new token"
                    Return result
                Case Is <> HttpStatusCode.OK
                    result = "Response from web service isn't OK"
                    Return result
            End Select

            Dim responseStream As New IO.StreamReader(response.GetResponseStream())
            ' Only the first line of the body is read, so a reply spanning several lines is
            ' returned cut short.
            Dim responseLine As String = responseStream.ReadLine()
            responseStream.Close()

            result = responseLine
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return result
    End Function

    Private Function GetPostStringFrom(postFieldNameValue As NameValueCollection) As String
        Dim parameters As New List(Of String)()
        ' Values are URL-encoded but keys are not, and the pairs are joined with "&" in the order
        ' they were added. For example, message "hi there" gives "data.message=hi+there".
        For Each key As String In postFieldNameValue
            parameters.Add(key & "=" & HttpUtility.UrlEncode(postFieldNameValue(key)))
        Next
        Return String.Join("&", parameters.ToArray())
    End Function

End Class
