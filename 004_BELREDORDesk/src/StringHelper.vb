' Shared text helpers that move message text between plain text and the HTML shown in the desk
' client. They swap entities, convert line breaks, run regex pipelines that strip page and Word
' markup from message bodies, and build popover markup. StripHtml runs StripBodyHtml first, which
' in turn calls ConvertExternalUrlsToLinks and StripNewLineWithingTags. Both link rewriters pass
' hrefs through EncodeUrlForScript before placing them inside an onclick call to
' window.external.OpenURL. Several methods catch exceptions, log them through Func.LogData and
' then return Nothing.
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports BELREDOR.Common

Public Class StringHelper

#Region "change"
    Public Shared Function ReplaceGTamp(ByVal content As String) As String
        Return content.Replace("&gt;", ">")
    End Function

    Public Shared Function ReplaceLTamp(ByVal content As String) As String
        Return content.Replace("&lt;", "<")
    End Function


    Public Shared Function ReplaceAmpGT(ByVal content As String) As String
        Return content.Replace(">", "&gt;")
    End Function

    Public Shared Function ReplaceAmpLT(ByVal content As String) As String
        Return content.Replace("<", "&lt;")
    End Function

    Public Shared Function ReplaceLineToBr(ByVal content As String) As String
        ' vbCrLf must be replaced before vbLf; otherwise "a" & vbCrLf & "b" would become "a" &
        ' vbCr & "<br />b" instead of "a<br />b".
        Return content.Replace(vbCrLf, "<br />").Replace(vbLf, "<br />")
    End Function

    Public Shared Function ReplaceParagraphTag(ByVal content As String) As String
        ' The order matters: the empty "<p><br></p>" pattern and the paragraph joins are handled
        ' before bare "<p>" and "</p>" are dropped. For example, "<p>a</p><p>b</p>" becomes
        ' "<p>a<br />b</p>" and then "a<br />b".
        Return content.Replace("<p><br></p>", "<br />").Replace("</p><br /><p>", "<br /><br />").Replace("</p><p>", "<br />").Replace("<p>", "").Replace("</p>", "")
    End Function

    Public Shared Function ReplaceBrToLine(ByVal content As String) As String
        ' Matches "<br>", "<br/>" and "<br />" with any spaces before the optional slash, but only
        ' in lower case, since no IgnoreCase option is given.
        Return Regex.Replace(content, "<br\s*\/?>", vbCrLf).Replace("&nbsp;", " ")
    End Function

    ' Replace To HTML 
    Shared Function ReplaceToHTML(ByVal content As String) As String
        Return content
    End Function

#End Region
#Region "Strip"
    Public Shared Function StripHtml(ByVal source As String) As String
        ' Runs the StripBodyHtml cleanup, then removes every remaining tag, then drops
        ' whitespace-only lines (Multiline makes ^ and $ match at each line), then turns &nbsp;
        ' into spaces and trims.
        Return Regex.Replace(Regex.Replace(StripBodyHtml(source), "<[^>]*>", String.Empty), "^\s*$\n", String.Empty, RegexOptions.Multiline).Replace("&nbsp;", " ").Trim()
    End Function

    Public Shared Function StripHtmlTagsOnly(ByVal source As String) As String
        ' Breaks are turned into vbCrLf before the tag removal, so line structure survives once
        ' "<br>" itself would otherwise vanish with the other tags.
        source = Regex.Replace(StringHelper.ReplaceBrToLine(source), "<[^>]*>", String.Empty)
        Return source
    End Function

    Public Shared Function ReplaceApostrapheChar(ByVal content As String) As String
        ' "&&" is collapsed last so the earlier patterns that start with "&&" still see their
        ' doubled ampersand. This last step reverses ReplaceAmpersand for text such as "A&B",
        ' which goes to "A&&B" and back.
        Return content.Replace("&#39;", "'").Replace("&&#3", "'").Replace("&&#0", "'").Replace("&'", "'").Replace("&&quot;", "''").Replace("&&", "&")
    End Function

    Public Shared Function ReplaceHtmlCodes(ByVal html As String) As String
        ' The two arrays are parallel: items(i) becomes replacements(i), so their lengths and
        ' order must stay in step. "&amp;" is handled before "&lt;" and "&gt;", so "&amp;lt;" ends
        ' as "<".
        Dim items As String() = New String() {"&nbsp;", "&amp;", "&quot;", "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;", "&#8217;", "&#8217;", "&#8218;", "&#8220;", "&#8221;", "&#8222;"}
        Dim replacements As String() = New String() {" ", "&", """", "<", ">", "Â®", "Â©", "â€¢", "â„¢", "'", "'", "‚", """", """", "„"}

        For i As Integer = 0 To items.Length - 1
            html = html.Replace(items(i), replacements(i))
        Next

        Return html
    End Function

    Public Shared Function StripListHtml(ByVal source As String) As String
        Dim o As String
        ' Remove heading
        o = source
        o = Regex.Replace(o, " < head([\S\s]*?) > ([\S\s]*?)<\/head>|<style([\S\s]*?)>([\S\s]*?)<\/style>", String.Empty)

        ' Remove o:p tags.
        o = Regex.Replace(o, "<o:p([\S\s]*?)>([\S\s]*?)<\/o:p>", String.Empty)

        ' Remove <XML> tags.
        o = Regex.Replace(o, "<xml([\S\s]*?)>([\S\s]*?)<\/xml>", String.Empty)

        ' Remove MS Word MS_Word 2003 <!--[if gte mso 9]><![endif]-->
        o = Regex.Replace(o, "<!\-\-\[if gte mso [0-9]+\]>", String.Empty)
        o = Regex.Replace(o, "<!\[endif\]\-\->", String.Empty)

        ' remove html, body, font tags
        o = Regex.Replace(o, "<html([\S\s]*?)>|<\/html>|<body([\S\s]*?)>|<\/body>|<font([\S\s]*?)>|<\/font>", String.Empty)

        ' remove id and style
        o = Regex.Replace(o, "(id=['""].*?['""])|(style=['""].*?['""])", String.Empty)
        ' Removes an element whose only content is two or more breaks, such as "<p><br><br></p>";
        ' a single break inside an element is kept.
        o = Regex.Replace(o, "<\w*\s*?>\s*?(<br\s*\/?>){2,}\s*</\w*>", String.Empty)

        ' Drops whitespace after an opening tag that has no attributes, so "<p>   text" becomes
        ' "<p>text".
        Dim regTagE As New Regex("(?<TAG><\w*\s*?>)\s*", RegexOptions.IgnoreCase)
        o = regTagE.Replace(o, "${TAG}")
        ' Removes spaces before ">" in attribute-free tags, so "<p  >" becomes "<p>".
        Dim regTagS As New Regex("(?<TAG><\w*)\s+>", RegexOptions.IgnoreCase)
        o = regTagS.Replace(o, "${TAG}>")

        ' replace breaklines followed by block breaks
        o = StripNewLineWithingTags(o)
        ' Runs after newlines inside tags are gone, joining a closing tag and the next bare
        ' opening tag, so "</p>\n<p>" becomes "</p><p>".
        Dim regTagsES As New Regex("(?<ETAG></\w*>)\s*(?<STAG><\w*\s*?>)", RegexOptions.IgnoreCase)
        o = regTagsES.Replace(o, "${ETAG}${STAG}")
        ' Every break form plus any following whitespace becomes "<br />"; StripBodyHtml uses
        ' "<br>" here instead.
        o = Regex.Replace(o, "<br\s*\/?>\s*", "<br />")

        ' remove empty span/p/div tags
        o = Regex.Replace(o, "<(span|p|div)*\s*?>\s*?</(span|p|div)*>", String.Empty)
        Return o.Trim()
    End Function

    ''' <summary>
    ''' Removes ConfigValues wrappers, head, style, o:p, html, body and font markup. It then
    ''' tightens whitespace around tags, rewrites links for the client and normalizes breaks to
    ''' "&lt;br&gt;". If any step throws, the exception is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function StripBodyHtml(ByVal source As String) As String
        Try
            Dim o As String

            ' Remove tags <ConfigValues>
            o = source
            ' Only the ConfigValues tags themselves are removed; the text between them stays.
            o = Regex.Replace(o, "<\/?ConfigValues[^>]*>", String.Empty)
            ' Remove heading
            o = Regex.Replace(o, "<head([\S\s]*?)>([\S\s]*?)<\/head>|<style([\S\s]*?)>([\S\s]*?)<\/style>", String.Empty)

            ' Remove o:p tags.
            o = Regex.Replace(o, "<o:p([\S\s]*?)>([\S\s]*?)<\/o:p>", String.Empty)

            ' remove html, body, font tags
            o = Regex.Replace(o, "<html([\S\s]*?)>|<\/html>|<body([\S\s]*?)>|<\/body>|<font([\S\s]*?)>|<\/font>", String.Empty)

            o = Regex.Replace(o, "<\w*\s*?>\s*?(<br\s*\/?>){2,}\s*</\w*>", String.Empty)

            ' Removes a break that sits inside a style attribute value: style="a<br />b" becomes
            ' style="ab". This runs before attributes are dropped at the regTagS step.
            Dim regSbr As New Regex("style=""(?<SSTY>.*?)(<br\s*/>(?<ESTY>.*?))*""", RegexOptions.IgnoreCase)
            o = regSbr.Replace(o, "style=""${SSTY}${ESTY}""")
            Dim regTagE As New Regex("(?<TAG><\w*\s*?>)\s*", RegexOptions.IgnoreCase)
            o = regTagE.Replace(o, "${TAG}")
            ' Joins a label that ends in a colon to the next text. It only matches the literal
            ' "<br>" form, because the break normalization comes later.
            o = o.Replace(":<br>", ":")
            Dim regTagS As New Regex("(?<TAG><[^img|a]\w*)\s+.*?>", RegexOptions.IgnoreCase)
            o = regTagS.Replace(o, "${TAG}>")

            ' Anchor opening tags are rewritten here, before the newline and break cleanup, so the
            ' generated onclick markup also passes through those later steps.
            o = ConvertExternalUrlsToLinks(o)

            ' replace breaklines followed by block breaks
            o = StripNewLineWithingTags(o)
            Dim regTagsES As New Regex("(?<ETAG></\w*>)\s*(?<STAG><\w*\s*?>)", RegexOptions.IgnoreCase)
            o = regTagsES.Replace(o, "${ETAG}${STAG}")
            ' Normalizes to "<br>", the form that the following empty-tag removal and StripHtml
            ' then work with.
            o = Regex.Replace(o, "<br\s*\/?>\s*", "<br>")

            ' remove empty span/p/div tags
            o = Regex.Replace(o, "<(span|p|div)*\s*?>\s*?</(span|p|div)*>", String.Empty)
            Return o.Trim()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a body for sending. It does the same header and Word cleanup as StripBodyHtml,
    ''' without ConfigValues handling or link rewriting. It then turns block boundaries into
    ''' "&lt;br&gt;", flattens tables into div and p markup and removes most remaining tags. If any
    ''' step throws, the exception is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function StripBodyHtmlForSend(ByVal source As String) As String
        Try
            Dim o As String

            ' Remove heading
            o = source
            o = Regex.Replace(o, "<head([\S\s]*?)>([\S\s]*?)<\/head>|<style([\S\s]*?)>([\S\s]*?)<\/style>", String.Empty)

            ' Remove o:p tags.
            o = Regex.Replace(o, "<o:p([\S\s]*?)>([\S\s]*?)<\/o:p>", String.Empty)

            ' remove html, body, font tags
            o = Regex.Replace(o, "<html([\S\s]*?)>|<\/html>|<body([\S\s]*?)>|<\/body>|<font([\S\s]*?)>|<\/font>", String.Empty)

            o = Regex.Replace(o, "<\w*\s*?>\s*?(<br\s*\/?>){2,}\s*</\w*>", String.Empty)

            Dim regTagE As New Regex("(?<TAG><\w*\s*?>)\s*", RegexOptions.IgnoreCase)
            o = regTagE.Replace(o, "${TAG}")
            ' Unlike StripBodyHtml, this drops the attributes of every tag, so "<a href='x'>"
            ' becomes "<a>". The lazy ".*?>" stops at the first ">".
            Dim regTagS As New Regex("(?<TAG><\w*)\s+.*?>", RegexOptions.IgnoreCase)
            o = regTagS.Replace(o, "${TAG}>")

            ' replace breaklines followed by block breaks
            o = StripNewLineWithingTags(o)
            Dim regTagsES As New Regex("(?<ETAG></\w*?>)\s*(?<STAG><\w*\s*?>)", RegexOptions.IgnoreCase)
            o = regTagsES.Replace(o, "${ETAG}${STAG}")

            ' A div holding only spaces or &nbsp; becomes a single line break.
            o = Regex.Replace(o, "<div*\s*?>(\s|&nbsp;)*?</div>", "<br>")
            ' An opening div that follows a break becomes a second break, so "<br><div>" becomes
            ' "<br><br>".
            o = Regex.Replace(o, "<br><div*\s*?>", "<br><br>")
            ' A closing div, heading, p or li followed by any bare opening tag collapses into one
            ' break, so "</p><p>" becomes "<br>".
            Dim regTagsX As New Regex("(?<ETAG></(div|h\d|p|li)>)\s*(?<STAG><\w*\s*?>)", RegexOptions.IgnoreCase)
            o = regTagsX.Replace(o, "<br>")

            o = Regex.Replace(o, "<br\s*\/?>\s*", "<br>")

            'Format html table 
            If o.Contains("</table>") Then
                o = Regex.Replace(o, "<table([\S\s]*?)>", "<div>")
                o = Regex.Replace(o, "</table>", "</div>")
                o = Regex.Replace(o, "<tbody>", "")
                o = Regex.Replace(o, "</tbody>", "")
                o = Regex.Replace(o, "<tr([\S\s]*?)>", String.Empty)
                o = Regex.Replace(o, "</tr>", String.Empty)
                o = Regex.Replace(o, "</p>", "")
                o = Regex.Replace(o, "<p([\S\s]*?)>", "")
                o = Regex.Replace(o, "<span>", "")
                o = Regex.Replace(o, "</span>", "")
                ' Must come before the general "<td" rule on the next line; otherwise a cell with
                ' width=44 would become a plain "<p>" and lose its floated inline-block style.
                o = Regex.Replace(o, "<td width=44 ([\S\s]*?)>", "<p style='margin-right: 14px;display:inline-block;float:Left'>")
                o = Regex.Replace(o, "<td([\S\s]*?)>", "<p>")
                o = Regex.Replace(o, "</td>", "</p>")
            End If

            ' remove empty span/p/div tags
            o = Regex.Replace(o, "<(span|p|div)*\s*?>\s*?</(span|p|div)*>", String.Empty)

            o = Regex.Replace(o, "</(\w*?|h\d)>|<(\w[^br]*?|h\d)>", String.Empty)
            Return o.Trim()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each pass's greedy [^&gt;]* finds only the last newline run inside each tag and deletes it
    ''' without adding a space. For example, "&lt;a\nhref='x'\n&gt;" needs two passes to become
    ''' "&lt;ahref='x'&gt;". A carriage return before a newline stays.
    ''' </summary>
    Private Shared Function StripNewLineWithingTags(ByVal output As String) As String
        '// Replace line breaklines within a tag with a space.
        '// Ex: <a href="fdaf \n saf"></a> -> <a href="fdaf  saf"></a> 
        '// This is a bug in IE.
        Try
            Dim i As Integer = 0
            ' Passes are capped at five, so a tag with more than five separate newline runs keeps
            ' its earliest ones. The loop also stops at the first pass that finds no match.
            While i < 5
                Dim r As New Regex("(?<TAG><[^>]*)\n+", RegexOptions.IgnoreCase)
                Dim Matchs As MatchCollection = r.Matches(output)
                If Matchs.Count > 0 Then
                    output = r.Replace(output, "${TAG}")
                Else
                    Exit While
                End If
                i += 1
            End While
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return output
    End Function

    Public Shared Function StripCrlf(ByVal source As String) As String
        ' Placeholders keep the first pass's output from being matched again by the second. Three
        ' or more newline runs (a newline plus any whitespace, including further newlines) become
        ' two vbCrLf, two runs become one, and a single newline is untouched. For example,
        ' "a\n\n\n\nb" becomes "a\r\n\r\nb". Breaks follow the same pattern: three or more become
        ' "<br /><br />" and two become "<br />".
        Return Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(source, "(\n\s*){3,}", "{{VBCRLF}}"), "(\n\s*){2,}", "{{VBCRLF2}}").Replace("{{VBCRLF}}", vbCrLf & vbCrLf).Replace("{{VBCRLF2}}", vbCrLf), "(<br\s*\/?>){3,}", "{{VBCRLF3}}"), "(<br\s*\/?>){2,}", "{{VBCRLF2}}"), "{{VBCRLF3}}", "<br /><br />"), "{{VBCRLF2}}", "<br />")
    End Function

    Public Shared Function NewLineToBr(ByVal source As String, Optional ByVal isContainsHtmlTag As Boolean = False) As String
        Dim returnValue As String = source
        If Not isContainsHtmlTag Then
            ' Only the \n is replaced, so "a\r\nb" becomes "a\r<br />b".
            returnValue = Regex.Replace(returnValue, "\n", "<br />")
        End If
        Return returnValue
    End Function

    Public Shared Function ReplaceMessage(ByVal msg As String) As String
        Try
            Return msg.Replace(vbNullChar, "").Replace("\u0000", "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function ReplaceConfigTag(ByVal msg As String) As String
        Try
            Return msg.Replace(vbNullChar, "").Replace("\u0000", "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function ReplaceToPRE(ByVal content As String, Optional ByVal isHtml As Boolean = False) As String
        content = StringHelper.ReplaceMessage(content)
        Dim cssClass As String = String.Empty
        If isHtml Then
            cssClass = "nopreline"
        End If
        ' With isHtml True the result is "<div class='content-only nopreline'>x</div>"; the
        ' content is inserted without encoding.
        Return String.Format("<div class='content-only {1}'>{0}</div>", content, cssClass)
    End Function

    Public Shared Function ConvertExternalUrlsToLinks(ByVal msg As String) As String
        ' The href is whatever lies between the first quote-type character after href= and the
        ' next one. The class [""|'] also accepts a pipe.
        Dim urlPattern As String = "<a\b[^>]*href=[""|'](?<href>.*?)[""|'][^>]*>"

        Dim r As New Regex(urlPattern, RegexOptions.IgnoreCase)

        Try
            ' Only the opening tag is replaced, and all its attributes are dropped, so the link
            ' text and "</a>" stay in place. If the replace throws, msg is returned unchanged.
            msg = r.Replace(msg, Function(m As Match) String.Format("<a onclick='window.external.OpenURL(""{0}"")'>", EncodeUrlForScript(m.Groups("href").Value)))
        Catch ex As Exception

        End Try

        Return msg
    End Function

    Public Shared Function ConvertUrlsToLinks(ByVal msg As String) As String
        Dim urlPattern As String = "<a\b[^>]*href=[""|'](?<href>.*?)[""|'][^>]*>(?<url>(.*?))</a>"

        Dim r As New Regex(urlPattern, RegexOptions.IgnoreCase)
        Try
            ' This pattern also consumes the link text and "</a>", then rebuilds the whole anchor.
            ' The www fix-up that follows applies only to href="www attributes that are still left
            ' after the rewrite.
            msg = r.Replace(msg, Function(m As Match) String.Format("<a onclick='window.external.OpenURL(""{0}"")' >{1}</a>", EncodeUrlForScript(m.Groups("href").Value), m.Groups("url").Value)).Replace("href=""www", "href=""http://www")
            msg = StringHelper.ConvertAttachmentPath(msg)
        Catch ex As Exception

        End Try

        Return msg
    End Function

    Private Shared Function EncodeUrlForScript(ByVal href As String) As String
        ' The href is HTML-decoded first, so "&amp;" becomes "&", which is then escaped below.
        Dim value As String = WebUtility.HtmlDecode(href)
        Dim sb As New StringBuilder(value.Length)
        For Each c As Char In value
            If Char.IsLetterOrDigit(c) OrElse "/:.?=-_~%#+,;@!$*()[]".IndexOf(c) >= 0 Then
                sb.Append(c)
            Else
                sb.AppendFormat("\u{0:x4}", AscW(c))
            End If
        Next
        Return sb.ToString()
    End Function

    Public Shared Function ConvertAttachmentPath(ByVal msg As String) As String
        ' Only double-quoted src values starting with /ticket/attachment/ get the WEB_SERVER_URL
        ' prefix; single-quoted or other paths are left as they are.
        Return msg.Replace("src=""/ticket/attachment/", String.Format("src=""{0}/ticket/attachment/", ModCommon.WEB_SERVER_URL))
    End Function

    Public Shared Function GetCannedResponseHTML(Optional ByVal align As String = "right") As String
        Try
            Dim objCannedResponses As List(Of CannedResponse) = CannedResponseCollections.GetCannedResponses()
            Dim sb As New StringBuilder
            With sb
                ' align is added as an extra class on the container. Each response's Title is
                ' inserted as raw markup, and its ID is passed to assigncannedresponse. On an
                ' exception the function logs it and returns Nothing.
                .AppendFormat("<div class='popover-container {0}'>", align)

                .Append("<div class='popover left' id='au_cannedresponse' style='display:none;'>")
                .Append("<div class='popover-content' style='width:200px;'>")
                .Append("<ul class='popover-list'>")

                For Each cannedResponse As CannedResponse In objCannedResponses
                    .AppendFormat("<li class='popover-item' onclick='javascript:assigncannedresponse(""{1}"")'>{0}</li>", cannedResponse.Title, cannedResponse.ID)
                Next

                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetAssigneeDropdown(Optional ByVal assignee As String = "") As String
        Dim sb As New StringBuilder
        Dim tmp As String = String.Empty
        Dim letterDiv As String
        Dim letterBGColor As String
        Dim userProfilePhotoTag As String
        Try
            With sb
                .Append("<div class='popover left' id='au_assignee' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")

                For Each objOP As DeskOperator In OperatorCollections.GetOperatorsSortByName()
                    ' All per-operator values are reset on each pass, so the active class or
                    ' colour style of one operator cannot carry over to the next.
                    tmp = String.Empty
                    letterDiv = String.Empty
                    letterBGColor = String.Empty

                    If assignee.Equals(objOP.ID) Then
                        tmp = "active"
                    End If

                    letterBGColor = LetterImage.GetLetterStringColor(objOP.UserName)
                    If Not String.IsNullOrEmpty(letterBGColor) Then
                        ' A background colour style is added only when GetLetterStringColor
                        ' returns a non-empty value.
                        letterDiv = String.Format(" style='background-color:{0}'", letterBGColor)
                    End If
                    userProfilePhotoTag = ModCommon.GetUserPhotoImageTag(objOP)

                    ' Placeholders: {0} user name, {1} photo tag, {2} operator ID used both in the
                    ' li id and in changeassignee, {3} the active class, {4} the colour style.
                    .AppendFormat("<li id='o_{2}' class='popover-item {3}'><a href='javascript:changeassignee(""{2}"");'><div class='assignee-name assignee-popup' {4}>{1}</div><span>{0}</span></a></li>", _
                                  objOP.UserName, _
                                  userProfilePhotoTag, _
                                  objOP.ID, _
                                  tmp, _
                                  letterDiv)
                Next
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
            End With
        Catch ex As Exception
            ' Unlike GetCannedResponseHTML, this falls through and returns whatever was built so
            ' far, which may lack its closing tags.
            Func.LogData(ex)
        End Try
        Return sb.ToString()
    End Function

    Public Shared Function GetImageSource(ByVal html As String) As String
        Try
            Dim src As String = String.Empty
            ' Only the first src attribute is read. Either quote type may open or close it, and
            ' the value is trimmed; the result is empty when there is none.
            Dim m As Match = Regex.Match(html, "src=('|"")(?<src>.*?)('|"")", RegexOptions.IgnoreCase)
            If m.Success Then
                src = m.Groups("src").Value.Trim
            End If
            Return src
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function ReplaceAmpersand(ByVal msg As String) As String
        Try
            ' Doubles each "&", so "A&B" becomes "A&&B"; the last step of ReplaceApostrapheChar
            ' reverses this.
            Return msg.Replace("&", "&&")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


#End Region
End Class
