Imports System.Text
Imports System.Drawing.Imaging
Imports OM.Packet.protocol
Imports OM.Packet.util
Imports BELREDOR.Plugin

Public Class Func
    Public Shared Function BytesToString(bytes() As Byte) As String
        Return Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' Clamps count to the bytes left after index, e.g. a 10-byte array with index 6 and count 8
    ''' decodes 4 bytes; an index past the end leaves a negative count and GetString throws.
    ''' </summary>
    Public Shared Function BytesToString(bytes() As Byte, index As Integer, count As Integer) As String
        If bytes.Length - index < count Then
            count = bytes.Length - index
        End If

        Return Encoding.UTF8.GetString(bytes, index, count)
    End Function

    Public Shared Function StringToBytes(s As String) As Byte()
        Return Encoding.UTF8.GetBytes(s)
    End Function

    ''' <summary>
    ''' The UTF-8 bytes of s are appended after b; the result length is b.Length plus the encoded
    ''' length, which can exceed s.Length for non-ASCII text.
    ''' </summary>
    Public Shared Function ConcatByte(b() As Byte, s As String) As Byte()
        Dim bB() As Byte = StringToBytes(s)
        Dim bF() As Byte = New Byte(b.Length + bB.Length - 1) {}
        System.Buffer.BlockCopy(b, 0, bF, 0, b.Length)
        System.Buffer.BlockCopy(bB, 0, bF, b.Length, bB.Length)
        Return bF
    End Function

    ''' <summary>
    ''' Mirror of the previous overload: the encoded string comes first, then b.
    ''' </summary>
    Public Shared Function ConcatByte(s As String, b() As Byte) As Byte()
        Dim bB() As Byte = StringToBytes(s)
        Dim bF() As Byte = New Byte(b.Length + bB.Length - 1) {}
        System.Buffer.BlockCopy(bB, 0, bF, 0, bB.Length)
        System.Buffer.BlockCopy(b, 0, bF, bB.Length, b.Length)
        Return bF
    End Function

    Public Shared Function ConcatByte(b() As Byte, b2() As Byte) As Byte()
        Dim bF() As Byte = New Byte(b.Length + b2.Length - 1) {}
        System.Buffer.BlockCopy(b, 0, bF, 0, b.Length)
        System.Buffer.BlockCopy(b2, 0, bF, b.Length, b2.Length)
        Return bF
    End Function

    Public Shared Function GetUniqueAlphaNumericID() As String
        ' Supplies a suffix from 0 to 99 taken from the thread's Random.
        Return GetUniqueAlphaNumericID(RandomProvider.GetThreadRandom().Next(100))
    End Function
    ''' <summary>
    ''' Builds 6 random characters from the 36-symbol alphabet, a 14-digit local timestamp to the
    ''' second, then randomNumber in decimal, so IDs made in the same second differ only by their
    ''' random parts, and the length varies with the suffix.
    ''' </summary>
    Public Shared Function GetUniqueAlphaNumericID(ByVal randomNumber As Long) As String

        Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim charLen As Short = chars.Length
        Dim random As Random = RandomProvider.GetThreadRandom()
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 1 To 6
            Dim rnIndex As Integer = random.Next(0, charLen)
            sb.Append(chars.Substring(rnIndex, 1))
        Next
        sb.Append(Date.Now.ToString("yyyyMMddHHmmss"))
        sb.Append(randomNumber)
        Return sb.ToString()
    End Function

    Public Shared Function GetGroupchatKeyWithResource(ByVal groupchatKey As String, ByVal displayName As String) As String
        Return $"{ModCommon.ToBareKey(groupchatKey)}/{displayName}"
    End Function

    ''' <summary>
    ''' Missing JIDs count as empty strings; if either JID contains "conference." or "groupfile.",
    ''' only sid is hashed, so every group participant gets the same value, otherwise sid, sender
    ''' and recipient are concatenated first.
    ''' </summary>
    Public Shared Function BuildHash(ByVal sid As String, ByVal fJid As BELREDOR.Packet.Jid, ByVal tJid As BELREDOR.Packet.Jid) As String
        Dim fj As String = String.Empty, tj As String = String.Empty
        If fJid IsNot Nothing Then fj = fJid.ToString()
        If tJid IsNot Nothing Then tj = tJid.ToString()

        If fj.Contains("conference.") OrElse fj.Contains("groupfile.") OrElse tj.Contains("conference.") OrElse tj.Contains("groupfile.") Then
            Return BELREDOR.Packet.util.Hash.Sha1Hash(sid)
        End If
        Return BELREDOR.Packet.util.Hash.Sha1Hash(sid & fj & tj)
    End Function

    ''' <summary>
    ''' Up to 1024 prints whole bytes, e.g. "1024 Bytes"; up to 1048575 prints KB with one decimal,
    ''' e.g. 1536 gives "1.5 KB"; larger values print MB, with the current culture's separator.
    ''' </summary>
    Public Shared Function HRSize(ByVal lBytes As Long) As String
        Dim sB As New StringBuilder
        Dim size As String = "Bytes"
        Dim s As Single = 0.0
        If lBytes > 1024 Then
            If lBytes < 1048576 Then
                size = "KB"
                s = CSng(lBytes) / 1024
            Else
                size = "MB"
                s = CSng(lBytes) / 1048576
            End If
            sB.AppendFormat("{0:0.0} {1}", s, size)
        Else
            s = CSng(lBytes)
            sB.AppendFormat("{0:0} {1}", s, size)
        End If
        Return sB.ToString
    End Function

    ''' <summary>
    ''' Nothing and False give 0, True gives 1.
    ''' </summary>
    Public Shared Function CBit(ByVal val As Boolean?) As Integer
        If Not val.HasValue Then Return 0
        Return IIf(val.Value, 1, 0)
    End Function

    ''' <summary>
    ''' Only the exact text "1" gives True; Nothing and any other text give False.
    ''' </summary>
    Public Shared Function CBitToBoolean(ByVal val As String) As Boolean
        If val Is Nothing Then Return False
        Return IIf(val.ToLower = "1", True, False)
    End Function

    ''' <summary>
    ''' Case-insensitive match on "true" without trimming, so " true" gives False.
    ''' </summary>
    Public Shared Function CStrToBoolean(ByVal val As String) As Boolean
        If val Is Nothing Then Return False
        Return IIf(val.ToLower = "true", True, False)
    End Function

    ''' <summary>
    ''' 32 hex digits with the hyphens removed; an exception is logged and the function returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetNewGuid() As String
        Try
            Return System.Guid.NewGuid().ToString.Replace("-", "")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new bitmap, which the caller must dispose, drawn with each pixel's alpha scaled by
    ''' opacityvalue, e.g. 0.5 halves it; any failure returns Nothing.
    ''' </summary>
    Public Shared Function ChangeOpacity(img As Image, opacityvalue As Single) As Bitmap
        Try
            'Create new bitmap image
            Dim bmp As New Bitmap(img.Width, img.Height)
            Try
                Using graphics__1 As Graphics = Graphics.FromImage(bmp), imgAttribute As New ImageAttributes()
                    Dim colormatrix As New ColorMatrix()
                    ' Matrix33 is the alpha scale of the otherwise identity colour matrix.
                    colormatrix.Matrix33 = opacityvalue
                    imgAttribute.SetColorMatrix(colormatrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
                    graphics__1.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, img.Height,
                                          GraphicsUnit.Pixel, imgAttribute)
                End Using
            Catch
                ' Dispose the partly drawn bitmap before rethrowing so it is not leaked; the outer
                ' Catch then swallows the error.
                bmp.Dispose()
                Throw
            End Try
            Return bmp
        Catch ex As Exception

        End Try
    End Function
End Class
