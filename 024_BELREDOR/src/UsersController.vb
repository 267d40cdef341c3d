Imports BELREDOR.CALTANIA
Imports System.Web.Http
Imports System.Net.Http
Imports System.Web.Script.Serialization

''' <summary>A user's fields as api/users takes them (JSON or a form body); a field left out keeps its stored value.</summary>
Public Class UserArgs
    Public Property username As String
    Public Property password As String
    Public Property displayname As String
    Public Property email As String
    Public Property mobile As String
    Public Property title As String
    Public Property department As String
    Public Property role As String
End Class

''' <summary>
''' The company's users (the company from the API key), named by their login name: added, changed and deleted through
''' APIActions.SaveUser and DeleteUser, as DepartmentsController does for departments.
''' </summary>
Public Class UsersController
    Inherits ApiController

    ''' <summary>
    ''' Add new user
    ''' </summary>
    <HttpPost>
    Public Function Add(message As HttpRequestMessage) As HttpResponseMessage
        Return Save(New DTO.User With {.Role = "U"})
    End Function

    ''' <summary>
    ''' Update existing user
    ''' </summary>
    <HttpPut>
    Public Function Update(id As String, message As HttpRequestMessage) As HttpResponseMessage
        Dim u As DTO.User = gLS.GetUser(APIActions.GetCompanyIDFromHttpRequest(Request), id)
        If u Is Nothing Then Return Answer(New WebApiResponse() With {.message = String.Format("{0} user does not exists!", id)})
        Return Save(u)
    End Function

    Private Function Save(u As DTO.User) As HttpResponseMessage
        Dim response = New WebApiResponse()
        Try
            Dim payLoad As String = Request.Content.ReadAsStringAsync().Result
            Dim param As UserArgs = If(IsJson(payLoad), New JavaScriptSerializer().Deserialize(Of UserArgs)(payLoad), WebAPIHelper.ConvertQueryStringToObject(Of UserArgs)(payLoad))
            Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)
            Dim g As DTO.Group = If(param.department Is Nothing, Nothing, gLS.GetGroup(customerID, param.department))
            If param.department IsNot Nothing AndAlso g Is Nothing Then
                response.message = String.Format("{0} department does not exists!", param.department)
            Else
                response.message = APIActions.SaveUser(New WebApiUser With {.UserID = u.UserID, .CompanyID = customerID,
                    .LoginName = If(param.username, u.LoginName), .DisplayName = If(param.displayname, If(u.DisplayName, param.username)),
                    .Email = If(param.email, u.Email), .MobilePhone = If(param.mobile, u.MobilePhone), .Title = If(param.title, u.Notes),
                    .Role = If(param.role, u.Role), .GroupId = If(g?.GroupID, u.GroupId.GetValueOrDefault()), .CustomDepartments = u.CustomDepartments,
                    .IsManagerForAll = u.IsManagerForAll.GetValueOrDefault(), .IsPasswordEdit = param.password IsNot Nothing, .Password = param.password}).error
            End If
        Catch ex As Exception
            response.message = ex.Message
        End Try
        Return Answer(response)
    End Function

    ''' <summary>
    ''' Remove user
    ''' </summary>
    <HttpDelete>
    Public Function Delete(id As String) As HttpResponseMessage
        Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)
        Dim u As DTO.User = gLS.GetUser(customerID, id)
        If u Is Nothing Then Return Answer(New WebApiResponse() With {.message = String.Format("{0} user does not exists!", id)})
        Return Answer(New WebApiResponse() With {.message = APIActions.DeleteUser(customerID, u.UserID).error})
    End Function

    ''' <summary>Success, or the message that tells why not.</summary>
    Private Shared Function Answer(response As WebApiResponse) As HttpResponseMessage
        Return WebAPIHelper.ResponseResult(If(String.IsNullOrEmpty(response.message), New WebApiSuccessResponse(), response))
    End Function

End Class
