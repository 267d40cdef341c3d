' Wraps a user connection for a file transfer. Each received chunk goes out through the base
' Received event, and then OnSenderSent is raised with the chunk length. If TransferMode is
' FROM_LS when setConnection is called, OnSenderSent is wired so that every received chunk is
' answered on the same connection with the character of code &H79 followed by ";".
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.ValvaTec

Public Class CLSFileUser
    Inherits User

    Public Enum TransMode As UInt16
        None = 0
        FROM_LS = 1
        TO_LS = 2
    End Enum

    Event OnSenderSent(ByVal s As OMConnection, ByVal length As Integer)

    Public Property TransferMode() As TransMode

    Public Sub setConnection(ByVal c As OMConnection)
        ' TransferMode must be set before this call, because the reply handler is attached only
        ' here. Each call with FROM_LS adds another handler, so a second call makes every chunk
        ' get two replies.
        If TransferMode = TransMode.FROM_LS Then
            AddHandler OnSenderSent, AddressOf onLSToFileConnection_Sent
        End If
        MyBase.setConnection(c)
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        Try
            MyBase.RaiseEvent_Received(Me, b)
            ' Raised only after the base Received handlers return. If they throw, the error is
            ' logged and no reply goes out for that chunk.
            RaiseEvent OnSenderSent(_userConnection, b.Length)
        Catch ex As Exception
            AppendFile("*** Error in OnReceived: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        MyBase.RaiseEvent_Disconnected(Me, e)
        s = Nothing
    End Sub

    Public Overrides Sub Send(ByVal bSend() As Byte)
        ' Bytes are dropped without error until a connection has been set.
        If Not _userConnection Is Nothing Then
            _userConnection.Send(bSend)
        End If
    End Sub

    Private Sub onLSToFileConnection_Sent(ByVal sender As OMConnection, ByVal length As Integer)
        sender.Send(StringToBytes(Convert.ToChar(&H79) & ";"))
    End Sub

End Class
