''' <summary>
''' Turns a password string into a hex digest. Md5AddSecret hashes its bytes with plain MD5, and
''' SaltMd5AddSecret uses HMAC-MD5 keyed by a fixed string in the code. Both write the result with
''' BitConverter.ToString, so the 16-byte hash becomes 16 dash-separated hex pairs such as
''' "0A-1B-...". CheckHashPassword returns True only when splitting on dashes gives exactly 16
''' parts, which is that shape. Otherwise it falls through to Visual Basic's default False.
''' </summary>
Friend Class CryptoService
    Public Shared Function Md5AddSecret(originalPassword As String) As String
        Dim md5 = New Security.Cryptography.MD5CryptoServiceProvider()

        Dim originalBytes = System.Text.Encoding.[Default].GetBytes(originalPassword)

        Return System.BitConverter.ToString(md5.ComputeHash(originalBytes))
    End Function


    Public Shared Function SaltMd5AddSecret(originalPassword As String) As String
        Try
            Dim secretbytes = System.Text.Encoding.[Default].GetBytes("YOUR_HMAC_SECRET")
            Dim hmacmd5 As New Security.Cryptography.HMACMD5(secretbytes)

            Dim originalBytes = System.Text.Encoding.[Default].GetBytes(originalPassword)
            Dim encodedBytes = hmacmd5.ComputeHash(originalBytes)

            Return BitConverter.ToString(encodedBytes)
        Catch e As Exception
            Throw
        End Try
    End Function

    Public Shared Function CheckHashPassword(password As String) As Boolean
        Dim passes As String() = Split(password, "-")

        If passes.Length = 16 Then
            Return True
        End If
    End Function
End Class
