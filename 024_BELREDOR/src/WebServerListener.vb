' Hosts the embedded web server that serves the plugin folder on COMET_SERVER_PORT at every local
' address, the same port and folder Plugin uses when building plugin and task URLs. When the
' server raises OnReConnect with a key, the matching browser user gets its idle timer reset, its
' reconnection timer stopped and its queued messages sent. Start and the reconnect handler log
' failures instead of throwing, and StopServer ignores them.
Imports BELREDOR
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports OM.OMLinkServerDB
Imports OM.OMLinkServerDB.OMLinkServerDB.LinkServer
Imports System.Configuration
Imports System.IO

Public Class WebServerListener

    Private Shared _server As BELREDOR.WSHosting.Server

    '--------------------------------------------------------------------
    Public Shared ReadOnly Property Server As BELREDOR.WSHosting.Server
        Get
            Return _server
        End Get
    End Property

    '--------------------------------------------------------------------
    Public Shared Sub Start()
        Dim AppLocation As String = System.Reflection.Assembly.GetExecutingAssembly.Location.ToString()
        Dim ApplicationPath As Integer = AppLocation.LastIndexOf("\"c) + 1
        Dim wwwrootPath As String = Left(AppLocation, ApplicationPath)

        Try
            _server = New BELREDOR.WSHosting.Server(BELREDOR.ValvaTec.Constants.COMET_SERVER_PORT, "/", gPLUGINPHYSICALPATH, Net.IPAddress.Any, String.Empty, 0, False, False)
            ' The handler is attached before Start, so reconnect events raised once the server
            ' runs reach it.
            AddHandler _server.OnReConnect, AddressOf StartReConnectTimer
            _server.Start()
        Catch ex As Exception
            ValvaTec.Func.AppendFile(String.Concat("Unable to successfully start and bind to the Server Port. Check your configuration file and ensure nothing is currently listening on the configured port." & ControlChars.Cr & ControlChars.Lf & ex.Message & ControlChars.Cr & ControlChars.Lf & ex.Source & ControlChars.Cr & ControlChars.Lf & ex.StackTrace))
        End Try
    End Sub

    '--------------------------------------------------------------------
    Public Shared Sub StopServer()
        Try
            ' Calling this before Start or a second time does nothing, because the field is
            ' Nothing.
            If _server Is Nothing Then Return
            _server.ShutDown()
            _server = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub StartReConnectTimer(ByVal key As String)
        Try
            Dim lsmUser As LSBrowserUser = Nothing

            ' An unknown key returns Nothing and nothing happens; any exception is logged together
            ' with the key.
            lsmUser = MobiFunc.GetUser(key)

            If lsmUser IsNot Nothing Then
                lsmUser.ResetIdleTimer()
                lsmUser.StopReconnectionTimer()
                lsmUser.SendFromQueue()
            End If
        Catch ex As Exception
            ValvaTec.Func.AppendFile(String.Format("*** Error in StartReConnectTimer ({0}): {1}", key, ex.Message))
        Finally
        End Try
    End Sub
End Class
