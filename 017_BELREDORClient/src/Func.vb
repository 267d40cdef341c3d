Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Net.Sockets
Imports System.Threading
Imports OM.Packet
Imports OM.Packet.util

''' <summary>
''' Gathers the client's shared helpers: UTF-8 conversion and byte joining, zlib compression with a
''' two-byte size header, DES string encryption, file-protocol length checks, session hashing and a
''' port probe. Most helpers catch their own errors and pass them to the AppendFile overloads. Those
''' overloads chain from an exception, to a formatted message, to the console, and then to a product
''' log file. Every file append waits on the named mutex from LogMutex and releases it in Finally.
''' Compress and Decompress work as a pair, because Decompress reads the header that Compress
''' writes.
''' </summary>
Public Class Func

    Private Shared mutexFile As Mutex
    ''' <summary>
    ''' Each Encrypt or Decrypt call overwrites this with the UTF-8 bytes of the first eight key
    ''' characters, so concurrent calls share it.
    ''' </summary>
    Private Shared key() As Byte = {}
    ''' <summary>
    ''' Fixed initialization vector shared by Encrypt and Decrypt; ciphertext only decrypts with the
    ''' same vector.
    ''' </summary>
    Private Shared IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

    ''' <summary>
    ''' Native zlib compress: destLen goes in as the capacity of dest and comes back as the bytes
    ''' written; a return of 0 means success.
    ''' </summary>
    <DllImport("zlib.DLL", EntryPoint:="compress")> _
    Private Shared Function ZCompress(ByVal dest() As Byte, _
        ByRef destLen As Integer, _
        ByVal src() As Byte, ByVal srcLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Native zlib uncompress: destLen must hold the expected output size on entry; a return of 0
    ''' means success.
    ''' </summary>
    <DllImport("zlib.DLL", EntryPoint:="uncompress")> _
    Private Shared Function ZUncompress(ByVal dest() As Byte, _
        ByRef destLen As Integer, _
        ByVal src() As Byte, ByVal srcLen As Integer) As Integer
    End Function


    ''' <summary>
    ''' If decoding throws, the exception is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function BytesToString(ByVal bytes() As Byte) As String
        Try
            Return Encoding.UTF8.GetString(bytes)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Public Shared Function BytesToString(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As String
        Try
            ' Clamps count to what is left after index; e.g. a 10-byte array with index 4 and
            ' count 8 decodes 6 bytes.
            If bytes.Length - index < count Then
                count = bytes.Length - index
            End If

            Return Encoding.UTF8.GetString(bytes, index, count)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Public Shared Function StringToBytes(ByVal s As String) As Byte()
        Try
            Return Encoding.UTF8.GetBytes(s)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new array holding b followed by the UTF-8 bytes of s.
    ''' </summary>
    Public Shared Function ConcatByte(ByVal b As Byte(), ByVal s As String) As Byte()
        Dim b2() As Byte = StringToBytes(s)
        Dim b3(b.Length + b2.Length - 1) As Byte

        Buffer.BlockCopy(b, 0, b3, 0, b.Length)
        Buffer.BlockCopy(b2, 0, b3, b.Length, b2.Length)

        Return b3
    End Function


    Public Shared Function ConcatByte(ByVal s As String, ByVal b As Byte()) As Byte()
        Dim b2() As Byte = StringToBytes(s)
        Dim b3(b.Length + b2.Length - 1) As Byte

        Buffer.BlockCopy(b2, 0, b3, 0, b2.Length)
        Buffer.BlockCopy(b, 0, b3, b2.Length, b.Length)

        Return b3
    End Function

    Public Shared Function ConcatByte(ByVal b As Byte(), ByVal b2 As Byte()) As Byte()
        Dim b3(b.Length + b2.Length - 1) As Byte

        Buffer.BlockCopy(b, 0, b3, 0, b.Length)
        Buffer.BlockCopy(b2, 0, b3, b.Length, b2.Length)

        Return b3
    End Function


    Public Shared Function Compress(ByVal Data As String) As Byte()
        Return Compress(StringToBytes(Data))
    End Function

    ''' <summary>
    ''' Returns either the input unchanged or a 2-byte big-endian original length followed by the
    ''' zlib stream.
    ''' </summary>
    Public Shared Function Compress(ByVal Data() As Byte) As Byte()
        Dim l As Integer
        Dim l2 As Integer

        Try
            l = Data.Length

            'No need to compress, save 2 bytes
            If l < 23 Then
                ' Inputs under 23 bytes stay raw, which matches the threshold below which
                ' Decompress skips work.
                Compress = Data
                Exit Function
            End If

            ' Worst-case output size; e.g. 1000 input bytes give a 1022-byte buffer, and ZCompress
            ' then shrinks l2 to the bytes it actually wrote.
            l2 = l + (l * 0.01) + 12
            Dim l3(l2 - 1) As Byte

            If ZCompress(l3, l2, Data, Data.Length) = 0 Then
                ' ReDim creates a new local array and leaves the caller's array intact; its length
                ' is l2+2 (header plus stream) but never below 23, so Decompress won't take it for
                ' raw data.
                ReDim Data(Math.Max(l2 + 1, 22))

                'l is the original size(2 bytes)
                Data(0) = Convert.ToByte((l And &HFF00) >> 8)
                ' The header is big-endian: for l = 1000 (&H03E8) the bytes are 3 and 232.
                Data(1) = Convert.ToByte(l And &HFF)
                Buffer.BlockCopy(l3, 0, Data, 2, l2)

                l3 = Nothing
            End If

            ' If zlib reports failure, Data was never reassigned, so the raw input comes back
            ' without a header.
            Compress = Data
        Catch ex As Exception
            AppendFile("***Error in Compress:", ex)
            Compress = Data
        End Try

    End Function

    ''' <summary>
    ''' Reads the original size from the first two bytes and inflates the rest into a buffer of
    ''' exactly that size.
    ''' </summary>
    Public Shared Function Decompress(ByVal Data() As Byte) As Byte()
        Dim l As Integer

        If Data.Length < 23 Then
            Decompress = Data
            Exit Function
        End If

        Try
            ' Multiplication binds tighter than Or, so 3 and 232 give 768 Or 232 = 1000.
            l = Data(0) * 256 Or Data(1)

            ' Data2 gets Length-2 bytes: everything after the header, including any padding that
            ' Compress added to reach 23 bytes.
            Dim Data2(UBound(Data) - 2) As Byte
            Buffer.BlockCopy(Data, 2, Data2, 0, UBound(Data) - 1)
            Dim Data3(l - 1) As Byte
            ' On a nonzero result Data is left as it was, so the input comes back unchanged.
            If ZUncompress(Data3, l, Data2, UBound(Data2) + 1) = 0 Then
                Data = Data3
            End If
            Data2 = Nothing

            Decompress = Data
        Catch ex As Exception
            AppendFile("***Error in Decompress:", ex)
            Decompress = Data
        End Try

    End Function

    ''' <summary>
    ''' Always prints a timestamped line to the console; the log file is written only when isDebug
    ''' is set, and any failure is swallowed.
    ''' </summary>
    Public Shared Sub DebugLog(ByVal isDebug As Boolean, ByVal msg As String)
        Try
            Console.WriteLine(Now.ToString("HH:mm:ss fff") + " " + msg)
            If isDebug Then
                AppendFile(msg)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub AppendFile(ByVal ex As Exception)
        AppendFile("", ex)
    End Sub

    'log for xmpppacket, debug info...
    Public Shared Sub AppendFile(ByVal s As String)
        ' Echoes to the console, then appends to a log named after the product.
        Console.WriteLine(s)
        AppendFile(s, My.Application.Info.ProductName + ".log")
    End Sub

    Public Shared Sub AppendFile(ByVal s As String, ByVal ex As Exception)
        Try
            ' A null exception logs nothing.
            If ex Is Nothing Then
                Return
            End If

            Dim sb As New Text.StringBuilder

            sb.Append(ex.Message)

            If ex.InnerException IsNot Nothing Then
                ' Appends the inner exception through its ToString, which includes that
                ' exception's own message and stack trace.
                sb.Append(vbCrLf).Append(ex.InnerException)
            End If

            If ex.StackTrace IsNot Nothing Then
                sb.Append(vbCrLf).Append(ex.StackTrace)
            End If

            Func.AppendFile(String.Format("{0}: {1}", s, sb.ToString))
        Catch inex As Exception
        End Try
    End Sub

    Public Shared Sub AppendFile(ByVal s As String, ByVal fname As String)
        ' fname is placed under the roaming application data folder and the product folder; the
        ' byte overload below uses its filename as given.
        Dim filename As String = Path.Combine(KnownFolders.GetPath(KnownFolder.RoamingAppData), Constants.PRODUCT_FOLDER_NAME, fname)

        Dim fs As FileStream
        Dim sw As StreamWriter = Nothing
        Try
            'wait my turn
            mutexFile = LogMutex.mutexFile
            ' Because the mutex is named, the wait also serializes writers in other processes that
            ' open the same name.
            mutexFile.WaitOne()

            fs = New FileStream(filename, FileMode.Append, FileAccess.Write)
            sw = New StreamWriter(fs)

            sw.BaseStream.Seek(0, SeekOrigin.End)
            sw.WriteLine(Now() & My.Application.Info.ProductName & ":" & s)
            sw.Close()
        Catch ex As Exception
            If sw IsNot Nothing Then
                sw.Close()
            End If
        Finally
            ' Released in Finally, so an I/O failure doesn't leave other writers blocked.
            mutexFile.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Raw byte append guarded by the same mutex; errors are ignored and the writer is closed in
    ''' Finally.
    ''' </summary>
    Public Shared Sub AppendFile(ByVal b() As Byte, ByVal filename As String)
        Dim fs As FileStream = Nothing
        Dim w As BinaryWriter = Nothing

        Try
            'wait my turn
            mutexFile = LogMutex.mutexFile
            mutexFile.WaitOne()

            fs = New FileStream(filename, FileMode.Append, FileAccess.Write)
            w = New BinaryWriter(fs)

            w.Seek(0, SeekOrigin.End)
            w.Write(b)
        Catch ex As Exception
        Finally
            If w IsNot Nothing Then
                w.Close()
            End If
            mutexFile.ReleaseMutex()
        End Try
    End Sub


    'file protocol packet len
    Public Shared Function validFilePacket(ByVal b() As Byte) As Boolean
        ' The first two bytes give the payload length big-endian, and five frame bytes are not
        ' payload; e.g. a 105-byte array starting 0, 100 is valid.
        If b.Length < 5 Then Return False

        Dim start As Short = LBound(b)
        Return (b(start) * 256 Or b(start + 1)) = b.Length - 5
    End Function


    'file protocol packet len
    Public Shared Function packetLength(ByVal b() As Byte) As Long
        Dim start As Short = LBound(b)
        Return (b(start) * 256 Or b(start + 1))
    End Function

    ''' <summary>
    ''' Expects Base64 text; bad input or a bad key throws inside the Try, which logs and returns
    ''' String.Empty.
    ''' </summary>
    Public Shared Function Decrypt(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String
        Dim inputByteArray(stringToDecrypt.Length) As Byte

        Try
            ' DES takes an 8-byte key, so only the first eight characters count; if their UTF-8
            ' form isn't eight bytes, the provider throws.
            key = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(key, IV),
                System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()

            Return Encoding.UTF8.GetString(ms.ToArray())
        Catch ex As Exception
            AppendFile("***Error in Decrypt:", ex)

            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Decrypt: UTF-8 text in, DES with the same key rule and vector, Base64 out.
    ''' </summary>
    Public Shared Function Encrypt(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Try
            key = System.Text.Encoding.UTF8.GetBytes(Left(SEncryptionKey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(key, IV),
                System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()

            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            AppendFile("***Error in Encrypt:", ex)

            Return String.Empty
        End Try
    End Function

    Public Shared Function BuildHash(sid As String, fJid As Jid, tJid As Jid) As String
        Dim ssid As String

        Dim from = String.Empty
        Dim [to] = String.Empty
        If fJid IsNot Nothing Then
            from = fJid.ToString()
        End If

        If tJid IsNot Nothing Then
            [to] = tJid.ToString()
        End If

        ' If either address contains conference. or groupfile., the hash depends on sid alone;
        ' otherwise from and then to are appended to sid. Null JIDs count as empty strings.
        If (from.Contains("conference.") OrElse from.Contains("groupfile.") OrElse [to].Contains("conference.") OrElse [to].Contains("groupfile.")) Then
            ssid = Hash.Sha1Hash(sid)
        Else
            ssid = Hash.Sha1Hash(sid + from + [to])
        End If

        Return ssid

    End Function

    ''' <summary>
    ''' True when the assembly title is empty; an exception gives False, the default return value.
    ''' </summary>
    Public Shared Function IsCustomClient() As Boolean
        Try
            Return String.IsNullOrEmpty(My.Application.Info.Title)
        Catch e As Exception

        End Try
    End Function

    Public Shared Function IsFileServerPortOpen(ByVal xCient As XMPPClient) As Boolean
        Try
            Using td As New Net.Sockets.TcpClient()

                ' Starts a TCP connect to the server's stream port and allows it three seconds.
                Dim ar As IAsyncResult = td.BeginConnect(xCient.ServerIP, xCient.StreamPort, Nothing, Nothing)

                If ar.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(3)) Then
                    ' EndConnect throws when the connection failed, and the Catch turns that into
                    ' False; Using disposes the client on every path.
                    td.EndConnect(ar)
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch
            Return False
        End Try
    End Function
End Class
