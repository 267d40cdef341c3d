Imports System.Security.Cryptography

Public Class Packet
    Dim _e, _d As ICryptoTransform
    Dim _len As Int16 = 16, _pi As Int16 = 3
    Shared ReadOnly _lock As New Object
    Public Sub New(t As String, i As String)
        Try
            Dim bIV(_len - 1) As Byte, bS As Byte(), bK As Byte()

            bIV = Text.Encoding.ASCII.GetBytes(i)
            bS = New Byte(_len - 1) {}
            Text.Encoding.UTF8.GetBytes(t)

            bK = New Rfc2898DeriveBytes(t, bS, _pi).GetBytes(_len)

            Dim r As New RijndaelManaged

            r.Padding = PaddingMode.PKCS7
            r.Mode = CipherMode.CBC

            _e = r.CreateEncryptor(bK, bIV)
            _d = r.CreateDecryptor(bK, bIV)
        Catch ex As Exception
            Throw New Exception("Unable to create Packet")
        End Try
    End Sub
    Public Overloads Function Pack(s As String) As Byte()
        Dim b() As Byte

        SyncLock _lock
            Try
                b = Pack(Common.Func.StringToBytes(s))

            Catch ex As Exception
                b = New Byte() {0}
            End Try
        End SyncLock

        Return b
    End Function
    Public Overloads Function Pack(b() As Byte) As Byte()
        SyncLock _lock
            Try
                Return _e.TransformFinalBlock(b, 0, b.Length)

            Catch ex As Exception
                Return New Byte() {0}
            End Try
        End SyncLock
    End Function
    Public Overloads Function UnPack(b() As Byte) As Byte()
        SyncLock _lock
            Try
                Return _d.TransformFinalBlock(b, 0, b.Length)

            Catch ex As Exception
                Return New Byte() {0}
            End Try
        End SyncLock
    End Function
End Class
