' Defines field-only classes that bundle values for broadcasting, favorites and server logins,
' short login type codes, and ApplicationServer, an XUser connection. Each incoming stream element
' is queued to the thread pool and passed to CSActions.ProcessData together with the receiving
' server. A disconnect removes the connection and then runs CSActions.Offline_Process. Every send
' overload ends up writing bytes to the underlying user connection.
Imports BELREDOR.Packet.protocol
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.ValvaTec
Imports LINQtoCSV
Imports BELREDOR.OMUser
Imports Newtonsoft.Json
Imports BELREDOR.OMMailer
Imports BELREDOR.OMSockets

Partial Public Class CSActions
End Class

''' <summary>
''' Bundles one payload element with the user, user type, company and message type, so they travel
''' as a single object.
''' </summary>
Friend Class SendAllUserArg
    Public UserID As Int64
    Public Data As BELREDOR.Packet.protocol.Element
    Public UserType As AllUserType
    Public CompanyID As Integer
    Public MessageType As BELREDOR.ValvaTec.Commands.MESSAGE_TYPE
End Class

Public Class FavoriteUserArg
    Public User As ApplicationServer
    Public IQ As BELREDOR.Packet.protocol.iq.RosterIq
End Class
Public Class DirectApplicationServerLoginArg
    Public AServer As ApplicationServer
    Public Data As String
End Class
Public Class ApplicationServerLoginArg
    Public XConnection As BELREDOR.OMSockets.XmppConnection
    Public AServer As ApplicationServer
    Public Data As String
End Class
''' <summary>
''' These constants have no As clause, so each one takes the String type from its literal.
''' </summary>
Public Class LoginTypes
    Public Const RemoteServer = "RS"
    Public Const RemoteServerUser = "RSU"
    Public Const RemoteServerTest = "RST"
    Public Const RemoteServerConnectionRequest = "RSC"
    Public Const ClientVersion = "CV"
End Class


Public Class ApplicationServer
    Inherits XUser
    Protected Friend IPAddress As String
    Protected Friend Port As String
    Public IsTempServer As Boolean
    ''' <summary>
    ''' Stream start, error and end take no action here; connection loss is handled in
    ''' onDisconnected.
    ''' </summary>
    Protected Overrides Sub OnStreamStart(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)

    End Sub
    Protected Overrides Sub OnStreamError(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal ex As System.Exception)

    End Sub
    Protected Overrides Sub OnStreamEnd(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)

    End Sub


    ''' <summary>
    ''' Handling moves off the socket callback, so separately queued elements can run at the same
    ''' time and finish in any order.
    ''' </summary>
    Protected Overrides Sub OnStreamElement(ByVal sender As BELREDOR.OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessData, e)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ProcessData(ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            ' Exceptions are caught and logged here because an unhandled exception on a thread-pool thread
            ' would end the whole process.
            CSActions.ProcessData(Me, e)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As BELREDOR.OMSockets.OMConnection, ByVal b() As Byte)

    End Sub
    ''' <summary>
    ''' A failure in removal or offline processing is logged rather than passed back to the socket
    ''' layer.
    ''' </summary>
    Protected Overrides Sub onDisconnected(ByVal s As BELREDOR.OMSockets.OMConnection, ByVal e As System.EventArgs)
        Try
            System.Console.WriteLine("Fire AS onDisconnected : " + Key)
            Me.RemoveConnection(s)
            CSActions.Offline_Process(Me)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Element sends are turned into node text, then into bytes by StringToBytes, and end here.
    ''' </summary>
    Public Overrides Sub Send(ByVal b() As Byte)
        Me._userConnection.Send(b)
    End Sub
    Public Overloads Sub Send(s As String)
        Me.Send(BELREDOR.ValvaTec.Func.StringToBytes(s))
    End Sub
    Public Overrides Sub Send(ByVal el As BELREDOR.Packet.protocol.Element)
        Me.Send(CType(el, Node).ToString)
    End Sub


    ''' <summary>
    ''' Groups a server with a flag, a destination, and raw and decrypted payload bytes.
    ''' </summary>
    Private Class ASMessage
        Public lUser As ApplicationServer
        Public flag As UInt16
        Public dest As String
        Public data As Byte()
        Public decryptData As Byte()
    End Class

End Class
