Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol
Imports BELREDOR.ValvaTec

Public Class DirectSApplicationServer
    Inherits SApplicationServer

    ''' <summary>
    ''' The byte and string forms turn their input into an Element and end in the Element form. That
    ''' form hands the element straight to gSSCon.ProcessStreamElement.
    ''' </summary>
    Public Overrides Sub Send(b() As Byte)
        Me.Send(Func.BytesToString(b))
    End Sub

    Public Overloads Sub Send(s As String)
        Me.Send(modCommon.DeSerializeElement(s))
    End Sub


    Public Overrides Sub Send(el As Element)
        gSSCon.ProcessStreamElement(el)
    End Sub

End Class
