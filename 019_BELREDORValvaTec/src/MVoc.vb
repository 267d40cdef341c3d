Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices

Public Class Func
#Region "TextFunction"
    Private Shared mutexFile As Threading.Mutex

    Public Shared Function BytesToString(ByVal bytes() As Byte) As String
        Return Encoding.UTF8.GetString(bytes)
    End Function

    Public Shared Function BytesToString(ByVal bytes() As Byte, index As Integer, count As Integer) As String
        If bytes.Length - index < count Then count = bytes.Length - index
        Return Encoding.UTF8.GetString(bytes, index, count)
    End Function

    Public Shared Function Base64String(ByVal base64Encoded As String) As String
        Dim bytes As Byte() = Convert.FromBase64String(base64Encoded)
        Return Func.BytesToString(bytes)
    End Function

    Public Shared Function StringToBytes(ByVal s As String) As Byte()
        Try
            Return Encoding.UTF8.GetBytes(s)
        Catch ex As Exception
            Func.AppendFile("StringToBytes-" & s.Length, ex)
        End Try
    End Function

    Public Shared Function ToBase64String(ByVal plainText As String) As String
        Try
            Dim byt = Encoding.UTF8.GetBytes(plainText)
            Return Convert.ToBase64String(byt, 0, byt.Length)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    Public Shared Function ConcatByte(ByVal b As Byte(), ByVal s As String) As Byte()
        Dim b2 As Byte() = Func.StringToBytes(s)
        Dim bb As Byte() = New Byte(b.Length + b2.Length - 1) {}
        Buffer.BlockCopy(b, 0, bb, 0, b.Length)
        Buffer.BlockCopy(b2, 0, bb, b.Length, b2.Length)
        Return bb
    End Function

    Public Shared Function ConcatByte(ByVal s As String, ByVal b As Byte()) As Byte()
        Dim b2 As Byte() = Func.StringToBytes(s)
        Dim bb As Byte() = New Byte(b.Length + b2.Length - 1) {}
        Buffer.BlockCopy(b2, 0, bb, 0, b2.Length)
        Buffer.BlockCopy(b, 0, bb, b2.Length, b.Length)
        Return bb
    End Function

    Public Shared Function ConcatByte(ByVal b As Byte(), ByVal b2 As Byte()) As Byte()
        Dim bb As Byte() = New Byte(b.Length + b2.Length - 1) {}
        Buffer.BlockCopy(b, 0, bb, 0, b.Length)
        Buffer.BlockCopy(b2, 0, bb, b.Length, b2.Length)
        Return bb
    End Function

#End Region

#Region "Compress/Encrypt"

    <DllImport("zlib.DLL", EntryPoint:="compress")>
    Private Shared Function ZCompress(ByVal dest As Byte(), ByRef destLen As Integer, ByVal src As Byte(), ByVal srcLen As Integer) As Integer
    End Function

    <DllImport("zlib.DLL", EntryPoint:="uncompress")>
    Private Shared Function ZUncompress(ByVal dest As Byte(), ByRef destLen As Integer, ByVal src As Byte(), ByVal srcLen As Integer) As Integer
    End Function

    Shared key As Byte() = {}
    Private Shared IV As Byte() = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

    Public Shared Function Compress(ByVal Data As String) As Byte()
        Return Compress(StringToBytes(Data))
    End Function

    Public Shared Function Compress(ByVal Data As Byte()) As Byte()
        Try
            Dim sLen As Integer = Data.Length
            If sLen < 23 Then Return Data
            Dim dLen As Integer = CInt(sLen + sLen * 0.01 + 12)
            Dim destz As Byte() = New Byte(dLen - 1) {}
            Dim flag2 As Integer = ZCompress(destz, dLen, Data, Data.Length)
            If flag2 = 0 Then
                Data = New Byte(Math.Max(dLen + 1, 22)) {}
                '<addlen>+<compressed>
                Data(0) = Convert.ToByte((sLen And &HFF00) >> 8)
                Data(1) = Convert.ToByte(sLen And &HFF)
                System.Buffer.BlockCopy(destz, 0, Data, 2, dLen)
                destz = Nothing
            End If
            Return Data
        Catch ex As Exception
            AppendFile("***Error in Compress:" & ex.Message)
            Return Data
        End Try
    End Function

    Public Shared Function Decompress(ByVal Data As Byte()) As Byte()
        If Data.Length < 23 Then Return Data
        Try
            Dim sNew As Integer = CInt(Data(0)) * 256 + CInt(Data(1))
            Dim sValueZ As Byte() = New Byte(UBound(Data) - 2) {}
            Buffer.BlockCopy(Data, 2, sValueZ, 0, UBound(Data) - 1)
            Data = New Byte(sNew - 1) {}
            Dim flag As Integer = ZUncompress(Data, sNew, sValueZ, UBound(sValueZ) + 1)
            sValueZ = Nothing
            If flag <> 0 Then
                AppendFile("***Error in Decompress: code " & flag)
                Return Nothing
            End If
            Return Data
        Catch ex As Exception
            AppendFile("***Error in Decompress:" & ex.Message)
            Return Data
        End Try
    End Function

    Public Shared Function MUPack(ByVal cmd As UShort, ByVal dest As String, ByVal msg As String) As Byte()
        Return MUPack(cmd, dest, StringToBytes(msg))
    End Function

    Public Shared Function MUPack(ByVal cmd As UShort, ByVal dest As String, ByVal bmsg As Byte()) As Byte()
        Dim bdest As Byte() = StringToBytes(dest)
        Dim destLen As UShort = CUShort(bdest.Length())
        Dim bmsgLen As UShort = CUShort(bmsg.Length())
        Dim finalmsg As Byte() = New Byte(destLen + bmsgLen + 4) {}
        Dim i As UShort = 0
        '==============================================================
        '[HEADER(2)][CMD(1)][DEST_ADDRESS_LENGTH(2)][DEST_ADDRESS]...
        '==============================================================
        finalmsg(i) = Convert.ToByte(((bmsgLen + destLen + 1 + 2) And &HFF00) >> 8)
        i += 1
        finalmsg(i) = Convert.ToByte((bmsgLen + destLen + 1 + 2) And &HFF)
        i += 1
        finalmsg(i) = CByte(cmd)
        i += 1
        finalmsg(i) = Convert.ToByte((destLen And &HFF00) >> 8)
        i += 1
        finalmsg(i) = Convert.ToByte(destLen And &HFF)
        i += 1

        'FROM DESTINATION [to]: <LENGTH><ADDRESS>
        Buffer.BlockCopy(bdest, 0, finalmsg, i, bdest.Length)
        i += bdest.Length
        Buffer.BlockCopy(bmsg, 0, finalmsg, i, bmsg.Length)
        i += bmsg.Length

        Return finalmsg
    End Function

#End Region

#Region "Logger"
    Public Shared Sub AppendFile(ByVal s As String)
        AppendFile(s, My.Application.Info.ProductName & ".log")
    End Sub
    Public Shared Sub AppendFile(ByVal ex As Exception)
        AppendFile("", ex)
    End Sub
    Public Shared Sub AppendFile(ByVal title As String, ByVal ex As Exception)
        Try
            If ex Is Nothing Then Exit Sub
            Dim sb As Text.StringBuilder = New Text.StringBuilder()
            sb.Append(ex.Message)
            If ex.InnerException IsNot Nothing Then sb.Append(vbCrLf).Append(ex.InnerException)
            If ex.StackTrace IsNot Nothing Then sb.Append(vbCrLf).Append(ex.StackTrace)
            AppendFile(String.Format("{0}: {1}", title, sb.ToString()))

        Catch exp As Exception

        End Try
    End Sub
    Public Shared Sub AppendCSLog(ByVal s As String)
        AppendFile(s, "cs.log")
    End Sub
    Public Shared Sub TraceLog(ByVal s As String)
        AppendFile(s, "LSLog_" & Now.ToString("yyyyMMdd") & ".log")
    End Sub
    Public Shared Sub AppendFile(ByVal s As String, ByVal fname As String)
        Dim filename As String = CurDir() & "\" & fname
        Dim fs As FileStream
        Dim sw As StreamWriter = Nothing
        Try
            mutexFile = LogMutex.mutexFile
            mutexFile.WaitOne()

            fs = New FileStream(filename, FileMode.Append, FileAccess.Write)
            sw = New StreamWriter(fs)
            sw.BaseStream.Seek(0, SeekOrigin.End)
            sw.WriteLine(String.Format("{0} {1}: {2}", Now, My.Application.Info.ProductName, s))
            sw.Close()
        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
        Finally
            Try
                mutexFile.ReleaseMutex()
            Catch ex As Exception

            End Try
        End Try
    End Sub
    Public Shared Sub AppendLogFile(ByVal s As String, ByVal fname As String)
        Dim filename As String = CurDir() & "\" & fname
        Dim fs As FileStream
        Dim sw As StreamWriter = Nothing
        Try
            mutexFile = LogMutex.mutexFile
            mutexFile.WaitOne()

            fs = New FileStream(filename, FileMode.Append, FileAccess.Write)
            sw = New StreamWriter(fs)
            sw.BaseStream.Seek(0, SeekOrigin.End)
            sw.WriteLine(String.Format("{0} {1}: {2}", Now.ToString("yyyy-MM-dd hh:mm:ss tt fff"), My.Application.Info.ProductName, s))
            sw.Close()
        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
        Finally
            Try
                mutexFile.ReleaseMutex()
            Catch ex As Exception

            End Try
        End Try
    End Sub
    Public Shared Sub AppendFile(ByVal b() As Byte, ByVal filename As String)
        Dim fs As FileStream = Nothing
        Dim bw As BinaryWriter = Nothing
        Try
            mutexFile = LogMutex.mutexFile
            mutexFile.WaitOne()

            fs = New FileStream(filename, FileMode.Append, FileAccess.Write)
            bw = New BinaryWriter(fs)
            bw.Seek(0, SeekOrigin.End)
            bw.Write(b)
        Catch ex As Exception

        Finally
            Try
                If bw IsNot Nothing Then bw.Close()
                mutexFile.ReleaseMutex()
            Catch ex As Exception

            End Try
        End Try
    End Sub

#End Region

#Region "Packet"
    Public Shared Function validFilePacket(ByVal b As Byte()) As Boolean
        If b.Length < 5 Then
            Return False
        End If
        Dim i As Short = LBound(b)
        Return ((CLng(b(i)) * 256 + CLng(b(i + 1))) = (b.Length - 5))

    End Function

    Public Shared Function packetLength(ByVal b As Byte()) As Long
        Dim i As Short = LBound(b)
        Return (CLng(b(i)) * 256 + CLng(b(i + 1)))
    End Function
#End Region

#Region "Encrypt - Decrypt"
    Public Shared Function Decrypt(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String
        Dim messin As Byte() = New Byte(stringToDecrypt.Length) {}
        Try
            Dim key As Byte() = Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider()
            messin = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(messin, 0, messin.Length)
            cs.FlushFinalBlock()
            Dim utf8 As Encoding = Encoding.UTF8
            Return utf8.GetString(ms.ToArray())
        Catch ex As Exception
            AppendFile("***Error in Decrypt:" & ex.Message)
            Return String.Empty
        End Try
    End Function

    Public Shared Function Encrypt(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Try
            Dim key As Byte() = Encoding.UTF8.GetBytes(Left(SEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            AppendFile("***Error in Encrypt:" & ex.Message)
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Pack"
    Public Shared Function SUPack(ByVal cmd As UShort, ByVal msg As String) As Byte()
        Return SUPack(cmd, StringToBytes(msg & ";"))
    End Function

    Public Shared Function SUPack(ByVal cmd As UShort, ByVal msg As Byte()) As Byte()
        Try
            Dim msgLen As UShort = CUShort(msg.Length())
            Dim finalmsg As Byte() = New Byte(msgLen + 2) {}
            finalmsg(0) = Convert.ToByte(((msgLen + 1) And &HFF00) >> 8)
            finalmsg(1) = Convert.ToByte((msgLen + 1) And &HFF)
            finalmsg(2) = CByte(cmd)

            'MESSAGE
            System.Buffer.BlockCopy(msg, 0, finalmsg, 3, msg.Length)

            Return finalmsg
        Catch ex As Exception
            AppendFile("*** Error in SUPack: " & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region
    Public Shared Function ReplaceFromData(ByVal data As String) As String
        data = Replace(data, ">Z>", "^")
        data = Replace(data, ">H>", ";")
        Return data
    End Function
    Public Shared Function ReplaceData(ByVal str As String) As String
        str = Replace(str, "^", ">Z>")
        str = Replace(str, ";", ">H>")
        str = Replace(str, "^", "^")
        Return str
    End Function

#Region "CheckType"
    Public Shared Function CBit(ByVal val As Boolean?) As Integer
        If Not val.HasValue Then Return 0
        Return IIf(val, 1, 0)
    End Function

    Public Shared Function CBoolean(ByVal val As Integer?) As Boolean
        If Not val.HasValue Then Return False
        Dim b As Boolean? = (val = 1)
        Return IIf(b, True, False)
    End Function

    Public Shared Function CStrToBoolean(ByVal val As String) As Boolean
        If val Is Nothing Then Return False
        Return IIf(val.ToLower() = "true", True, False)
    End Function

    Public Shared Function CBitToBoolean(ByVal val As String) As Boolean
        If val Is Nothing Then Return False
        Return IIf(val.ToLower() = "1", True, False)
    End Function


#End Region

    Public Shared Function IsRTL(ByVal content As String) As Boolean
        Dim isRight2Left As Boolean = False
        If Not String.IsNullOrEmpty(content) Then
            Dim regex As New Text.RegularExpressions.Regex("[\u0600-\u06ff]|[\u0750-\u077f]|[\ufb50-\ufc3f]|[\ufe70-\ufefc]|[א-ת]")
            isRight2Left = regex.IsMatch(content)
        End If
        Return isRight2Left
    End Function

    Public Shared Sub DeleteFile(ByVal path As String)
        Try
            If Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path) Then
                IO.File.Delete(path)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Shared Function CTableName(ByVal dt As DateTime) As String
        Return String.Format("M{0}", dt.ToString("yyyyMM", CultureInfo.InvariantCulture))
    End Function

    Public Shared Function GetFileNameOnly(ByVal fName As String) As String
        Return System.IO.Path.GetFileName(fName)
    End Function

    Public Shared Function HttpHtmlEncode(ByVal msg As String)
        Return System.Web.HttpUtility.HtmlEncode(msg)
    End Function
    Public Shared Function HttpHtmlDecode(ByVal msg As String)
        Return System.Web.HttpUtility.HtmlDecode(msg)
    End Function

End Class
'###################################
Friend Class LogMutex
    Public Shared mutexFile As New Threading.Mutex(False, "LogMutex")
End Class
Public Class Message
    Public Property Buffer As Byte()
        Set(value As Byte())
            _buffer = value
        End Set
        Get
            Return _buffer
        End Get
    End Property
    Public Property Offset As Integer
        Set(value As Integer)
            _offset = value
        End Set
        Get
            Return _offset
        End Get
    End Property

    Public ReadOnly Property Remaining As Integer
        Get
            Return _buffer.Length - _offset
        End Get
    End Property
    Public Property Length As Integer
        Set(value As Integer)
            ReDim Preserve _buffer(value - 1)
        End Set
        Get
            Return _buffer.Length
        End Get
    End Property

    Private _buffer As Byte()
    Private _offset As Integer = 0
    Public RepeatCount As Short
    Public Sub New(ByVal buf As Byte(), ByVal bufferOffset As Integer, ByVal bytesReceived As Integer)
        Try
            ReDim _buffer(bytesReceived - 1)
            System.Buffer.BlockCopy(buf, bufferOffset, _buffer, 0, bytesReceived)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    Public Sub New(ByVal buffer As Byte())
        Try
            _buffer = buffer
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub New(ByVal s As String)
        Try
            _buffer = Func.StringToBytes(s)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    Public Sub New(ByVal buffersize As Integer)
        Try
            ReDim _buffer(buffersize - 1)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

End Class

Public Class Packet
    Private _e As ICryptoTransform
    Private _d As ICryptoTransform
    Private _len As Short = 16
    Private _pi As Short = 3
    Private Shared ReadOnly _lock As New Object

    Public Sub New(ByVal t As String, ByVal i As String)
        Try
            Dim bin As Byte() = New Byte(_len - 1) {}
            bin = Encoding.ASCII.GetBytes(i)
            Dim salt As Byte() = New Byte(_len - 1) {}
            Dim pin As Byte() = Encoding.UTF8.GetBytes(t)
            Dim keygen As New Rfc2898DeriveBytes(t, salt, _pi)
            Dim kb As Byte() = keygen.GetBytes(CInt(_len))

            Dim rm As New RijndaelManaged()
            rm.Padding = PaddingMode.PKCS7
            rm.Mode = CipherMode.CBC
            _e = rm.CreateEncryptor(kb, bin)
            _d = rm.CreateDecryptor(kb, bin)
        Catch ex As Exception
            Throw New Exception("Unable to create Packet")
        End Try
    End Sub

    Public Function Pack(ByVal s As String) As Byte()
        SyncLock _lock
            Try
                Return Pack(Func.StringToBytes(s))
            Catch ex As Exception
                Return New Byte(0) {}
            End Try
        End SyncLock

    End Function

    Public Function Pack(ByVal b As Byte()) As Byte()
        SyncLock _lock
            Try
                Return _e.TransformFinalBlock(b, 0, b.Length)
            Catch ex As Exception
                Return New Byte(0) {}
            End Try
        End SyncLock

    End Function

    Public Function UnPack(ByVal b As Byte()) As Byte()
        SyncLock _lock
            Try
                Return _d.TransformFinalBlock(b, 0, b.Length)
            Catch ex As Exception
                Return Nothing
            End Try
        End SyncLock
    End Function
End Class
