Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Delivers a mail-style notification posted as JSON or as a query-string body. The request-body
''' overload parses the text into NotifyArgs and forwards its fields to the parameter overload. That
''' overload requires a recipient or a department, then calls NotifyUserAsMail and turns its single
''' result into a success response or an error list. NotifyUserAsMail looks up the sender and
''' recipients within the request's company, builds a chat message tagged as a mail notification and
''' passes it to MessageHandler. Failures come back as a message field and are never thrown to the
''' caller.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class MailController
    Inherits System.Web.Http.ApiController

    <HttpPost>
    Public Function Notification(ByVal message As System.Net.Http.HttpRequestMessage) As System.Net.Http.HttpResponseMessage
        Try
            ' The body is read synchronously and sniffed with IsJson, so JSON and form-encoded
            ' posts both map onto the same NotifyArgs shape.
            Dim strArgs = Request.Content.ReadAsStringAsync().Result
            Dim jss = New JavaScriptSerializer()
            Dim args As NotifyArgs
            If IsJson(strArgs) Then
                args = jss.Deserialize(Of NotifyArgs)(strArgs)
            Else
                args = WebAPIHelper.ConvertQueryStringToObject(Of NotifyArgs)(strArgs)
            End If
            ' Exceptions from reading or parsing the body are caught below and returned with only
            ' the exception text.
            Return Notification(args.from, args.to, args.department, args.message, args.subject)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {
                                       .message = ex.Message
                                       })
        End Try
    End Function

    <HttpPost>
    Public Function Notification(ByVal from As String, ByVal [to] As String, ByVal department As String, ByVal message As String, Optional subject As String = "") As System.Net.Http.HttpResponseMessage
        Dim oResponses = New List(Of WebApiResponse)
        Try
            ' The request is rejected only when both to and department are empty; either one alone
            ' goes on to NotifyUserAsMail.
            If String.IsNullOrEmpty([to]) And String.IsNullOrEmpty(department) Then
                oResponses.Add(New WebApiResponse With {
                               .message = "[room] / [to] / [department] are required!"
                })
            Else
                oResponses.Add(NotifyUserAsMail(from, [to], department, message, subject))
            End If
        Catch ex As Exception
            oResponses.Add(New WebApiResponse With {
                               .message = ex.Message
                               })
        End Try

        ' oResponses always holds exactly one entry, so the first one decides the outcome: no
        ' message means success.
        If String.IsNullOrEmpty(oResponses(0).message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse)
        End If
        Return WebAPIHelper.ResponseResult(oResponses)
    End Function

    Private Function NotifyUserAsMail(ByVal from As String, ByVal [to] As String, ByVal department As String, ByVal message As String, subject As String) As WebApiResponse
        Dim oResponse As New WebApiResponse
        Try
            ' Company and API title both come from the request, so sender and recipients are
            ' looked up only within that company.
            Dim gCompanyID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)
            Dim apititle As String = APIActions.GetAPITitleFromHttpRequest(Request)
            Dim oFrom = gLS.GetUser(gCompanyID, from)
            Dim oTo = gLS.GetUsers(gCompanyID, [to], department)
            Dim username As String = from
            If oFrom IsNot Nothing Then
                username = oFrom.DisplayName
            End If
            If apititle Is Nothing Then apititle = String.Empty
            ' The sender is checked before the recipients; the recipient error echoes the raw to
            ' value even when the lookup went by department.
            If oFrom Is Nothing Then
                oResponse.message = String.Format("{0} user does not exists!", from)
                Return oResponse
            ElseIf oTo Is Nothing OrElse oTo.Count = 0 Then
                oResponse.message = String.Format("{0} user does not exists!", [to])
                Return oResponse
            End If

            Dim ss As MESSAGE_TYPE
            Dim msg As New BELREDOR.Packet.protocol.client.Message
            ' All resolved UserIDs are joined with semicolons (users 12 and 40 give "12;40") for
            ' the dest and tou attributes, while the Jid To addresses only the first recipient.
            Dim strto As String = String.Join(";", (From u In oTo Select u.UserID).ToArray())
            msg.Id = LSActions.GetUniqueAlphaNumericID(True, True)
            msg.Body = message
            If Not String.IsNullOrEmpty(apititle) Then
                msg.SetAttribute("apititle", apititle)
            End If

            msg.From = New BELREDOR.Packet.Jid(oFrom.UserKey)
            msg.To = New BELREDOR.Packet.Jid(ServerKey(oTo(0).UserKey))
            ss = MESSAGE_TYPE.NOTIFY_MAIL
            msg.Type = MessageType.normal
            msg.SetAttribute("dname", from)
            msg.SetAttribute("messageid", "M" & msg.Id)
            msg.SetAttribute("mt", CInt(ss)) : msg.SetAttribute("cmd", COMMAND.CLIENT_CHAT_MESSAGE)
            msg.SetAttribute("mail", "")
            msg.SetAttribute("pluginid", GetPluginID("BELREDOR.Mail"))
            msg.SetAttribute("dest", strto)
            msg.SetAttribute("tou", strto)
            msg.SetAttribute("sub", subject)
            msg.SetAttribute("mdate", UTCFormatDate(Now))
            ' The company id is taken from the first recipient.
            msg.SetAttribute("cid", oTo(0).CompanyID.ToString())
            msg.SetAttribute("fname", username)
            msg.SetAttribute(WebAPIConstant.NOTIFY, "1")
            ' The result of ProcessElement is not inspected; only an exception turns into an error
            ' message.
            MessageHandler.ProcessElement(Nothing, Nothing, msg)
        Catch ex As Exception
            oResponse.message = ex.Message
        End Try
        Return oResponse
    End Function

End Class
