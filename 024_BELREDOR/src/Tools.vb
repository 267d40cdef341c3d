' Builds a session id from four bytes taken from a cryptographic random generator, turned into
' text by NSFunc.HexToString.
Imports System.Security.Cryptography
Imports System.Text
Imports BELREDOR.Packet.util.Hash

Public Class Tools
    Public Shared Function CreateSessionId() As String
        Dim rngProvider As RandomNumberGenerator = RandomNumberGenerator.Create()
        ' The bound 3 is the top index, so this array holds four bytes.
        Dim rngBytes(3) As Byte
        rngProvider.GetBytes(rngBytes)
        Return NSFunc.HexToString(rngBytes)
    End Function
End Class
