' Sends one push message to one Android device through the FCM HTTP v1 API. Send loads a
' service-account credential from an embedded resource, obtains an OAuth access token for the
' messaging scope, serializes the message and posts it with HttpClient under a Bearer header,
' blocking on each asynchronous call. The raw reply body is returned whether or not the send
' succeeded. Failures other than code 404 are logged, and exceptions are logged and give Nothing.
Imports System.Collections.Specialized
Imports System.Web
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Google.Apis.Auth.OAuth2
Imports Newtonsoft.Json
Imports BELREDOR.ValvaTec

Class AndroidNotificationNew2
    Implements IPushNotification
    Private Shared ApiProjectID As String = "your-firebase-project-id"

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
            ' A new token is requested on every send. .Result blocks the calling thread until the
            ' token arrives and wraps any failure in an AggregateException, which the catch below
            ' logs.
            Dim access_token = GoogleCredential.FromJson(BytesToString(My.Resources.output_messenger_firebase_adminsdk_zvkja_adf80a302)).CreateScoped(
            {
                "https://www.googleapis.com/auth/firebase.messaging"
            }).UnderlyingCredential.GetAccessTokenForRequestAsync().Result
            Dim url = String.Format("https://fcm.googleapis.com/v1/projects/{0}/messages:send", ApiProjectID)

            ' jbody is always present, even when empty. For example, token "t" and message "Hi"
            ' give {"message":{"token":"t","data":{"body":"Hi","jbody":""}}}; messageCount and
            ' fromKey are not used.
            Dim json_message = JsonConvert.SerializeObject(New With {
                .message = New With {
                    .token = registrationID,
                    .data = New With {
                        .body = message,
                        .jbody = additionalMessage
                        }
                }
            })

            Using client = New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", access_token)
                Dim content = New StringContent(json_message, Encoding.UTF8, "application/json")

                Dim response = client.PostAsync(url, content).Result

                Dim resultContent = response.Content.ReadAsStringAsync().Result

                If Not response.IsSuccessStatusCode Then
                    Dim vals = TaskActions.GetVals(modCommon.ToClassObject(Of Object)(resultContent), "error")
                    Dim msg = TaskActions.GetVal(vals, "message").ToString()
                    Dim code = TaskActions.GetVal(vals, "code").ToString()
                    ' Only the error object's code decides logging; a 404 reply is still returned
                    ' as the result, just not logged.
                    If code <> "404" Then
                        AppendFile(resultContent)
                    End If
                End If

                result = resultContent
            End Using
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
