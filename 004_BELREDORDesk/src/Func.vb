Imports System.Text

Public Class Func
    Inherits BELREDOR.Common.Func

    Public Shared Function BytesToString(ByVal bytes() As Byte) As String
        Return UTF8Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' count is clamped to the bytes after index, e.g. 10 bytes, index 4, count 20 clamps to 6.
    ''' </summary>
    Public Shared Function BytesToString(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As String
        If bytes.Length - index < count Then
            count = bytes.Length - index
        End If
        Return UTF8Encoding.UTF8.GetString(bytes, index, count)
    End Function

    Public Shared Function StringToBytes(ByVal s As String) As Byte()
        Return UTF8Encoding.UTF8.GetBytes(s)
    End Function

    ''' <summary>
    ''' Result length is the sum, e.g. 3 bytes plus "é" (2 UTF-8 bytes) gives 5; a null array
    ''' throws.
    ''' </summary>
    Public Shared Function ConcatByte(ByVal b As Byte(), ByVal s As String) As Byte()
        Dim Utf8Bytes = StringToBytes(s)
        Dim newBytes = New Byte((b.Length + Utf8Bytes.Length) - 1) {}

        Buffer.BlockCopy(b, 0, newBytes, 0, b.Length)
        Buffer.BlockCopy(Utf8Bytes, 0, newBytes, b.Length, Utf8Bytes.Length)

        Return newBytes
    End Function

    Public Shared Function ConcatByte(ByVal s As String, ByVal b As Byte()) As Byte()
        Dim Utf8Bytes = StringToBytes(s)
        Dim newBytes = New Byte((b.Length + Utf8Bytes.Length) - 1) {}

        Buffer.BlockCopy(Utf8Bytes, 0, newBytes, 0, Utf8Bytes.Length)
        Buffer.BlockCopy(b, 0, newBytes, Utf8Bytes.Length, b.Length)

        Return newBytes
    End Function

    Public Shared Function ConcatByte(ByVal b As Byte(), ByVal b2 As Byte()) As Byte()
        Dim newBytes = New Byte((b.Length + b2.Length) - 1) {}

        Buffer.BlockCopy(b, 0, newBytes, 0, b.Length)
        Buffer.BlockCopy(b2, 0, newBytes, b.Length, b2.Length)

        Return newBytes
    End Function

    ''' <summary>
    ''' Six symbols from 36 give 36^6 = 2,176,782,336 values, with no check against earlier IDs. One
    ''' Random serves every call, so calls close together do not repeat its clock seed.
    ''' </summary>
    Public Shared Function GetUniqueAlphaNumericID() As String
        Dim alphaNumericId As String = Nothing

        Try

            Dim strBase As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim baseLength As Short = CShort(strBase.Length)
            Static rnd As New Random()
            Dim sb As New StringBuilder()
            Dim i As Integer

            For i = 1 To 6
                Const intStartIndex As Integer = 0

                ' The upper bound of Next is exclusive, giving indexes 0 to 35.
                Dim intCurrentChar As Integer = rnd.Next(intStartIndex, baseLength)
                sb.Append(strBase.Substring(intCurrentChar, 1))
            Next

            alphaNumericId = sb.ToString()

        Catch ex As Exception

        End Try

        Return alphaNumericId
    End Function
End Class
