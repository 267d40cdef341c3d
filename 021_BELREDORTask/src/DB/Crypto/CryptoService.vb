Imports System.Security.Cryptography
Imports System.Text

Namespace DB.Crypto
    ''' <summary>
    ''' Hashes a password string into BitConverter's dash-separated uppercase hex text, either as
    ''' plain MD5 or as HMAC-MD5 keyed with fixed bytes, and recognises such text by counting its
    ''' groups.
    ''' </summary>
    Friend Class CryptoService
        Public Shared Function Md5AddSecret(originalPassword As String) As String
            Dim hashmd5 As MD5 = New MD5CryptoServiceProvider()
            ' Encoding.Default follows the machine's ANSI code page, so a non-ASCII password can
            ' hash differently on machines with different code pages.
            Dim salt As Byte() = Encoding.Default.GetBytes(originalPassword)
            Dim result As Byte() = hashmd5.ComputeHash(salt)
            Return BitConverter.ToString(result)
        End Function
        Public Shared Function SaltMd5AddSecret(originalPassword As String) As String
            Dim retVal As String
            Try
                Dim salt As Byte() = Encoding.[Default].GetBytes("<HMAC_SALT>")
                Dim hash As New HMACMD5(salt)
                Dim original As Byte() = Encoding.[Default].GetBytes(originalPassword)
                Dim final As Byte() = hash.ComputeHash(original)
                retVal = BitConverter.ToString(final)
            Catch
                Throw
            End Try
            Return retVal
        End Function
        Public Shared Function CheckHashPassword(password As String) As Boolean
            Dim parts As String() = Split(password, "-")
            ' A 16-byte digest prints as 16 hex pairs joined by 15 dashes, so exactly 16 parts
            ' means hashed text; plain text without dashes gives one part and False.
            If parts.Length = 16 Then
                Return True

            Else
                Return False
            End If
        End Function
    End Class

End Namespace
