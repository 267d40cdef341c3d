''' <summary>
''' Relays incoming Message and IQ packets to subscribers through shared events;
''' LeaveModule.OnReceived feeds messages in. Handlers run in turn, so one that throws stops the
''' later ones, and the exception is logged rather than reaching the caller.
''' </summary>
Public Class LeaveEventHandlers

    Public Shared Event MessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)
    Public Shared Event IQReceived(ByVal iq As BELREDOR.Packet.protocol.client.IQ)

    Public Shared Sub RaiseMessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            RaiseEvent MessageReceived(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseIQReceived(ByVal iq As BELREDOR.Packet.protocol.client.IQ)
        Try
            RaiseEvent IQReceived(iq)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
