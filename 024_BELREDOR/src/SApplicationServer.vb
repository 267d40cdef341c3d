' Represents one application-server connection as an XUser. Received bytes are pushed into the
' XmppConnection's stream parser. Each parsed element is then handed to SSActions.ProcessData on a
' thread-pool thread. The stream start, error and end handlers and the disconnect handler catch
' nothing and do nothing. Outgoing data, whether bytes or a string converted to bytes, goes out
' through the inherited _userConnection.
Imports BELREDOR
Imports BELREDOR.OMUser
Imports System.Threading
Imports BELREDOR.OMSockets
Imports BELREDOR.Packet.protocol

Public Class SApplicationServer
    Inherits XUser

    Public ServerIP As String, ServerPort As String

    ''' <summary>
    ''' on xml stream start
    ''' </summary>
    Protected Overrides Sub OnStreamStart(sender As OMConnection, e As Node)
        Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' on xml stream error
    ''' </summary>
    Protected Overrides Sub OnStreamError(sender As OMConnection, ex As Exception)
        Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' on xml stream end
    ''' </summary>
    Protected Overrides Sub OnStreamEnd(sender As OMConnection, e As Node)
        Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' on xml stream element
    ''' </summary>
    Protected Overrides Sub OnStreamElement(sender As OMConnection, e As Node)
        Try
            ' Queuing moves element handling off the receiving thread. Thread-pool items carry no
            ' ordering guarantee, so elements may be processed concurrently or out of arrival
            ' order.
            ThreadPool.QueueUserWorkItem(AddressOf ProcessData, e)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ProcessData(e As Node)
        Try
            ' Exceptions are swallowed here because an unhandled exception on a thread-pool thread
            ' would end the process.
            SSActions.ProcessData(Me, e)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' on socket received data
    ''' </summary>
    Protected Overrides Sub OnReceived(s As BELREDOR.OMSockets.OMConnection, ByVal b As Byte())
        ' The cast requires the connection to be an XmppConnection; any other OMConnection type
        ' raises InvalidCastException.
        CType(s, XmppConnection).PushStreamData(b)
    End Sub

    ''' <summary>
    ''' on socket disconnect
    ''' </summary>

    Protected Overrides Sub onDisconnected(s As BELREDOR.OMSockets.OMConnection, e As EventArgs)
        Try
        Catch
        End Try
    End Sub

    Public Overrides Sub Send(ByVal b As Byte())
        _userConnection.Send(b)
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        ' The string is converted with Func.StringToBytes and then written to the same connection
        ' as the byte overload.
        _userConnection.Send(BELREDOR.ValvaTec.Func.StringToBytes(s))
    End Sub

    Private Class SASMessage
        Public lUser As SApplicationServer
        Public flag As UShort
        Public dest As String
        Public data As Byte()
        Public decryptData As Byte()
    End Class
End Class
