''' <summary>
''' Codes for the servers that log in without a key (written from ASCollection and RSCollection):
''' every call gives a new one, the base-36 digits of a counter that starts at the clock.
''' </summary>
Public Class KeySeries
    Private Shared _last As Long = Date.UtcNow.Ticks

    Public Shared Function NextKeyCode() As String
        Const digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim n As Long = Threading.Interlocked.Increment(_last)
        Dim sb As New StringBuilder
        Do
            sb.Insert(0, digits(CInt(n Mod 36)))
            n \= 36
        Loop While n > 0
        Return sb.ToString
    End Function
End Class
