' Route value holder: id, name and user as route parameters, plus controller and action names.
Imports System.Web.Http

Public Class WebApiRouteClass
    Public Property id As RouteParameter
    Public Property name As RouteParameter
    Public Property user As RouteParameter
    Public Property controller As String
    Public Property action As String
End Class
