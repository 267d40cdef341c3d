Imports BELREDOR.CALTANIA
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports System.Web.Http.Description

Public Class EmailController
    Inherits ApiController

    ''' <summary>
    ''' Single GET entry point that dispatches on type, case-insensitively. For "sendcode", arg1 is
    ''' the email and arg2 the product name. For "validatecode", arg1 is the email and arg2 the
    ''' code. "adenabled" ignores both arguments. Any other type returns success False with an
    ''' "Unknown type" message.
    ''' </summary>
    <HttpGet>
    Public Function Process(type As String, arg1 As String, Optional arg2 As String = "") As HttpResponseMessage

        Select Case type.ToLower
            Case "sendcode"
                Return SendCode(arg1, arg2)
            Case "validatecode"
                Return ValidateCode(arg1, arg2)
            Case "adenabled"
                Return ADEnabled()
            Case Else
                Return WebAPIHelper.ResponseResult(New WebApiSuccessChangeResponse() With {.success = False, .message = "Unknown type: " & type})
        End Select

    End Function

    Private Function SendCode(email As String, Optional productname As String = "") As HttpResponseMessage

        Dim err As String = String.Empty
        Dim r As Boolean = False
        ' The Boolean result and any error text from ForgotPasswordActions are passed straight
        ' into the response.
        r = ForgotPasswordActions.SendCode(email, productname, err)
        Return WebAPIHelper.ResponseResult(New WebApiSuccessChangeResponse() With {.success = r, .message = err})

    End Function

    Private Function ValidateCode(email As String, code As String) As HttpResponseMessage

        Dim err As String = String.Empty
        Dim r As Boolean = False
        ' Both the success flag and the message come from ForgotPasswordActions.ValidateCode.
        r = ForgotPasswordActions.ValidateCode(email, code, err)
        Return WebAPIHelper.ResponseResult(New WebApiSuccessChangeResponse() With {.success = r, .message = err})

    End Function

    Private Function ADEnabled() As HttpResponseMessage

        Dim err As String = String.Empty
        Dim r As Boolean = False
        Try
            ' Active Directory is reported as enabled when the LDAPHOSTNAME option is non-empty;
            ' no connection to it is attempted.
            If Not String.IsNullOrEmpty(ConfigOpt.GetOption("LDAPHOSTNAME", "")) Then
                r = True
            End If
        Catch ex As Exception
            err = ex.Message
            ' The inner exception's message is appended on a new line so that configuration read
            ' failures keep their detail.
            If ex.InnerException IsNot Nothing Then
                err = err & vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return WebAPIHelper.ResponseResult(New WebApiSuccessChangeResponse() With {.success = r, .message = err})

    End Function

    ''' <summary>
    ''' Update new password
    ''' </summary>
    <HttpPost>
    Public Function UpdatePassword(message As HttpRequestMessage) As HttpResponseMessage

        Try

            Dim payLoad As String = Request.Content.ReadAsStringAsync().Result
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim param As ForgotPasswordArgs
            ' Accepts a JSON body or a query-string style body, then forwards the three fields to
            ' the typed overload.
            If IsJson(payLoad) Then
                param = js.Deserialize(Of ForgotPasswordArgs)(payLoad)
            Else
                param = WebAPIHelper.ConvertQueryStringToObject(Of ForgotPasswordArgs)(payLoad)
            End If
            Return UpdatePassword(param.email, param.code, param.newpassw)

        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
        End Try

    End Function

    ''' <summary>
    ''' Update new password
    ''' </summary>
    <HttpPost>
    Public Function UpdatePassword(email As String,
                                   code As String,
                                   newpassw As String
                                   ) As HttpResponseMessage
        Dim err As String = String.Empty
        Dim r As Boolean = False
        ' The email, code and new password are handed together to
        ' ForgotPasswordActions.UpdatePassword, which decides success and fills err.
        r = ForgotPasswordActions.UpdatePassword(email, code, newpassw, err)
        Return WebAPIHelper.ResponseResult(New WebApiSuccessChangeResponse() With {.success = r, .message = err})

    End Function

End Class
