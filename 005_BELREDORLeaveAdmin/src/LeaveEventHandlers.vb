' Relays incoming messages and IQs to listeners through shared events and logs rather than
' rethrows a handler's exception; a handler that throws stops the handlers after it from running.
Imports OM.Packet.protocol

Public Class LeaveEventHandlers
    Public Shared Event MessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)
    Public Shared Event IQReceived(ByVal iq As client.IQ)

    Public Shared Sub RaiseMessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            RaiseEvent MessageReceived(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseIQReceived(ByVal iq As client.IQ)
        Try
            RaiseEvent IQReceived(iq)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
