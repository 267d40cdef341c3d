Imports System.Text
Imports System.Security.Cryptography
Namespace BELREDOR.CALTANIA.Crypto
Class CryptoService

    Public Shared Function Md5AddSecret(originalPassword As String) As String
        Dim myMd5 As MD5 = New MD5CryptoServiceProvider

        'First we need to convert the string  
        'We will use Default instead of UTF8 to prevent issues with accented characters
        Dim valueToEncrypt As Byte() = Encoding.[Default].GetBytes(originalPassword)

        'Hash the password
        Dim encryptedBytesResult As Byte() = myMd5.ComputeHash(valueToEncrypt)

        'To make things simplest to read and store return result as hexadecimal
        Return BitConverter.ToString(encryptedBytesResult)
    End Function

    Public Shared Function SaltMd5AddSecret(originalPassword As String) As String
        Try


            Dim keyArray As Byte() = Encoding.[Default].GetBytes("YOUR_HMAC_KEY")
            Dim hMACMD5 As HMACMD5 = New HMACMD5(keyArray)
            Dim valueToEncrypt As Byte() = Encoding.[Default].GetBytes(originalPassword)
            Dim encryptedBytesResult As Byte() = hMACMD5.ComputeHash(valueToEncrypt)
            Return BitConverter.ToString(encryptedBytesResult)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
