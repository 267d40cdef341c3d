' Passes outgoing data straight to gLSCon's element processing: bytes become a string, the string
' is deserialized into an element, and the element goes to ProcessStreamElement.
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet

Public Class DirectLApplicationServer
    Inherits LApplicationServer

    Public Overloads Overrides Sub Send(b() As Byte)
        Send(Func.BytesToString(b))
    End Sub

    Public Overloads Sub Send(s As String)
        Send(DeSerializeElement(s))
    End Sub

    Public Overloads Overrides Sub Send(ByVal el As protocol.Element)
        gLSCon.ProcessStreamElement(el)
    End Sub

End Class
