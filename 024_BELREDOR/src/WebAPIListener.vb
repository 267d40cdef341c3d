' Starts and stops a self-hosted OWIN Web API server whose routes are grouped by URL prefix. Every
' prefix except ntapi and calendar passes through its own token-inspecting message handler before
' reaching the controller dispatcher. StartListen decides from the API count, the plugin check and
' the WebAPI option whether to run at all, picks http or https from the APISSLCertificate setting,
' and records the outcome in gIsWebEnabled and gIsSSLWebApi. StopListen disposes the host, and
' Status reports the last netsh output when the certificate binding did not succeed.
Imports System.Web.Http
Imports System.Web.Http.SelfHost
Imports System.Net.Http.Formatting

Imports OM.Packet.protocol.client

Imports BELREDOR.OMLS
Imports BELREDOR.ValvaTec.Func

<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class WebAPIListener
    Implements IListener
    ''' <summary>
    ''' Stays Nothing unless https was set up, which Status reads as no error.
    ''' </summary>
    Private _netshServices As NetshServices = Nothing

    Private _webApp As IDisposable

    ''' <summary>
    ''' Empty when no certificate binding was attempted or when it succeeded; otherwise the last
    ''' netsh output.
    ''' </summary>
    Public ReadOnly Property Status As String
        Get
            If _netshServices Is Nothing OrElse _netshServices.ISSSLRunSuccess Then
                Return ""
            Else
                Return _netshServices.LastNetShResult
            End If
        End Get
    End Property

    Public Sub Init() Implements IListener.Init
        StartListen()
    End Sub

    Public Sub StartListen() Implements IListener.StartListen
        Try
            ' Both flags are cleared first, so a start that exits early leaves them False.
            gIsWebEnabled = False
            gIsSSLWebApi = False

            ' Whether any API exists, or failing that whether the "Output Wall" plugin is present,
            ' is passed to ConfigOpt.GetOption with the WebAPI key. A False result skips hosting
            ' entirely.
            Dim isCountOfAPIMoreThanZero As Boolean = (gLS.GetAPICount() > 0)
            If Not isCountOfAPIMoreThanZero Then
                isCountOfAPIMoreThanZero = gLS.CheckPluginExists(New String() {"Output Wall"})
            End If
            If Not CBool(ConfigOpt.GetOption("WebAPI", isCountOfAPIMoreThanZero)) Then
                Exit Sub
            End If
            Dim SSLCertificateSetting As BELREDOR.CALTANIA.DTO.Settings = gLS.GetSettingsByBigType(gCOMPANYID, "APISSLCertificate")
            gIsWebEnabled = True
            Dim isSSL As Boolean = False
            If SSLCertificateSetting IsNot Nothing Then
                isSSL = Not String.IsNullOrEmpty(SSLCertificateSetting.Value)
            End If
            gIsSSLWebApi = isSSL
            Dim webApiBaseAddress As String = String.Format("{1}://+:{0}/", LSConfigure.ListenWebAPIServerPort, IIf(isSSL, "https", "http"))
            ' Hosted by OWIN (the Web API self-host is not to be had); an https address takes the
            ' certificate netsh binds below.
            Dim config As New HttpConfiguration()
            ' Each inspector wraps its own HttpControllerDispatcher over the shared config, so a
            ' route given that handler runs the token check and then dispatches to the controller.
            Dim tokenInspector As New TokenInspector With {
                .InnerHandler = New Web.Http.Dispatcher.HttpControllerDispatcher(config)
            }
            Dim managerTokenInspector As New ManagerTokenInspector With {
                .InnerHandler = New Web.Http.Dispatcher.HttpControllerDispatcher(config)
            }

            Dim apiTokenInspector As New APITokenInspector With {
                .InnerHandler = New Web.Http.Dispatcher.HttpControllerDispatcher(config)
            }
            Dim wallTokenInspector As New WallTokenInspector With {
                .InnerHandler = New Web.Http.Dispatcher.HttpControllerDispatcher(config)
            }

            Dim outputTokenInspector As New OutputAPITokenInspector With {
               .InnerHandler = New Web.Http.Dispatcher.HttpControllerDispatcher(config)
           }
            ' Web API tries routes in the order added and takes the first match. A two-segment
            ' ntapi path therefore binds its second segment as id before the {action} route is
            ' tried, and api/{controller}/{id} likewise comes ahead of api/{controller}/{action}.
            config.Routes.MapHttpRoute("DefaultApiWithoutArgument", "ntapi/{controller}")
            config.Routes.MapHttpRoute("DefaultApi", "ntapi/{controller}/{id}", New With {.id = RouteParameter.Optional})
            config.Routes.MapHttpRoute("API Controller Action Without Token Inspection", "ntapi/{controller}/{action}")

            config.Routes.MapHttpRoute("API Controller Action With Token Inspection", "tapi/{controller}/{id}", New With {.id = RouteParameter.Optional}, Nothing, tokenInspector)

            config.Routes.MapHttpRoute("API Controller Action With Manager Token Inspection", "mtapi/{controller}/{action}", Nothing, Nothing, managerTokenInspector)
            config.Routes.MapHttpRoute("API Controller", "api/{controller}", Nothing, Nothing, apiTokenInspector)
            config.Routes.MapHttpRoute("API Controller ID", "api/{controller}/{id}", New With {.id = RouteParameter.Optional}, Nothing, apiTokenInspector)
            config.Routes.MapHttpRoute("API Controller Action", "api/{controller}/{action}", Nothing, Nothing, apiTokenInspector)

            config.Routes.MapHttpRoute("OfficeWall API Controller", "wapi/{controller}", Nothing, Nothing, wallTokenInspector)
            ' Unlike the other ID routes, this one gives id no default, so the id segment is
            ' required.
            config.Routes.MapHttpRoute("OfficeWall API Controller ID", "wapi/{controller}/{id}", Nothing, Nothing, wallTokenInspector)
            config.Routes.MapHttpRoute("Output API Controller", "oapi/{controller}", Nothing, Nothing, outputTokenInspector)
            config.Routes.MapHttpRoute("Output API Controller ID", "oapi/{controller}/{id}", New With {.id = RouteParameter.Optional}, Nothing, outputTokenInspector)
            config.Routes.MapHttpRoute("Output API Controller Action", "oapi/{controller}/{action}", Nothing, Nothing, outputTokenInspector)

            ' Drive file routes reuse the output token inspector.
            config.Routes.MapHttpRoute("Drive File API Controller", "fapi/{controller}", Nothing, Nothing, outputTokenInspector)
            config.Routes.MapHttpRoute("Drive File API Controller ID", "fapi/{controller}/{id}", New With {.id = RouteParameter.Optional}, Nothing, outputTokenInspector)

            ' Calendar feeds get no token handler, and both id and key are optional in the
            ' defaults.
            config.Routes.MapHttpRoute("ICal API Controller ID", "calendar/{controller}/{id}/{key}/basic.ics", New With {.id = RouteParameter.Optional, .key = RouteParameter.Optional})
            ' Removing the XML formatter leaves JSON as the format for serialized responses.
            config.Formatters.Remove(config.Formatters.XmlFormatter)

            Console.WriteLine("Web API Server Started - {0}", webApiBaseAddress)

            ' The host starts before the netsh binding below, and the returned IDisposable is kept
            ' so StopListen can shut it down.
            _webApp = Microsoft.Owin.Hosting.WebApp.Start(webApiBaseAddress, Sub(app) Owin.WebApiAppBuilderExtensions.UseWebApi(app, config))

            If isSSL Then
                _netshServices = New NetshServices()
                ' Binds the APISSLCertificate certificate to all addresses on the API port; Status
                ' later reads the result of this run.
                _netshServices.ExecuteNetShCommand("0.0.0.0", LSConfigure.ListenWebAPIServerPort, "APISSLCertificate")
            End If

        Catch ex As Exception
            ' Start-up errors are logged, along with the inner exception's full text, and are not
            ' rethrown, so the caller carries on without a web server.
            AppendFile("*** Error in WebApiStartListen: " + ex.Message)
            If ex.InnerException IsNot Nothing Then
                AppendFile("*** Error in WebApiStartListen: " + ex.InnerException.ToString)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clearing _webApp after disposal makes repeat calls return early.
    ''' </summary>
    Public Sub StopListen() Implements IListener.StopListen
        Try
            If _webApp Is Nothing Then Exit Sub
            _webApp.Dispose()
            _webApp = Nothing
        Catch ex As Exception
            AppendFile("WebAPIListener-StopListen: ", ex)
        End Try
    End Sub
End Class
