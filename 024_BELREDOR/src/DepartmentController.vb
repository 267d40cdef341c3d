''' <summary>
''' Returns every group of the given company from gLS.GetGroupList as a PagingResult. The total is
''' simply the count of that list, so no paging is applied here.
''' </summary>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class DepartmentController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' get departments
    ''' </summary>
    ''' <param name="companyId"></param>
    ''' <returns></returns>
    <System.Web.Http.HttpGet()>
    Public Function GetDepartments(companyId As Long) As PagingResult
        Dim total As Integer
        Dim result = gLS.GetGroupList(companyId)
        total = result.Count
        Dim model As New PagingResult
        model.total = total
        model.rows = result
        Return model
    End Function

End Class
