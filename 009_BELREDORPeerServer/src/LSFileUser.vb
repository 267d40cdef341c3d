' Wraps a byte-level connection for a user and routes traffic in both directions. Incoming bytes
' go to the base received event. Outgoing elements are turned into strings, then into bytes, and
' sent on the current connection. When the connection is attached with isFromConnection set, each
' received chunk is answered on that same connection with character code 27 followed by a
' semicolon. The handler that sends this reply is detached on disconnect.
Imports BELREDOR.Common.Func
Imports OM.Packet.protocol.advanced
Imports OM.Packet
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.stream
Imports OM.Packet.data.forms
Imports System.Timers

Friend Class LSFileUser
    Inherits User

    Public Event OnSent(ByVal s As OMConnection, ByVal length As Integer)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The reply handler is subscribed only here. Calling this twice with True subscribes it twice,
    ''' so each received chunk would then be answered twice.
    ''' </summary>
    Public Overloads Sub setConnection(ByVal c As OMConnection, ByVal isFromConnection As Boolean)
        Try
            setConnection(c)

            If isFromConnection Then
                AddHandler OnSent, AddressOf OnDataSent
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        Try

            ' Listeners get the bytes before OnSent fires, so the reply goes out only after they
            ' have handled the chunk. The length passed with OnSent is not used by the handler.
            RaiseEvent_Received(Me, b)
            RaiseEvent OnSent(_userConnection, b.Length)
        Catch ex As Exception
            LogData("*** Error in OnReceived: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        Try
            RaiseEvent_Disconnected(Me, e)
            RemoveHandler OnSent, AddressOf OnDataSent
            s = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while no connection is attached. The Element and String overloads both end up
    ''' here after converting their input to bytes.
    ''' </summary>
    Overrides Sub Send(ByVal bSend() As Byte)
        Try
            If _userConnection IsNot Nothing Then

                _userConnection.Send(bSend)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Overrides Sub BindSend(ByVal el As BELREDOR.Packet.protocol.Element)
        Try
            Send(el)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Overrides Sub Send(ByVal el As BELREDOR.Packet.protocol.Element)
        Try
            Send(el.ToString)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Overloads Sub Send(ByVal s As String)
        Try
            Send(StringToBytes(s))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are discarded without logging, so a failed reply never interrupts receiving.
    ''' </summary>
    Private Sub OnDataSent(ByVal sender As OMConnection, ByVal length As Integer)
        Try
            If sender IsNot Nothing Then
                sender.Send(StringToBytes(Convert.ToChar(27) & ";"))
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
