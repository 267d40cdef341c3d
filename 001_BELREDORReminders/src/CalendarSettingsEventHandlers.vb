''' <summary>
''' Shared events publish incoming Message and IQ packets to any subscribers. Each Raise method
''' fires its event synchronously and logs an exception thrown by a handler instead of passing it to
''' the caller; handlers after the failing one do not run for that packet.
''' </summary>
Public Class CalendarSettingsEventHandlers

    Public Shared Event MessageReceived(ByVal msg As BELREDOR.Packet.protocol.client.Message)

    Public Shared Event IQReceived(ByVal iq As BELREDOR.Packet.protocol.client.IQ)

    Public Shared Sub RaiseMessageReceived(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            RaiseEvent MessageReceived(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RaiseIQReceived(iq As BELREDOR.Packet.protocol.client.IQ)
        Try
            RaiseEvent IQReceived(iq)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
