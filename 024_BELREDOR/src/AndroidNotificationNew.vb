' Sends one push message to one Android device through the FCM legacy HTTP endpoint as a JSON
' POST. SendMessage passes its arguments, including the optional extra text, to Send. Send
' refreshes the server key and sender ID from configuration, applies an optional proxy, builds the
' JSON body, posts it and returns the first line of the reply. Exceptions are logged with
' AppendFile and yield Nothing.
Imports System.Collections.Specialized
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http.Headers
Imports System.Net
Imports BELREDOR.ValvaTec

Class AndroidNotificationNew
    Implements IPushNotification
    ''' <summary>
    ''' These fields are shared by all instances, and Send overwrites them with configured values.
    ''' An empty setting leaves them untouched, so a value read once stays in effect for later sends
    ''' even if the setting is cleared afterwards.
    ''' </summary>
    Private Shared ApiKey As String = "YOUR_FCM_SERVER_KEY"
    Private Shared ApiSenderID As String = "YOUR_FCM_SENDER_ID"

    Public Function SendMessage(ByVal registrationID As String, ByVal fromKey As String, ByVal message As String, ByVal messageCount As Integer, Optional ByVal additionalMessage As String = "", Optional isVoiceMessage As Boolean = False) As String Implements IPushNotification.SendMessage
        Dim result As String = Nothing
        Try
            result = Send(registrationID, fromKey, message, messageCount, additionalMessage)
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return result
    End Function

    Private Function Send(registrationID As String, ByVal fromKey As String, ByVal message As String, messageCount As Integer, Optional ByVal additionalMessage As String = "") As String
        Dim result As String = Nothing
        Try

            Dim tmp = ConfigOpt.GetOption("AndroidServerKey", "")
            If tmp <> "" Then
                ApiKey = tmp
            End If

            tmp = ConfigOpt.GetOption("AndroidSenderID", "")
            If tmp <> "" Then
                ApiSenderID = tmp
            End If

            Dim request As HttpWebRequest = HttpWebRequest.Create("https://fcm.googleapis.com/fcm/send")
            Dim tmps = ConfigOpt.GetOption("WebProxy", "")
            ' An empty or missing WebProxy setting leaves the request's default proxy in place.
            If Not String.IsNullOrEmpty(tmps) Then
                Dim proxy = New WebProxy(tmps)
                request.Proxy = proxy
            End If
            request.Method = "POST"
            request.KeepAlive = False

            Dim postJson = New JObject
            Dim dataJson = New JObject
            dataJson("body") = message
            ' jbody is added only for non-empty extra text, so the data object may hold body
            ' alone.
            If Not String.IsNullOrEmpty(additionalMessage) Then
                dataJson("jbody") = additionalMessage
            End If
            postJson("to") = registrationID
            postJson("data") = dataJson
            ' A count of zero adds content-available at the top level. For example, token "t",
            ' message "Hi", no extra text and count 0 give
            ' {"to":"t","data":{"body":"Hi"},"content-available":1}.
            If messageCount = 0 Then
                postJson("content-available") = 1
            End If

            ' Formatting.None yields compact JSON, and ContentLength below is set from the UTF-8
            ' byte length of exactly this string.
            Dim postString As String = postJson.ToString(Formatting.None)
            Dim postBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postString)
            request.ContentType = "application/json"
            request.ContentLength = postBytes.Length
            request.Headers.Add(HttpRequestHeader.Authorization, "key=" & ApiKey)
            ' The Sender header carries the configured or default sender ID alongside the
            ' key-based Authorization header.
            request.Headers.Add("Sender", "id=" & ApiSenderID)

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
        For Each key As String In postFieldNameValue
            parameters.Add(key & "=" & HttpUtility.UrlEncode(postFieldNameValue(key)))
        Next
        Return String.Join("&", parameters.ToArray())
    End Function

End Class
