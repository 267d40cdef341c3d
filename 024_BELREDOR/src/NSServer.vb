Imports System.Net.WebSockets

Class NSServer

    Private _httpListener As Net.HttpListener

    Public Sub New()
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Starts the listener on the given prefix and begins the accept chain. It returns right away
    ''' because HttpClientConnect is an Async Sub.
    ''' </summary>
    Public Sub StartServer(httpListenerPrefix As String)

        Try

            _httpListener = New Net.HttpListener()
            _httpListener.Prefixes.Add(httpListenerPrefix)
            _httpListener.Start()
            Console.WriteLine("Listening...")

            Me.HttpClientConnect(_httpListener)

        Catch ex As Exception
            AppendLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Safe to call more than once: the listener is nulled after stopping, so a second call does
    ''' nothing.
    ''' </summary>
    Public Sub StopServer()

        Try

            If _httpListener IsNot Nothing Then
                _httpListener.Stop()
                _httpListener = Nothing
            End If

        Catch ex As Exception
            AppendLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Waits for one request and then re-arms itself before handling it, so the next client can be
    ''' accepted while this one is processed. Requests that are not WebSocket upgrades receive a 400
    ''' response.
    ''' </summary>
    Private Async Sub HttpClientConnect(httpListener As Net.HttpListener)
        Try
            ' After StopServer, GetContextAsync fails; the exception is logged and the accept
            ' chain ends.
            Dim httpListenerContext As Net.HttpListenerContext = Await httpListener.GetContextAsync()

            Me.HttpClientConnect(httpListener)

            If httpListenerContext.Request.IsWebSocketRequest Then
                ProcessRequest(httpListenerContext)
            Else
                httpListenerContext.Response.StatusCode = 400
                httpListenerContext.Response.Close()
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Async Sub ProcessRequest(httpListenerContext As Net.HttpListenerContext)

        Try
            Dim webSocketContext As WebSocketContext = Nothing

            Try
                webSocketContext = Await httpListenerContext.AcceptWebSocketAsync(subProtocol:=Nothing)

                ' These headers are added only after the upgrade has been accepted.
                If httpListenerContext.Request.HttpMethod = "OPTIONS" Then
                    httpListenerContext.Response.AddHeader("Access-Control-Allow-Headers",
                                                       "Content-Type, Accept, X-Requested-With")
                    httpListenerContext.Response.AddHeader("Access-Control-Allow-Methods",
                                                       "GET, POST")
                    httpListenerContext.Response.AddHeader("Access-Control-Max-Age",
                                                       "1728000")
                End If

                httpListenerContext.Response.AppendHeader("Access-Control-Allow-Origin",
                                                          "*")

                Dim remoteAddress As String = httpListenerContext.Request.RemoteEndPoint.Address.ToString

                Console.WriteLine("Connected: IPAddress {0}",
                                  remoteAddress)
            Catch ex As Exception
                ' A failed upgrade is answered with a 500 response, and the method returns before
                ' any NSConnection is created.
                httpListenerContext.Response.StatusCode = 500
                httpListenerContext.Response.Close()
                Console.WriteLine("Exception: {0}", ex)
                Return
            End Try

            Dim webSocket As WebSocket = webSocketContext.WebSocket

            ' No reference is kept here, because the constructor registers the connection in
            ' NSConnectionCollection and starts its own receive loop.
            Dim w As New NSConnection(webSocket)

        Catch ex As Exception
            AppendLog(ex)
        End Try

    End Sub
End Class
