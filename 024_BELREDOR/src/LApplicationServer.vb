' Represents a connection to an application server as an XUser. Received bytes are pushed into the
' XmppConnection's stream parser. Each parsed element is then handed to LSActions.ProcessData on a
' thread-pool thread, so elements can be processed concurrently and finish out of arrival order.
' Stream start, end and error events are ignored, and so are disconnects. Send writes raw bytes,
' or a string converted to bytes, to the inherited connection.
Imports System.Threading
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMSockets
Imports BELREDOR.Packet.protocol
Imports BELREDOR.OMUser

Public Class LApplicationServer
    Inherits XUser

    ''' <summary>
    ''' These public fields are not read anywhere in this class.
    ''' </summary>
    Public ServerIP As String
    Public ServerPort As String

    Protected Overrides Sub OnStreamStart(sender As OMConnection, e As Node)

    End Sub

    Protected Overrides Sub OnStreamError(sender As OMConnection, ex As Exception)

    End Sub

    Protected Overrides Sub OnStreamEnd(sender As OMConnection, e As Node)

    End Sub

    Protected Overrides Sub OnStreamElement(sender As OMConnection, e As Node)
        Try
            ThreadPool.QueueUserWorkItem(
                Sub(a)
                    ' The node travels as the work item's state argument and is cast back here.
                    ProcessData(CType(a, Node))
                End Sub, e)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessData(e As Node)
        Try
            LSActions.ProcessData(Me, e)
        Catch ex As Exception
            ' Processing errors are logged under this label, while a failure to queue the work
            ' item is dropped silently.
            Func.AppendFile("LApplicationServer-ProcessData", ex)
        End Try
    End Sub

    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)
        ' The connection must be an XmppConnection; any other type makes CType throw
        ' InvalidCastException.
        CType(s, XmppConnection).PushStreamData(b)
    End Sub

    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
    End Sub

    Public Overrides Sub Send(b() As Byte)
        _userConnection.Send(b)
    End Sub

    Public Overloads Sub Send(s As String)
        _userConnection.Send(Func.StringToBytes(s))
    End Sub

End Class
