Imports System.Net
Imports System.Net.Http
Imports System.Threading

' The route handlers of the Web API (WebAPIListener maps each route prefix to one; written from
' the controllers and clients that use the routes). A request that fails the check is answered
' here and never reaches a controller.

''' <summary>tapi: the request carries a valid access token (header or query "AccessToken").</summary>
Public Class TokenInspector
    Inherits DelegatingHandler

    Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As System.Threading.Tasks.Task(Of HttpResponseMessage)
        Dim err As String = Check(request)
        If Not String.IsNullOrEmpty(err) Then
            Return System.Threading.Tasks.Task.FromResult(New HttpResponseMessage(HttpStatusCode.Unauthorized) With {
                .Content = New StringContent(WebAPIHelper.SerializeObjectToString(err), Encoding.UTF8, "application/json")})
        End If
        Return MyBase.SendAsync(request, cancellationToken)
    End Function

    ''' <summary>Empty when the request may pass, else why not.</summary>
    Protected Overridable Function Check(request As HttpRequestMessage) As String
        Dim token As String = APIActions.GetHeaderValueFromHttpRequest(request, "AccessToken")
        If String.IsNullOrEmpty(token) Then token = Web.HttpUtility.ParseQueryString(request.RequestUri.Query)("accesstoken")
        Dim err As String = String.Empty
        WebAPIHelper.IsValidToken(token, err)
        Return err
    End Function
End Class

''' <summary>mtapi: as tapi, for the manager's requests.</summary>
Public Class ManagerTokenInspector
    Inherits TokenInspector
End Class

''' <summary>
''' api: the API-Key header names a registered API; its company and title go on as the CID and
''' APITitle headers the controllers read.
''' </summary>
Public Class APITokenInspector
    Inherits TokenInspector

    Protected Overrides Function Check(request As HttpRequestMessage) As String
        Dim api = gLS.GetAPIByKey(APIActions.GetHeaderValueFromHttpRequest(request, "API-Key"))
        If api Is Nothing Then Return "Invalid API Key"
        request.Headers.Remove("CID")
        request.Headers.Remove("APITitle")
        request.Headers.Add("CID", CStr(api.CompanyID.GetValueOrDefault))
        request.Headers.Add("APITitle", api.Name)
        Return String.Empty
    End Function
End Class

''' <summary>wapi, oapi and fapi: the request carries the Authorization-ot token the controller reads.</summary>
Public Class WallTokenInspector
    Inherits TokenInspector

    Protected Overrides Function Check(request As HttpRequestMessage) As String
        If String.IsNullOrEmpty(APIActions.GetHeaderValueFromHttpRequest(request, "Authorization-ot")) Then Return "Invalid Token"
        Return String.Empty
    End Function
End Class

Public Class OutputAPITokenInspector
    Inherits WallTokenInspector
End Class
