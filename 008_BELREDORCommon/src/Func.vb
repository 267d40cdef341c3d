Imports System.Globalization
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' Helpers the plug-ins call as Common.Func. The byte, flag, HTML-encode, RTL, DeleteFile,
''' Encrypt and AppendFile helpers are those of BELREDOR.ValvaTec.Func; the rest are client-side.
''' </summary>
Public Class Func
    Inherits BELREDOR.ValvaTec.Func

#Region "Log"
    Public Shared Sub LogData(ByVal ex As Exception)
        LogData("", ex)
    End Sub
    Public Shared Sub LogData(ByVal s As String)
        LogData(s, Modcommon.PRODUCT_NAME & ".log")
    End Sub
    Public Shared Sub LogData(ByVal title As String, ByVal ex As Exception)
        If ex Is Nothing Then Return
        Dim sb As New StringBuilder(ex.Message)
        If ex.InnerException IsNot Nothing Then sb.Append(vbCrLf).Append(ex.InnerException)
        If ex.StackTrace IsNot Nothing Then sb.Append(vbCrLf).Append(ex.StackTrace)
        LogData(String.Format("{0}: {1}", title, sb))
    End Sub
    ''' <summary> Appends a line to fname in the user's log folder (TraceLog keeps daily files there). </summary>
    Public Shared Sub LogData(ByVal s As String, ByVal fname As String)
        Try
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Modcommon.PRODUCT_NAME, "Logs")
            CreateDir(folder)
            AppendFile(StringToBytes(String.Format("{0} {1}{2}", Now, s, vbCrLf)), Path.Combine(folder, fname))
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Text"
    ''' <summary> Without content, the current input language decides. </summary>
    Public Overloads Shared Function IsRTL() As Boolean
        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function

    ''' <summary> True when the content holds right-to-left letters and no left-to-right ones. </summary>
    Public Shared Function IsFullRTL(ByVal content As String) As Boolean
        If Not IsRTL(content) Then Return False
        Return Not Text.RegularExpressions.Regex.IsMatch(content, "[A-Za-z\u00C0-\u024F\u0370-\u03FF\u0400-\u04FF]")
    End Function

    Public Shared Function CString(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
        Return value.ToString()
    End Function

    ''' <summary> "Sales (12)" gives "Sales": the member count that the menus append is dropped. </summary>
    Public Shared Function ConvertToGroupName(ByVal name As String) As String
        Dim i As Integer = name.LastIndexOf(" (")
        If i > 0 AndAlso name.EndsWith(")") Then Return name.Substring(0, i)
        Return name
    End Function

    ''' <summary> Apostrophes in names are stored as HTML entities and turned back for display. </summary>
    Public Shared Function ConvertCharacterToHTML(ByVal s As String) As String
        Return s.Replace("'", "&#39;").Replace("’", "&#8217;")
    End Function
    Public Shared Function ConvertHTMLToCharacter(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        Return s.Replace("&#39;", "'").Replace("&#8217;", "’")
    End Function

    Public Shared Function EscapeSingleQuotes(ByVal s As String) As String
        Return s.Replace("\", "\\").Replace("'", "\'")
    End Function

    Public Shared Function GetUniqueAlphaNumericID() As String
        Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Static random As New Random()
        Dim sb As New StringBuilder
        For i As Integer = 1 To 6
            sb.Append(chars(random.Next(0, chars.Length)))
        Next
        ' 20 characters, as the data layer's own (OMRepository.GetUniqueAlphaNumericID): a note's or reminder's message_id holds 20.
        sb.Append(Date.Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture))
        Return sb.ToString()
    End Function

    Public Shared Function HRSize(ByVal lBytes As Long) As String
        If lBytes > 1024 Then
            If lBytes < 1048576 Then Return String.Format("{0:0.0} KB", CSng(lBytes) / 1024)
            Return String.Format("{0:0.0} MB", CSng(lBytes) / 1048576)
        End If
        Return String.Format("{0:0} Bytes", lBytes)
    End Function

    ''' <summary> The client's offset from UTC, e.g. "+05:30", sent with report requests. </summary>
    Public Shared Function GetCurrentOffset() As String
        Dim offset As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(Now)
        Return If(offset < TimeSpan.Zero, "-", "+") & offset.ToString("hh\:mm")
    End Function
#End Region

#Region "Theme"
    ''' <summary> The first value serves the light theme, the second the dark one. </summary>
    Public Shared Function GetResourceImage(ByVal lightImage As Image, ByVal darkImage As Image) As Image
        Return If(Template.IS_DARK_THEME, darkImage, lightImage)
    End Function
    Public Shared Function GetTemplateValue(ByVal lightValue As String, ByVal darkValue As String) As String
        Return If(Template.IS_DARK_THEME, darkValue, lightValue)
    End Function

    Public Shared Function GetCustomScrollbarTheme() As String
        Return If(Template.IS_DARK_THEME, "minimal", "minimal-dark")
    End Function

    Public Shared Function GetCommonThemeCSS() As String
        Return String.Format("body {{ background-color: {0}; color: {1}; }}" & vbCrLf &
                             "a {{ color: {2}; }}" & vbCrLf &
                             "input, textarea, select {{ background-color: {3}; color: {1}; border-color: {4}; }}",
                             Modcommon.FromColor(Template.CHAT_BG_COLOR), Modcommon.FromColor(Template.FORE_COLOR),
                             Modcommon.FromColor(Template.LINK_FORE_COLOR), Modcommon.FromColor(Template.EDIT_BG_COLOR),
                             Modcommon.FromColor(Template.EDIT_BORDER_COLOR))
    End Function

    Public Shared Function GetCustomScrollbarMinCSS() As String
        Return SlimScrollBarHtml.GetCSS("html, body", "body:hover")
    End Function
    Public Shared Function GetCustomScrollbarJS(ByVal watchDocument As Boolean) As String
        Dim js As String = SlimScrollBarHtml.GetJS()
        If watchDocument Then js &= vbCrLf & "slimbarwatchdocument(document.body);"
        Return js
    End Function

    ''' <summary> The "switch tab" button of the detail pages; a click calls the page's MoveToNextTab. </summary>
    Public Shared Function GetMoveTabHtml(ByVal imagePath As String, ByVal title As String) As String
        Return String.Format("<div id=""movetab"" class=""movetab"" title=""{1}"" onclick=""window.external.MoveToNextTab()""><img src=""{0}"" alt="""" /><span id=""movetabcount"" class=""movetabcount""></span></div>",
                             imagePath, HttpHtmlEncode(title))
    End Function
    Public Shared Function GetMoveTabCSS() As String
        Return String.Format(".movetab {{ position: fixed; top: 4px; right: 8px; cursor: pointer; display: none; z-index: 100; }}" & vbCrLf &
                             ".movetab.more, .movetab.new {{ display: block; }}" & vbCrLf &
                             ".movetabcount {{ font-size: 10px; color: #fff; background-color: {0}; border-radius: 7px; padding: 0 4px; }}" & vbCrLf &
                             ".movetab.more .movetabcount {{ display: none; }}",
                             Modcommon.FromColor(Template.SELECT_BLUE_COLOR))
    End Function
    ''' <summary> setmovetabclassname(className, count): the class ("more", "new" or "") and the new-tab count. </summary>
    Public Shared Function GetMoveTabJs() As String
        Return "function setmovetabclassname(className, count) {" & vbCrLf &
               "  var el = document.getElementById('movetab');" & vbCrLf &
               "  if (!el) return;" & vbCrLf &
               "  el.className = 'movetab ' + className;" & vbCrLf &
               "  var c = document.getElementById('movetabcount');" & vbCrLf &
               "  if (c) c.innerHTML = (count > 0) ? count : '';" & vbCrLf &
               "}"
    End Function
#End Region

#Region "Files"
    Public Shared Sub CreateDir(ByVal path As String)
        If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
    End Sub
    Public Shared Sub DeleteDir(ByVal path As String)
        Try
            If Directory.Exists(path) Then Directory.Delete(path, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary> A base name longer than 50 characters is cut to 50, then "(postAppend)" and the extension. </summary>
    Public Shared Function GetTrimFileName(ByVal filename As String, Optional ByVal postAppend As String = "") As String
        If Path.GetFileNameWithoutExtension(filename).Length > 50 Then
            If Not String.IsNullOrEmpty(postAppend) Then postAppend = String.Format("({0})", postAppend)
            filename = String.Format("{0}{1}{2}", Left(Path.GetFileNameWithoutExtension(filename), 50), postAppend, Path.GetExtension(filename))
        End If
        Return filename
    End Function

    ''' <summary> A path that is taken gets " (1)", " (2)" ... before its extension. </summary>
    Public Shared Function CheckFilename(ByVal filePath As String) As String
        Dim folder As String = Path.GetDirectoryName(filePath)
        Dim name As String = Path.GetFileNameWithoutExtension(filePath)
        Dim ext As String = Path.GetExtension(filePath)
        Dim i As Integer = 0
        While File.Exists(filePath)
            i += 1
            filePath = Path.Combine(folder, String.Format("{0} ({1}){2}", name, i, ext))
        End While
        Return Path.GetFileName(filePath)
    End Function

    Public Shared Function ConvertFileUriToLocalPath(ByVal fileUri As String) As String
        Dim uri As Uri = Nothing
        If Uri.TryCreate(fileUri, UriKind.Absolute, uri) AndAlso uri.IsFile Then Return uri.LocalPath
        Return Uri.UnescapeDataString(fileUri)
    End Function

    Public Shared Sub FlushMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
#End Region

#Region "Network"
    Public Shared Function NetPing(ByVal host As String) As Boolean
        Try
            Using p As New Ping()
                Return p.Send(host, 1000).Status = IPStatus.Success
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function IsServerPortOpen(ByVal host As String, ByVal port As Integer) As Boolean
        Try
            Using client As New TcpClient()
                Return client.ConnectAsync(host, port).Wait(3000) AndAlso client.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Class
