' Finds, caches and returns a small image or form icon for a chat server from its URL or an
' explicit provider name. A provider name comes either from the caller (lowercased) or from
' GetProviderName, and names the cached "<name>.png" in the given folder. On a cache miss,
' GetProviderImage tries favicon downloads and then a fixed per-provider URL, falling back to the
' embedded default image. The small and icon variants build on that original: they cache a resized
' "<name>_<width>.png" and convert it to an Icon when needed. Images are always loaded through
' LoadImageFromFile, so no cached file stays locked.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net

Public Class ProviderImageHelper
    ''' <summary>
    ''' Provider name to URL mapping for image downloads.
    ''' Add new providers here with their image URL.
    ''' </summary>
    Private Shared ReadOnly _providerImageUrls As New Dictionary(Of String, String) From {
        {"ollama", "https://www.google.com/s2/favicons?domain=ollama.com&sz=128"},
        {"openai", "https://openai.com/favicon.ico"},
        {"groq", "https://www.google.com/s2/favicons?domain=groq.com&sz=128"},
        {"anthropic", "https://anthropic.com/favicon.ico"},
        {"azure", "https://azure.microsoft.com/favicon.ico"},
        {"gemini", "https://www.google.com/s2/favicons?domain=ai.google.dev&sz=128"},
        {"openclaw", "https://www.google.com/s2/favicons?domain=openclaw.ai&sz=128"}
    }
    ''' <summary>
    ''' Extracts provider name from URL (e.g. "https://api.openai.com/v1/chat" -> "openai")
    ''' Handles subdomains and known provider aliases.
    ''' </summary>
    Public Shared Function GetProviderName(serverUrl As String) As String
        ' Every failure path, including any exception, yields "default" rather than Nothing, so
        ' callers can always build a file name from the result.
        Try
            If String.IsNullOrWhiteSpace(serverUrl) Then Return "default"
            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(serverUrl, UriKind.Absolute, uri) Then Return "default"

            Dim host As String = uri.Host.ToLower()
            Dim port As Integer = uri.Port

            ' Known port-based mappings
            If port = 18789 Then Return "openclaw"
            ' Port checks come before host checks, so a URL on one of these ports maps to its name
            ' whatever the host is.
            If port = 11434 Then Return "ollama"

            ' Known host mappings
            If host.Contains("openai.com") Then Return "openai"
            If host.Contains("groq.com") Then Return "groq"
            If host.Contains("anthropic.com") Then Return "anthropic"
            If host.Contains("generativelanguage.googleapis.com") Then Return "gemini"
            ' The Azure test must stay after the openai.com test, because a host like
            ' "x.openai.azure.com" also contains "openai.com" and is caught by that earlier line.
            If host.Contains("openai.azure.com") OrElse host.Contains("azure.com") OrElse host.EndsWith(".openai.azure.com") Then Return "azure"
            ' Plain host-prefix checks; any host beginning "192.", "10." or "172." counts as
            ' local, with no further address range check.
            If host.Contains("localhost") OrElse host.StartsWith("127.") OrElse host.StartsWith("192.") OrElse host.StartsWith("10.") OrElse host.StartsWith("172.") Then Return "local"

            ' Extract base domain using generic logic
            Dim segments As String() = host.Split("."c)

            ' A two-letter last label is treated as a country suffix, so one more label is
            ' skipped: "api.example.co.uk" gives "example", while "api.example.com" also gives
            ' "example" through the ElseIf branch.
            If segments.Length >= 3 AndAlso segments(segments.Length - 1).Length = 2 Then
                Return CleanName(segments(segments.Length - 3))
            ElseIf segments.Length >= 2 Then
                Return CleanName(segments(segments.Length - 2))
            End If

            ' Reached only for a single-label host without a dot, such as "myserver".
            Return "default"
        Catch
            Return "default"
        End Try
    End Function
    ''' <summary>
    ''' Removes non-alphanumeric chars from name
    ''' </summary>
    Private Shared Function CleanName(name As String) As String
        ' The pattern only allows lowercase letters and digits, which works because callers pass
        ' labels of an already lowercased host, e.g. "my-host" becomes "myhost".
        Return Text.RegularExpressions.Regex.Replace(name, "[^a-z0-9]", "")
    End Function
    Public Shared Function ProviderImagePath(folderPath As String, providerName As String) As String
        Return Path.Combine(folderPath, providerName & ".png")
    End Function
    Public Shared Function GetProviderImageSmall(folderPath As String, serverUrl As String, providerName As String, maxWidth As Integer, maxHeight As Integer) As Image
        Try
            If maxWidth <= 0 Then maxWidth = 16
            If maxHeight <= 0 Then maxHeight = 16
            providerName = If(Not String.IsNullOrEmpty(providerName), providerName.ToLower(), GetProviderName(serverUrl))
            ' The cache name includes only the width, so "openai_16.png" is reused for any later
            ' request with width 16.
            Dim resizedPath As String = Path.Combine(folderPath, providerName & "_" & CStr(maxWidth) & ".png")
            If File.Exists(resizedPath) Then Return LoadImageFromFile(resizedPath)
            Dim img As Image = GetProviderImage(folderPath, serverUrl, providerName)
            If img Is Nothing Then Return Nothing
            Try
                ' The original is disposed in Finally even if resizing throws, and the result is
                ' reloaded from disk rather than returned directly.
                ImageHelper.ResizePng(img, maxWidth, maxHeight, resizedPath)
            Finally
                img.Dispose()
            End Try
            ' If ResizePng produced no file, the method returns Nothing instead of the full-size
            ' image.
            If File.Exists(resizedPath) Then Return LoadImageFromFile(resizedPath)
            Return Nothing
        Catch ex As Exception
            Func.LogData("ProviderImageHelper.GetProviderImageSmall", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an Icon (not BitmapIcon) safe for Form.Icon assignment.
    ''' Uses GetHicon() + Icon.FromHandle() + Clone() to produce a
    ''' proper managed System.Drawing.Icon.
    ''' </summary>
    Public Shared Function GetProviderFormIcon(folderPath As String, serverUrl As String, providerName As String, Optional size As Integer = 32) As System.Drawing.Icon
        Try
            ' The small image is disposed when this block ends, which is fine because the returned
            ' icon is a clone that does not depend on it.
            Using img As Image = GetProviderImageSmall(folderPath, serverUrl, providerName, size, size)
                If img Is Nothing Then Return Nothing
                Return BitmapToManagedIcon(img)
            End Using
        Catch ex As Exception
            Func.LogData("ProviderImageHelper.GetProviderFormIcon", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an Icon for the default provider image.
    ''' </summary>
    Public Shared Function GetDefaultFormIcon(folderPath As String, Optional size As Integer = 32) As System.Drawing.Icon
        Try
            Using img As Image = GetDefaultImageSmall(folderPath, size, size)
                If img Is Nothing Then Return Nothing
                Return BitmapToManagedIcon(img)
            End Using
        Catch ex As Exception
            Func.LogData("ProviderImageHelper.GetDefaultFormIcon", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Converts a GDI+ Image (BitmapIcon) to a proper managed System.Drawing.Icon
    ''' via GetHicon -> Icon.FromHandle -> Clone -> DestroyIcon.
    ''' </summary>
    Private Shared Function BitmapToManagedIcon(img As Image) As System.Drawing.Icon
        ' Any Image that is not a Bitmap is copied into a new Bitmap first, and only that
        ' temporary copy is disposed here; the caller keeps ownership of img.
        Dim bmp As System.Drawing.Bitmap = TryCast(img, System.Drawing.Bitmap)
        Dim needsDispose As Boolean = False
        If bmp Is Nothing Then
            ' BitmapIcon or other Image - convert to Bitmap
            bmp = New System.Drawing.Bitmap(img)
            needsDispose = True
        End If
        Dim hIcon As IntPtr = IntPtr.Zero
        Try
            hIcon = bmp.GetHicon()
            Using fromHandle As System.Drawing.Icon = System.Drawing.Icon.FromHandle(hIcon)
                ' Icon.FromHandle does not own the handle, so the clone is returned before the
                ' Finally block hands the handle to CustomUser32.DestroyIcon.
                Return CType(fromHandle.Clone(), System.Drawing.Icon)
            End Using
        Finally
            If hIcon <> IntPtr.Zero Then CustomUser32.DestroyIcon(hIcon)
            If needsDispose Then bmp.Dispose()
        End Try
    End Function
    Public Shared Function GetDefaultImageSmall(folderPath As String, maxWidth As Integer, maxHeight As Integer) As Image
        Try
            If maxWidth <= 0 Then maxWidth = 16
            If maxHeight <= 0 Then maxHeight = 16
            ' Mirrors GetProviderImageSmall but uses the fixed "default" name and the embedded
            ' default image as its source.
            Dim resizedPath As String = Path.Combine(folderPath, "default_" & CStr(maxWidth) & ".png")
            If File.Exists(resizedPath) Then Return LoadImageFromFile(resizedPath)
            Dim img As Image = GetDefaultImage(folderPath)
            If img Is Nothing Then Return Nothing
            Try
                ImageHelper.ResizePng(img, maxWidth, maxHeight, resizedPath)
            Finally
                img.Dispose()
            End Try
            If File.Exists(resizedPath) Then Return LoadImageFromFile(resizedPath)
            Return Nothing
        Catch ex As Exception
            Func.LogData("ProviderImageHelper.GetDefaultImageSmall", ex)
            Return Nothing
        End Try
    End Function
    Public Shared Function IsProviderImageAvailable(folderPath As String, providerName As String) As Boolean
        Try
            ' Checks the name exactly as given, without the lowercasing that GetProviderImage
            ' applies.
            If File.Exists(Path.Combine(folderPath, providerName & ".png")) Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    Public Shared Function GetProviderImage(folderPath As String, serverUrl As String, Optional providerName As String = "") As Image
        Try

            ' An explicit name wins over URL parsing, so an unparseable serverUrl still hits the
            ' cache at the next step when a name is supplied.
            providerName = If(Not String.IsNullOrEmpty(providerName), providerName.ToLower(), GetProviderName(serverUrl))
            Dim imagePath As String = Path.Combine(folderPath, providerName & ".png")
            If Not Directory.Exists(folderPath) Then
                Directory.CreateDirectory(folderPath)
            End If

            ' A previously downloaded or saved file short-circuits all network access.
            If File.Exists(imagePath) Then
                Return LoadImageFromFile(imagePath)
            End If

            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(serverUrl, UriKind.Absolute, uri) Then
                Return GetDefaultImage(folderPath)
            End If

            Dim host As String = uri.Host.ToLower()
            ' Same prefix test as GetProviderName; local hosts skip both favicon attempts but can
            ' still use the mapped URL in step 3.
            Dim isLocal As Boolean = host.Contains("localhost") OrElse host.StartsWith("127.") OrElse
                                   host.StartsWith("192.") OrElse host.StartsWith("10.") OrElse host.StartsWith("172.")

            ' 1. Try internet favicon first
            If Not isLocal AndAlso TryDownloadImage(GetGoogleFaviconUrl(host), imagePath) Then
                Return LoadImageFromFile(imagePath)
            End If

            ' 2. Try direct favicon
            If Not isLocal AndAlso TryDownloadImage(uri.Scheme + "://" + host + "/favicon.ico", imagePath) Then
                Return LoadImageFromFile(imagePath)
            End If

            ' 3. Try custom image URL from mapping
            If _providerImageUrls.ContainsKey(providerName) AndAlso TryDownloadImage(_providerImageUrls(providerName), imagePath) Then
                Return LoadImageFromFile(imagePath)
            End If


            ' When every download fails, the shared default image is returned, while an exception
            ' returns Nothing instead.
            Return GetDefaultImage(folderPath)
        Catch ex As Exception
            Func.LogData("ProviderImageHelper.GetProviderImage", ex)
            Return Nothing
        End Try
    End Function

    Private Shared Function GetGoogleFaviconUrl(host As String) As String
        ' Drops a leading "api." so the favicon lookup uses the main domain: "api.example.com"
        ' becomes "example.com".
        If host.StartsWith("api.") Then host = host.Substring(4)
        Return "https://www.google.com/s2/favicons?domain=" & host & "&sz=128"
    End Function

    Private Shared Function TryDownloadImage(url As String, savePath As String) As Boolean
        Try
            Using wc As New WebClient()
                ' Replaces the default WebClient user agent, which some sites reject.
                wc.Headers.Add("User-Agent", "Mozilla/5.0") ' add user agent, many sites block default .NET UA
                wc.DownloadFile(url, savePath)
            End Using

            Using img As Image = Image.FromFile(savePath)
                ' Too small? Probably a broken icon.
                If img.Width < 8 OrElse img.Height < 8 Then
                    File.Delete(savePath)
                    Return False
                End If
            End Using

            Return True
        Catch
            ' A failed or partial download is removed so a broken file is never taken as a cached
            ' image; errors while deleting are ignored and the result stays False.
            Try
                If File.Exists(savePath) Then File.Delete(savePath)
            Catch
            End Try
            Return False
        End Try
    End Function

    Public Shared Function GetDefaultImage(folderPath As String) As Image
        Dim defaultPath As String = Path.Combine(folderPath, "default.png")
        ' The cached default file is checked outside the Try, so an error loading it propagates to
        ' the caller.
        If File.Exists(defaultPath) Then
            Return LoadImageFromFile(defaultPath)
        End If
        Try


            If Not Directory.Exists(folderPath) Then
                Directory.CreateDirectory(folderPath)
            End If

            ' The embedded resource is written to disk once as PNG and then loaded like any other
            ' cached file.
            My.Resources.ai_36.Save(defaultPath, ImageFormat.Png)
            Return LoadImageFromFile(defaultPath)
        Catch ex As Exception
            Func.LogData("ProviderImageHelper.GetDefaultImage", ex)
        End Try
        Return Nothing
    End Function

    Private Shared Function LoadImageFromFile(path As String) As Image
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            Using src As Image = Image.FromStream(fs)
                ' The pixels are copied into a new Bitmap while the stream is still open, so the
                ' returned image stays valid after the stream closes and the file is not left
                ' locked.
                Return New System.Drawing.Bitmap(src)
            End Using
        End Using
    End Function
End Class
