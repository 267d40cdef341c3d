' Sends outgoing data in-process: bytes become a string, the string becomes an element, and the
' element goes straight to gCSCon.ProcessStreamElement.
Imports BELREDOR.Packet.protocol

Public Class DirectApplicationServer
    Inherits ApplicationServer

    Public Overrides Sub Send(b() As Byte)
        Send(BELREDOR.ValvaTec.Func.BytesToString(b))
    End Sub

    Public Overloads Sub Send(s As String)
        Send(DeSerializeElement(s))
    End Sub

    Public Overloads Overrides Sub Send(el As BELREDOR.Packet.protocol.Element)
        gCSCon.ProcessStreamElement(el)
    End Sub

End Class
