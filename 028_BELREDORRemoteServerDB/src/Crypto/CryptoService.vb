Imports System.Security.Cryptography
Imports System.Text

Namespace Crypto
Friend Class CryptoService
    ''' <summary>
    ''' MD5加密算法
    ''' </summary>
    ''' <param name="originalPassword"></param>
    ''' <returns></returns>
    Public Shared Function Md5AddSecret(originalPassword As String) As String
        ' Hashes the bytes from Encoding.Default, the system code page, so the same text can hash
        ' differently on machines with other code pages. The result is BitConverter's hyphenated
        ' hex: 16 bytes give 'XX-XX-...', 47 characters long.
        Dim md5 As MD5 = New MD5CryptoServiceProvider()
        Dim originalBytes As Byte() = Encoding.[Default].GetBytes(originalPassword)
        Dim encodedBytes As Byte() = md5.ComputeHash(originalBytes)
        Return BitConverter.ToString(encodedBytes)
    End Function

    ''' <summary>
    ''' MD5加盐加密
    ''' </summary>
    ''' <param name="originalPassword"></param>
    ''' <returns></returns>
    Public Shared Function SaltMd5AddSecret(originalPassword As String) As String
        Dim ret As String

        Try
            Dim salt As Byte() = Encoding.[Default].GetBytes("YOUR_SALT_HERE")
            ' HMACMD5 is keyed with the fixed salt bytes, and its output has the same hyphenated
            ' 16-byte format as Md5AddSecret.
            Dim hmacmd5 As HMACMD5 = New HMACMD5(salt)
            Dim originalBytes As Byte() = Encoding.[Default].GetBytes(originalPassword)
            Dim encodedBytes As Byte() = hmacmd5.ComputeHash(originalBytes)
            ret = BitConverter.ToString(encodedBytes)
        Catch ex As Exception
            Throw
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' 验证简单密码与加密密码的关系
    ''' </summary>
    ''' <param name="password"></param>
    ''' <returns></returns>
    Public Shared Function CheckHashPassword(password As String) As Boolean
        ' Treats input as already hashed when splitting on '-' gives 16 parts, which matches the
        ' 15 hyphens BitConverter puts between 16 hash bytes.
        Return Split(password, "-").Length = 16
    End Function
End Class
End Namespace
