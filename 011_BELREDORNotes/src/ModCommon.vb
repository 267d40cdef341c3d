' Shared helpers and global state for the notes plugin. The helpers build and strip the "Note_"
' key prefix and supply "<<No Subject>>" and "<<No Details>>" placeholders for blank text. They
' also detect right-to-left text, turn simple HTML into plain text, choose resources by the dark
' theme, and save images to disk behind img tags. The public fields are module-wide globals that
' any code in the plugin can read or set. Most helpers catch exceptions themselves, either logging
' them or returning a fallback value.
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Template

Module ModCommon

    Public PLUGIN_ID As String
    Public STICKY_NOTES_TASK As StickyTaskBar = Nothing
    Public DELETEUNDO As Boolean = False

    Public AM_NEW_USER As Boolean

    Public Enum SyncSteps
        STEP1 = 1
        STEP2 = 2
        STEP3 = 3
    End Enum

    Public ISYNC_SERVER As BELREDOR.Plugin.ISyncServer

    ''' <summary>
    ''' Builds a stored key by prefixing "Note_", so "42" becomes "Note_42"; TrimNotesKey undoes it.
    ''' </summary>
    Public Function GetNotesKey(ByVal key As String) As String
        Return String.Format("Note_{0}", key)
    End Function

    ''' <summary>
    ''' Removes every "Note_" in the string, not only a leading one, so "Note_ANote_1" becomes "A1".
    ''' </summary>
    Public Function TrimNotesKey(ByVal key As String) As String
        Return key.Replace("Note_", "")
    End Function

    ''' <summary>
    ''' Null or empty titles give "&lt;&lt;No Subject&gt;&gt; - Note"; a whitespace-only title is
    ''' kept as is, so "Shopping" gives "Shopping - Note" but "  " gives "   - Note".
    ''' </summary>
    Public Function GetNotesSubject(ByVal title As String) As String
        If Not String.IsNullOrEmpty(title) Then
            title = String.Format("{0} - Note", title)
        Else
            title = "<<No Subject>> - Note"
        End If
        Return title
    End Function

    ''' <summary>
    ''' Null, empty and whitespace-only titles all become "&lt;&lt;No Subject&gt;&gt;"; any other
    ''' title is returned untrimmed.
    ''' </summary>
    Public Function ConvertToNoSubject(ByVal title As String) As String
        If title Is Nothing Then
            title = String.Empty
        End If
        If String.IsNullOrEmpty(title.Trim()) Then
            title = "<<No Subject>>"
        End If
        Return title
    End Function

    ''' <summary>
    ''' Empty content asks IsRTL() with no argument for a default; otherwise isFullRTL chooses
    ''' between the full-text and the ordinary RTL test. Any exception is logged and the result
    ''' stays No.
    ''' </summary>
    Public Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As System.Windows.Forms.RightToLeft
        Dim res As Boolean = False
        Dim rtl As System.Windows.Forms.RightToLeft = Windows.Forms.RightToLeft.No
        Try
            If String.IsNullOrEmpty(content) Then
                res = IsRTL()
            Else
                If isFullRTL Then
                    res = BELREDOR.Common.Func.IsFullRTL(content)
                Else
                    res = IsRTL(content)
                End If
            End If
            If res Then
                rtl = System.Windows.Forms.RightToLeft.Yes
            Else
                rtl = System.Windows.Forms.RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return rtl
    End Function

    ''' <summary>
    ''' Blank or whitespace-only details become "&lt;&lt;No Details&gt;&gt;"; other text is
    ''' HTML-decoded, so "a &amp;amp; b" becomes "a &amp; b".
    ''' </summary>
    Public Function ConvertToNoDetails(ByVal details As String) As String
        If details Is Nothing Then
            details = String.Empty
        End If
        If String.IsNullOrEmpty(details.Trim()) Then
            details = "<<No Details>>"
        Else
            details = CStr(BELREDOR.Common.Func.HttpHtmlDecode(details))
        End If
        Return details
    End Function

    ''' <summary>
    ''' For example, "a&lt;br&gt;b&lt;i&gt;c&lt;/i&gt;" becomes "a", a line break, then "bc"; on an
    ''' exception, such as null input, the error is logged and Nothing is returned.
    ''' </summary>
    Public Function HTMLToText(ByVal HTMLCode As String) As String
        Dim result As String
        Try
            ' Only the exact "<br>" and "<BR>" become line breaks, and "&nbsp;" becomes a space.
            ' The lazy pattern then strips each tag separately.
            HTMLCode = HTMLCode.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", Chr(32))
            result = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<.*?>", "")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes the text to the plugin host for language conversion; if the host call throws, it logs
    ''' and returns Nothing.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Dim result As String
        Try
            result = NotesModule.PLUGIN_HOST.ConvertTextLanguage(str)
        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' In the dark theme, darkImgName replaces imgName; a missing resource yields Nothing, and a
    ''' resource that is not an Image makes DirectCast throw.
    ''' </summary>
    Public Function GetResourceImage(ByVal imgName As String, ByVal darkImgName As String) As System.Drawing.Image
        If IS_DARK_THEME Then
            imgName = darkImgName
        End If

        Return DirectCast(My.Resources.ResourceManager.GetObject(imgName), System.Drawing.Image)
    End Function

    ''' <summary>
    ''' Returns val1 for the light theme and val2 for the dark theme.
    ''' </summary>
    Public Function GetTemplateValue(ByVal val1 As String, ByVal val2 As String) As String
        If Template.IS_DARK_THEME Then
            Return val2
        End If
        Return val1
    End Function

    ''' <summary>
    ''' Saves img once as fileName in the folder path and returns its file URI for a page; "" when it
    ''' fails. An existing file of that name is reused.
    ''' </summary>
    Public Function EmbedImageToSourcePath(ByVal path As String, ByVal img As System.Drawing.Image, ByVal fileName As String) As String
        Try
            Dim fullPath As String = IO.Path.Combine(path, fileName)
            If Not IO.File.Exists(fullPath) Then img.Save(fullPath)
            Return New Uri(fullPath, True).AbsoluteUri
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' An img tag showing img, saved as by EmbedImageToSourcePath. needApostropheConvert makes the
    ''' source safe inside a single-quoted script string.
    ''' </summary>
    Public Function EmbedImageToHtmlImage(ByVal path As String, ByVal img As System.Drawing.Image, ByVal fileName As String, Optional ByVal title As String = "", Optional ByVal align As String = "", Optional ByVal size As Integer = 0, Optional ByVal needApostropheConvert As Boolean = False) As String
        Dim src As String = EmbedImageToSourcePath(path, img, fileName)
        ' Only the source is converted; the title is inserted as given.
        If needApostropheConvert Then src = BELREDOR.Plugin.Func.ConvertApostrophe(src)
        Dim tag As String = String.Format("<img src='{0}' title='{1}'", src, title)
        ' For align "left" and size 16, the tag ends with " align='left' width='16' height='16'
        ' />"; with size 0 or less, no dimensions are written.
        If align <> "" Then tag &= String.Format(" align='{0}'", align)
        If size > 0 Then tag &= String.Format(" width='{0}' height='{0}'", size)
        Return tag & " />"
    End Function
End Module
