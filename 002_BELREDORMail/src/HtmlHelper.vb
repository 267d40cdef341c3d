Imports System.Runtime.CompilerServices
Imports BELREDOR.Common

''' <summary>
''' Mail's page parts for the mail browsers (webrMail): the stylesheet, the theme colours and the
''' script functions the forms call (settheme, getcontentheight) and the links call (openinnewtab, openurl), and the conversions a mail body
''' goes through before it is written into the page. The conversions are also called as
''' extensions of the body string (body.ReplaceToPRE(...)).
''' </summary>
Public Module HtmlHelper

    Public Function GetStyles() As String
        Return "body{margin:0;padding:6px 8px;font-family:'Segoe UI';font-size:10pt;overflow-x:hidden;word-wrap:break-word}" &
               "pre{white-space:pre-wrap;word-wrap:break-word;margin:0;font-family:inherit}a{cursor:pointer;text-decoration:underline}" &
               "img.emojione{width:22px;height:22px;vertical-align:middle}"
    End Function

    ''' <summary> The colours of the current template; settheme swaps them when the theme changes. </summary>
    Public Function GetThemeCss() As String
        Return String.Format("body{{background-color:{0};color:{1}}}a{{color:{2}}}", ColorTranslator.ToHtml(Template.BACKGROUND_COLOR),
                             ColorTranslator.ToHtml(Template.FORE_COLOR), ColorTranslator.ToHtml(Template.LINK_FORE_COLOR))
    End Function

    Public Function GetJavascript() As String
        Return "function settheme(theme, forecolor){document.body.className = theme; document.body.style.color = forecolor;}" & vbCrLf &
               "function getcontentheight(){return Math.max(document.body.scrollHeight, document.body.offsetHeight);}" & vbCrLf &
               "function openinnewtab(url){if (url.indexOf('://') == -1) url = 'http://' + url; window.external.OpenURL(url);}" & vbCrLf &
               "function openurl(url){window.external.OpenPath(url);}"
    End Function

    Public Function GetMailSlimScrollBarCSS() As String
        Return SlimScrollBarHtml.GetCSS("body", "body:hover")
    End Function

    Public Function GetMailSlimScrollBarJS() As String
        Return SlimScrollBarHtml.GetJS()
    End Function

    ''' <summary> The text keeps its line breaks and spaces, in the mail's text style and direction. </summary>
    <Extension>
    Public Function ReplaceToPRE(ByVal content As String, ByVal txtformat As String, ByVal isRTL As Boolean) As String
        Return String.Format("<pre style='{1}'{2}>{0}</pre>", content, txtformat, If(isRTL, " dir='rtl'", ""))
    End Function

    <Extension>
    Public Function ReplaceRegisteredSign(ByVal content As String) As String
        Return content.Replace("®", "&reg;")
    End Function

    Public Function ReplaceAmpGT(ByVal content As String) As String
        Return content.Replace(">", "&gt;")
    End Function

    Public Function ReplaceAmpLT(ByVal content As String) As String
        Return content.Replace("<", "&lt;")
    End Function

    <Extension>
    Public Function ConvertUrlsToLinks(ByVal content As String) As String
        Return Pathing.ConvertUrlsToLinks(content)
    End Function

    <Extension>
    Public Function ConvertLocalPath(ByVal content As String) As String
        Return Pathing.ConvertLocalPath(content)
    End Function

    <Extension>
    Public Function IsRTL(ByVal content As String) As Boolean
        Return Common.Func.IsRTL(content)
    End Function

    <Extension>
    Public Function ConvertHTMLToCharacter(ByVal content As String) As String
        Return Common.Func.ConvertHTMLToCharacter(content)
    End Function

    <Extension>
    Public Function ConvertToGroupName(ByVal name As String) As String
        Return Common.Func.ConvertToGroupName(name)
    End Function
End Module
