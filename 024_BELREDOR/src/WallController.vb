' Serves wall requests: GET commands chosen by the id route value return the company's user list,
' a chosen set of users or the caller's own profile, and the POST OAUTH command passes an access
' token on to the caller as a message. Every handler identifies the caller by running the
' Authorization-ot header through WallToken.Decrypt. Failures come back as a WebApiResponse
' carrying the error text rather than being thrown.
Imports System.Net.Http
Imports System.Web.Http

Imports BELREDOR.CALTANIA.DTO

Public Class WallController
    Inherits ApiController

    ''' <summary>
    ''' Web API picks this overload when the request carries only an id. The command is upper-cased
    ''' first, so "get_details" and "GET_DETAILS" both match, while an empty or missing id falls to
    ''' the Invalid Command reply.
    ''' </summary>
    <HttpGet>
    Public Function Process(id As String) As HttpResponseMessage
        Try
            If Not String.IsNullOrEmpty(id) Then
                id = id.ToUpper()
            End If
            Select Case id
                Case "GET_DETAILS"
                    Return GetUsers()
                Case "VALIDATE_TOKEN"
                    Return IsValidUser()
                Case Else
                    Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = "Invalid Command!"})
            End Select
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Web API chooses this overload over the single-argument Process when the request also
    ''' supplies a users value. That value holds pipe-separated user IDs, and only USER_DETAILS uses
    ''' it.
    ''' </summary>
    <HttpGet>
    Public Function Process(id As String, users As String) As HttpResponseMessage
        Try
            If Not String.IsNullOrEmpty(id) Then
                id = id.ToUpper()
            End If
            Select Case id
                Case "USER_DETAILS"
                    Return GetUsers(users)
                Case Else
                    Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = "Invalid Command!"})
            End Select
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Returns every wall user of the request's company, filtered by the restriction type and
    ''' groups of the loaded "Output Wall" plugin. With no plugin list or no such plugin, both
    ''' filters stay empty strings.
    ''' </summary>
    Private Function GetUsers() As HttpResponseMessage
        Dim response As New WebApiWallListResponse
        Dim errorMessage As String = String.Empty
        Try
            Dim wallToken As WallToken = WallToken.Decrypt(APIActions.GetHeaderValueFromHttpRequest(Me.Request, "Authorization-ot"))

            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)
            Dim pluginRestrictionType As String = String.Empty
            Dim pluginRestrictionGroups As String = String.Empty
            If gOutputPlugins IsNot Nothing Then
                Dim wallPlugin As BELREDOR.Plugin.PluginDetails = gOutputPlugins.Plugins.Where(Function(p) p.Name = "Output Wall").FirstOrDefault
                If wallPlugin IsNot Nothing Then
                    pluginRestrictionType = wallPlugin.RestrictionType
                    pluginRestrictionGroups = wallPlugin.RestrctionGroups
                End If
            End If

            ' When the lookup returns Nothing, the reply is the list response with its fields
            ' unset, not an error.
            Dim wall_users As Object() = gLS.GetAllUsersForWall(companyID, pluginRestrictionType, pluginRestrictionGroups)
            If wall_users IsNot Nothing Then
                response.users = wall_users
                response.entity_id = companyID
                response.user_id = wallToken.UserID
                response.is_admin = gLS.IsValidManagerUser(wallToken.UserID)
                ' Lets the client translate the role codes A, M and U into display names.
                response.user_roles = New With {.A = "Administrator", .M = "Manager", .U = "User"}
            End If
        Catch ex As Exception
            ' Any exception, including one from token decryption, turns the reply into a plain
            ' WebApiResponse with that message instead of the list response.
            errorMessage = ex.Message
        End Try
        If String.IsNullOrEmpty(errorMessage) Then
            Return WebAPIHelper.ResponseResult(response)
        Else
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = errorMessage})
        End If
    End Function

    ''' <summary>
    ''' Builds the same reply as the parameterless GetUsers, but limited to the listed IDs and with
    ''' no plugin restrictions applied.
    ''' </summary>
    Private Function GetUsers(userIds As String) As HttpResponseMessage
        Dim response As New WebApiWallListResponse
        Dim errorMessage As String = String.Empty
        Try
            Dim wallToken As WallToken = WallToken.Decrypt(APIActions.GetHeaderValueFromHttpRequest(Me.Request, "Authorization-ot"))
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)
            ' For example, "12|7|30" becomes {12, 7, 30}. An empty or non-numeric piece, as in
            ' "5||6", makes Long.Parse throw, and the reply carries that exception message.
            Dim ids() As Long = userIds.Split("|"c).Select(Function(u) Long.Parse(u)).ToArray()
            Dim wall_users As Object() = gLS.GetUsersForWall(companyID, ids)
            If wall_users IsNot Nothing Then
                response.users = wall_users
                response.entity_id = companyID
                response.user_id = wallToken.UserID
                response.is_admin = gLS.IsValidManagerUser(wallToken.UserID)
                response.user_roles = New With {.A = "Administrator", .M = "Manager", .U = "User"}
            End If
        Catch ex As Exception
            errorMessage = ex.Message
        End Try
        If String.IsNullOrEmpty(errorMessage) Then
            Return WebAPIHelper.ResponseResult(response)
        Else
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = errorMessage})
        End If
    End Function

    ''' <summary>
    ''' Checks the header token and returns its owner's profile. When decryption yields Nothing, the
    ''' reply is an empty validate response, not an error.
    ''' </summary>
    Private Function IsValidUser() As HttpResponseMessage
        Try
            Dim response As New WebApiWallValidateResponse
            Dim token As String = APIActions.GetHeaderValueFromHttpRequest(Me.Request, "Authorization-ot")
            Dim wallToken As WallToken = WallToken.Decrypt(token)
            If wallToken IsNot Nothing Then
                Dim profile As BELREDOR.CALTANIA.DTO.User = gLS.GetUser(wallToken.UserID)
                response.user_id = profile.UserID
                response.first_name = profile.DisplayName
                response.email = profile.Email
                response.entity_id = profile.CompanyID.Value
                response.user_role = profile.Role
                ' Returns the caller's own header token after passing it through
                ' ReplaceSpecialToString.
                response.auth_token = WallToken.ReplaceSpecialToString(token)
                ' Invariant culture keeps the year-month-day layout fixed whatever the server's
                ' regional settings.
                response.expiry_date = wallToken.ExpireDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            End If
            Return WebAPIHelper.ResponseResult(response)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = ex.Message})
        End Try
    End Function

    <HttpPost>
    Public Function ProcessPost(id As String) As HttpResponseMessage
        Try
            Dim response As HttpResponseMessage
            Dim result = Me.Request.Content.ReadAsStringAsync().Result
            Dim args As WallOAuthArgs
            Dim jsonSerial As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' A JSON body is deserialized directly. Anything else is read as a query string such
            ' as access_token=...&error=..., filling the same WallOAuthArgs properties.
            If modCommon.IsJson(result) Then
                args = jsonSerial.Deserialize(Of WallOAuthArgs)(result)
            Else
                args = WebAPIHelper.ConvertQueryStringToObject(Of WallOAuthArgs)(result)
            End If
            If Not String.IsNullOrEmpty(id) Then
                id = id.ToUpper()
            End If
            ' Only OAUTH is handled, and the error field of the parsed arguments is not read here.
            Select Case id
                Case "OAUTH"
                    response = ProcessOAuth(args.access_token)
                Case Else
                    response = WebAPIHelper.ResponseResult(New WebApiResponse With {.message = "Invalid Command!"})
            End Select
            Return response
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {.message = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' Looks up the token's owner in LSUserCollection by ID and sends that profile a normal message
    ''' from its own Jid. The body is the access token, tagged with mt, cmd and pname attributes. An
    ''' empty message in the reply means the send was made.
    ''' </summary>
    Private Function ProcessOAuth(access_token As String)
        Dim response As New WebApiResponse
        Try
            Dim wallToken As WallToken = WallToken.Decrypt(APIActions.GetHeaderValueFromHttpRequest(Me.Request, "Authorization-ot"))
            If wallToken IsNot Nothing Then
                Dim profile As MultiUser = LSUserCollection.GetUserByID(wallToken.UserID)
                If profile IsNot Nothing Then
                    Dim m As New BELREDOR.Packet.protocol.client.Message
                    m.Type = BELREDOR.Packet.protocol.client.MessageType.normal
                    m.From = profile.Jid
                    m.SetAttribute("mt", 5)
                    m.SetAttribute("cmd", 88)
                    m.SetAttribute("pname", wallToken.UserName)
                    m.Body = access_token
                    profile.Send(m)
                Else
                    response.message = "Invalid User!"
                End If
            Else
                response.message = "Invalid Token!"
            End If
        Catch ex As Exception
            response.message = ex.Message
        End Try
        Return WebAPIHelper.ResponseResult(response)
    End Function

End Class
