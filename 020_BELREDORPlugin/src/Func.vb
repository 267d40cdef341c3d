Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Namespace BELREDOR.Plugin
''' <summary>The plug-in library's namespace-level helpers (Plugin.ConvertApostrophe, Plugin.ConvertExpandDisplayLeaveDate).</summary>
Public Module PluginFunctions
    ''' <summary>The date of a leave or event as shown beside its times: "12 Jan" short, else "Mon, 12 Jan 2026".</summary>
    Public Function ConvertExpandDisplayLeaveDate(dt As Date, Optional isShort As Boolean = False) As String
        Return dt.ToString(If(isShort, "dd MMM", "ddd, dd MMM yyyy"), CultureInfo.InvariantCulture)
    End Function

    Public Function ConvertApostrophe(str As String) As String
        Return str.Replace("'", "&#39;")
    End Function
End Module

Namespace Func
''' <summary>Helpers reached as Plugin.Func.X. Func is a namespace, so that it does not clash with BELREDOR.Common.Func
''' in the files that import both BELREDOR.Plugin and BELREDOR.Common.</summary>
Public Module PluginFunc
    Public Function CBit(val As Boolean?) As Integer
        If Not val.HasValue Then Return 0
        Return IIf(val, 1, 0)
    End Function

    Public Function ConvertDateString(sdt As String) As Date
        Dim dt As Date
        If Date.TryParse(sdt, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
        Return CDate(sdt)
    End Function

    Public Function ConvertDateString(culture As CultureInfo, sdt As String) As Date
        Dim dt As Date
        If Date.TryParse(sdt, culture, DateTimeStyles.None, dt) Then Return dt
        Return ConvertDateString(sdt)
    End Function

    Public Function ConvertSystemTime(dt As Date) As String
        Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
    End Function

    Public Function ToShortDateTimeFormat(dt As Date) As String
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return dt.ToString("hh:mm tt", CultureInfo.InvariantCulture)
            Case 1
                Return "Yesterday"
            Case Else
                Return dt.ToShortDateString
        End Select
    End Function

    Public Function GetUniqueAlphaNumericID() As String
        Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Static random As New Random()
        Dim sb As New StringBuilder
        For i As Integer = 1 To 6
            sb.Append(chars(random.Next(0, chars.Length)))
        Next
        sb.Append(Date.Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture))
        sb.Append(random.Next(100))
        Return sb.ToString()
    End Function

    Public Function GetRandomColor() As String
        Dim random As New Random()
        Return String.Format("#{0:X2}{1:X2}{2:X2}", random.Next(256), random.Next(256), random.Next(256))
    End Function

    Public Function ConvertApostrophe(str As String) As String
        Return PluginFunctions.ConvertApostrophe(str)
    End Function

    Public Function ConvertDoubleQuotes(str As String) As String
        Return str.Replace("""", "&quot;")
    End Function

    Public Sub SetSecurityProtocol()
        Net.ServicePointManager.Expect100Continue = True
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
    End Sub

    Public Function ToClassObject(Of T)(s As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(s)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ToObjectToString(obj As Object) As String
        Try
            Return JsonConvert.SerializeObject(obj)
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Public Sub FlushMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As UInteger
        Public hwnd As IntPtr
        Public dwFlags As UInteger
        Public uCount As UInteger
        Public dwTimeout As UInteger
    End Structure

    <DllImport("user32.dll")>
    Private Function FlashWindowEx(ByRef pwfi As FLASHWINFO) As Boolean
    End Function

    ''' <summary>Flashes the window's taskbar button until it comes to the front (no-op where user32 is missing).</summary>
    Public Sub FlashBeginChatAlways(hwnd As IntPtr)
        Try
            Dim fi As New FLASHWINFO With {.hwnd = hwnd, .dwFlags = 3 Or 12, .uCount = UInteger.MaxValue}
            fi.cbSize = CUInt(Marshal.SizeOf(fi))
            FlashWindowEx(fi)
        Catch ex As Exception
        End Try
    End Sub
End Module
End Namespace
End Namespace
