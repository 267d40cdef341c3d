Imports BELREDOR
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports System.Web.Http
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports System.Web.Http.Description

''' <summary>
''' Request body for the department Add and Update actions. A field left at "-1" means "not
''' supplied": Add turns it into an empty value, or "0" for blockfile, while Update keeps the
''' department's stored value.
''' </summary>
Public Class GroupArgs

    Private _departmentname As String
    Public Property departmentname() As String
        Get
            Return _departmentname
        End Get
        Set(value As String)
            _departmentname = value
        End Set
    End Property
    ''' <summary>
    ''' When a JSON payload omits this field, the "-1" default survives deserialization and acts as
    ''' the "not supplied" marker that Add and Update test for.
    ''' </summary>
    Private _restrictiontype As String = "-1"
    Public Property restrictiontype() As String
        Get
            Return _restrictiontype
        End Get
        Set(value As String)
            _restrictiontype = value
        End Set
    End Property
    Private _restrictiondepartments As String = "-1"
    Public Property restrictiondepartments() As String
        Get
            Return _restrictiondepartments
        End Get
        Set(value As String)
            _restrictiondepartments = value
        End Set
    End Property
    ''' <summary>
    ''' Save turns this into a Boolean by comparing it with "1", so only the exact string "1" blocks
    ''' files; "0", "true" or an empty string all leave BlockFile False.
    ''' </summary>
    Private _blockfile As String = "-1"
    Public Property blockfile() As String
        Get
            Return _blockfile
        End Get
        Set(value As String)
            _blockfile = value
        End Set
    End Property

End Class

''' <summary>
''' Department CRUD endpoints. Every action first resolves the caller's company from the request, so
''' lookups and saves are scoped to that company. Failures are returned as a WebApiResponse message
''' instead of being thrown.
''' </summary>
Public Class DepartmentsController
    Inherits ApiController

    ''' <summary>
    ''' Get a single department
    ''' </summary>
    <HttpGet>
    Public Function GetDepartment(id As String) As HttpResponseMessage

        Dim response As WebApiSingleListResponse = New WebApiSingleListResponse()
        Dim err As String = String.Empty

        Try

            ' The company ID comes from the request, so an id that belongs to another company is
            ' looked up under the caller's company only.
            Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)

            Dim g As Object = gLS.GetExportGroup(customerID, id)
            ' A Nothing result is treated as "not found" and reported as a message, not as an
            ' exception.
            If g IsNot Nothing Then
                response.row = g
            Else
                err = String.Format("{0} department does not exists!", id)
            End If


        Catch ex As Exception
            err = ex.Message
        End Try

        ' Success depends only on err being empty, so a not-found id and an exception produce the
        ' same kind of message response.
        If String.IsNullOrEmpty(err) Then
            Return WebAPIHelper.ResponseResult(response)
        Else
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = err})
        End If

    End Function

    ''' <summary>
    ''' Get list of departments
    ''' </summary>
    <HttpGet>
    Public Function GetDepartments() As HttpResponseMessage

        Dim response As WebApiListResponse = New WebApiListResponse()
        Dim err As String = String.Empty

        Try

            Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)

            Dim groups() As Object = gLS.GetExportGroupList(customerID)
            ' A Nothing list leaves rows unset and still returns success, so "no departments" is
            ' not an error.
            If (groups IsNot Nothing) Then
                response.rows = groups
            End If
        Catch ex As Exception
            err = ex.Message
        End Try

        If String.IsNullOrEmpty(err) Then
            Return WebAPIHelper.ResponseResult(response)
        Else
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = err})
        End If

    End Function

    ''' <summary>
    ''' Add new department
    ''' </summary>
    <HttpPost>
    Public Function Add(message As HttpRequestMessage) As HttpResponseMessage

        Try

            ' The body is read synchronously by blocking on the task's Result.
            Dim payLoad As String = Request.Content.ReadAsStringAsync().Result
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim param As GroupArgs
            ' Both JSON bodies and form or query-string style bodies are accepted; IsJson decides
            ' which parser is used.
            If IsJson(payLoad) Then
                param = js.Deserialize(Of GroupArgs)(payLoad)
            Else
                param = WebAPIHelper.ConvertQueryStringToObject(Of GroupArgs)(payLoad)
            End If
            ' Null and "-1" are both normalised to "no restriction". For example, the payload
            ' {"departmentname":"Sales"} becomes restrictiontype "", restrictiondepartments "" and
            ' blockfile "0".
            If param.restrictiontype Is Nothing Then param.restrictiontype = String.Empty
            If param.restrictiontype = "-1" Then
                param.restrictiontype = String.Empty
            End If
            If param.restrictiondepartments Is Nothing Then param.restrictiondepartments = String.Empty
            If param.restrictiondepartments = "-1" Then
                param.restrictiondepartments = String.Empty
            End If
            If param.blockfile Is Nothing Then param.blockfile = "0"
            If param.blockfile = "-1" Then
                param.blockfile = "0"
            End If
            ' Forwards to the string overload, which saves with group ID 0.
            Return Add(param.departmentname, param.restrictiontype, param.restrictiondepartments, param.blockfile)

        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
        End Try


    End Function

    ''' <summary>
    ''' Add new department
    ''' </summary>
    <HttpPost>
    Public Function Add(departmentname As String,
                        Optional restrictiontype As String = "",
                        Optional restrictiondepartments As String = "",
                        Optional blockfile As String = "0") As HttpResponseMessage

        Dim response = New WebApiResponse()
        Dim group = New WebApiGroup()
        Try
            ' Group ID 0 is passed so Save builds a group without an existing ID.
            Dim r As WebApiSaveReposnse = Save(0,
                                         departmentname,
                                         restrictiontype,
                                         restrictiondepartments,
                                         blockfile)
            response.message = r.error
        Catch ex As Exception
            response.message = ex.Message
        End Try

        If String.IsNullOrEmpty(response.message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        Else
            Return WebAPIHelper.ResponseResult(response)
        End If

    End Function

    ''' <summary>
    ''' Update existing department
    ''' </summary>
    <HttpPut>
    Public Function Update(id As String, message As HttpRequestMessage) As HttpResponseMessage

        Try

            Dim payLoad As String = Request.Content.ReadAsStringAsync().Result
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim param As GroupArgs
            If IsJson(payLoad) Then
                param = js.Deserialize(Of GroupArgs)(payLoad)
            Else
                param = WebAPIHelper.ConvertQueryStringToObject(Of GroupArgs)(payLoad)
            End If
            ' Unlike Add, no normalisation happens here, so "-1" values reach the overload below,
            ' where they mean "keep the stored value".
            Return Update(id, param.departmentname, param.restrictiontype, param.restrictiondepartments, param.blockfile)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
        End Try

    End Function

    ''' <summary>
    ''' Update existing department
    ''' </summary>
    <HttpPut>
    Public Function Update(id As String,
                           departmentname As String,
                           Optional restrictiontype As String = "-1",
                           Optional restrictiondepartments As String = "-1",
                           Optional blockfile As String = "-1") As HttpResponseMessage

        Dim response = New WebApiResponse()
        Dim group = New WebApiGroup()
        Try
            Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)
            ' The lookup is scoped to the caller's company; an unknown id returns early with a
            ' message and nothing is saved.
            Dim g As DTO.Group = gLS.GetGroup(customerID, id)
            If g Is Nothing Then
                response.message = String.Format("{0} department does not exists!", id)
                Return WebAPIHelper.ResponseResult(response)
            End If
            ' A null restriction type becomes empty rather than keeping the stored FilterType;
            ' only an explicit "-1" keeps it.
            If restrictiontype Is Nothing Then restrictiontype = String.Empty
            ' The stored FilterType is passed on unchanged; Save still maps "A" and "D", so a
            ' stored value other than those two passes straight through.
            If restrictiontype = "-1" Then restrictiontype = g.FilterType
            If restrictiondepartments = "-1" Then
                restrictiondepartments = String.Empty
                If g.RestrictionGroups IsNot Nothing Then
                    ' The stored restriction groups are turned back into comma-joined display
                    ' names, because Save expects names and resolves them to IDs again. For
                    ' example, groups named "Sales" and "HR" become "Sales,HR".
                    restrictiondepartments = String.Join(",", g.RestrictionGroups.Select(Function(f) f.DisplayName).ToArray)
                End If
            End If
            ' IIf maps the stored Boolean to the "1" or "0" string that Save compares against.
            If blockfile = "-1" Then blockfile = IIf(g.BlockFile, "1", "0")
            ' The existing group's ID is passed so the save applies to this department rather than
            ' creating a new one.
            Dim r As WebApiSaveReposnse = Save(g.GroupID, departmentname, restrictiontype, restrictiondepartments, blockfile)
            response.message = r.error
        Catch ex As Exception
            response.message = ex.Message
        End Try

        If String.IsNullOrEmpty(response.message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        Else
            Return WebAPIHelper.ResponseResult(response)
        End If

    End Function

    ''' <summary>
    ''' Shared by Add and Update. Builds a WebApiGroup for the caller's company and hands it to
    ''' APIActions.SaveGroup. Errors come back in the result's error field and are never thrown.
    ''' </summary>
    Private Function Save(groupid As Long,
                          departmentname As String,
                          restrictiontype As String,
                          restrictiondepartments As String,
                          blockfile As String) As WebApiSaveReposnse
        Dim response = New WebApiSaveReposnse()
        Dim group = New WebApiGroup()
        Try
            Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)
            ' This starts as an empty array, so a department with no restriction names is saved
            ' with an empty RestrictionGroups list.
            Dim rg() As String = {}
            If restrictiontype Is Nothing Then restrictiontype = String.Empty
            ' Only "A" and "D" are rewritten, to "GG" and "DG"; any other value, including empty,
            ' is stored as given.
            If restrictiontype.Equals("A") Then restrictiontype = "GG"
            If restrictiontype.Equals("D") Then restrictiontype = "DG"
            If Not String.IsNullOrEmpty(restrictiondepartments) Then
                ' Names are lowercased and split on commas, and empty entries are dropped before
                ' they are resolved to IDs. For example, "Sales,,HR" becomes {"sales","hr"}.
                Dim rgs() As Long = gLS.GetGroupIDs(customerID, restrictiondepartments.ToLower.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries))
                ' The resolved numeric IDs are stored as strings in RestrictionGroups.
                rg = rgs.Select(Of String)(Function(v As Long) v.ToString).ToArray
            End If

            group.GroupID = groupid
            group.CompanyID = customerID
            group.GroupName = departmentname
            group.FilterType = restrictiontype
            group.RestrictionGroups = rg
            group.BlockFile = blockfile.Equals("1")
            response = APIActions.SaveGroup(group)
        Catch ex As Exception
            ' If SaveGroup throws, the response returned is the original empty instance, now
            ' carrying only the exception message.
            response.error = ex.Message
        End Try
        Return response

    End Function

    ''' <summary>
    ''' Remove department
    ''' </summary>
    <HttpDelete>
    Public Function Delete(id As String) As HttpResponseMessage

        Dim response = New WebApiResponse()

        Try
            Dim customerID As Long = APIActions.GetCompanyIDFromHttpRequest(Request)
            ' The department is resolved by id within the company first, and deletion then uses
            ' its numeric GroupID.
            Dim group As DTO.Group = gLS.GetGroup(customerID, id)
            If group IsNot Nothing Then
                Dim d = APIActions.DeleteGroup(customerID, group.GroupID)
                response.message = d.error
            Else
                response.message = String.Format("{0} department does not exists!", id)
            End If
        Catch ex As Exception
            response.message = ex.Message
        End Try

        ' An empty message, whether DeleteGroup reported no error or not, is reported as success.
        If String.IsNullOrEmpty(response.message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        Else
            Return WebAPIHelper.ResponseResult(response)
        End If

    End Function

End Class
