Imports System.Text
Imports System.Security.Cryptography

Namespace BELREDOR.CALTANIA.DTO
    Class CryptoService

        ''' <summary>
        ''' Hashes the password's bytes with MD5 and nothing else mixed in; Encoding.Default follows
        ''' the machine's code page, so the same text can hash differently on other machines.
        ''' </summary>
        Public Shared Function Md5AddSecret(ByVal originalPassword As String) As String

            Dim MD5 As New MD5CryptoServiceProvider()

            'Compute hash from the bytes of text
            Dim secretData As Byte() = Encoding.Default.GetBytes(originalPassword)
            Dim result As Byte() = MD5.ComputeHash(secretData)

            ' Gives uppercase hex pairs joined by hyphens, 47 characters for the 16-byte hash.
            Return BitConverter.ToString(result)
        End Function
    End Class
End Namespace
