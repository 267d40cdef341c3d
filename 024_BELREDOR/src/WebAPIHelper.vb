Imports System.Net
Imports System.Net.Http

''' <summary>
''' The Web API controllers' helpers (written from their callers). SerializeObjectToString and
''' DeserializeStringToObject are those of the task plug-in's copy (021 CloudTaskModel.vb, not
''' built); this is the one built.
''' </summary>
Public Class WebAPIHelper
    ''' <summary>Key of the access tokens; what it is, is not in this repository.</summary>
    Private Const ACCESS_TOKEN_KEY As String = "ACCESS_TOKEN_KEY_PLACEHOLDER"

    Public Shared Function SerializeObjectToString(obj As Object) As String
        Dim webscriptSerializer As New Web.Script.Serialization.JavaScriptSerializer
        Return webscriptSerializer.Serialize(obj)
    End Function

    Public Shared Function DeserializeStringToObject(response As String) As Object
        Dim webscriptSerializer As New Web.Script.Serialization.JavaScriptSerializer
        ' A JSON object comes back as a dictionary keyed by string, which callers index by name.
        Return webscriptSerializer.DeserializeObject(response)
    End Function

    ''' <summary>The object as the JSON body of a 200 answer.</summary>
    Public Shared Function ResponseResult(obj As Object) As HttpResponseMessage
        Return New HttpResponseMessage(HttpStatusCode.OK) With {
            .Content = New StringContent(SerializeObjectToString(obj), Encoding.UTF8, "application/json")}
    End Function

    ''' <summary>A form body ("a=1&amp;b=x") as a T whose members carry the field names.</summary>
    Public Shared Function ConvertQueryStringToObject(Of T)(query As String) As T
        Dim fields = Web.HttpUtility.ParseQueryString(If(query, String.Empty))
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each name As String In fields.AllKeys
            If name IsNot Nothing Then values(name) = fields(name)
        Next
        Return New Web.Script.Serialization.JavaScriptSerializer().ConvertToType(Of T)(values)
    End Function

    ''' <summary>The "^"-separated fields of an access token.</summary>
    Public Shared Function DecryptAccessToken(accessToken As String) As String()
        If String.IsNullOrEmpty(accessToken) Then Return New String() {}
        Return BELREDOR.ValvaTec.Func.Decrypt(accessToken, ACCESS_TOKEN_KEY).Split("^"c)
    End Function

    ''' <summary>A token is valid when it holds at least five fields; else err tells why.</summary>
    Public Shared Function IsValidToken(accessToken As String, ByRef err As String) As Boolean
        If String.IsNullOrEmpty(accessToken) Then
            err = "AccessToken is required!"
        ElseIf DecryptAccessToken(accessToken).Length < 5 Then
            err = "Invalid AccessToken!"
        End If
        Return String.IsNullOrEmpty(err)
    End Function
End Class
