' Rewrites message text. Regex callbacks find file paths and either map them to network share
' paths through a WMI Win32_Share lookup, or wrap them in anchors that call openurl. Plain URLs
' become anchors that call openinnewtab, and existing anchors are rebuilt the same way. Every
' value put into a script call passes through ToScriptString. Failed conversions mostly leave the
' text or match unchanged.
Imports System.Text.RegularExpressions
Imports System.Management
Imports System.Net
Imports BELREDOR.Common

Public NotInheritable Class Pathing
    ''' <summary>
    ''' The WNetGetConnection returns the UNC, given drive letter
    ''' </summary>
    Public Declare Unicode Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnection" _
     (ByVal localName As String, _
      ByVal remoteName As Text.StringBuilder, _
      ByRef length As Integer) As Integer

    ''' <summary>
    ''' convert local path to unc path
    ''' </summary>
    ''' <param name="msg"></param>
    Public Shared Function ConvertUNCPath(msg As String) As String
        Try
            Dim pattern As String = "(?<path>(?:[a-zA-Z]\:(\\|\/)|file\:\/\/|\\\\|\.(\/|\\))([^\\\/\:\*\?\<\>\""\|]+(\\|\/){0,1})+)"
            Dim newRx As New Regex(pattern, RegexOptions.IgnoreCase)
            msg = newRx.Replace(msg, AddressOf ReplaceToUNCPath)
            Return msg
        Catch ex As Exception

            Return msg
        End Try
    End Function
    ''' <summary>
    ''' replace match string
    ''' </summary>
    ''' <param name="m"></param>
    Private Shared Function ReplaceToUNCPath(m As Match) As String
        Try

            Dim str As String = m.ToString
            If m.Success Then
                ' &nbsp; in the matched text is turned back into a space before the share lookup.
                Return ReplaceToUNCPath(str.Replace("&nbsp;", " "))
            End If
            Return str
        Catch ex As Exception

        End Try
    End Function
    Private Shared Function ReplaceToUNCPath(ByVal local As String) As String
        Try

            If String.IsNullOrEmpty(local) Then Return local
            Dim uncPath As String = local
            ' pos is the second backslash. For D:\Shared\docs\a.txt the folder is D:\Shared and
            ' the remainder is docs\a.txt, so a share named Shared on PC1 gives
            ' \\PC1\Shared\docs\a.txt. An index above the Int16 range throws, and the catch
            ' returns the input.
            Dim pos As Int16 = local.IndexOf("\", local.IndexOf("\") + 1)
            Dim folderName As String = If(pos > -1, local.Substring(0, pos), local)
            Dim appendPath As String = If(pos > -1, local.Substring(pos + 1), String.Empty)
            ' WQL string literals need backslashes doubled and quotes escaped.
            Using q As New ManagementObjectSearcher("SELECT Name FROM Win32_share WHERE Path ='" & folderName.Replace("\", "\\").Replace("'", "\'") & "'")
                Using results As ManagementObjectCollection = q.Get
                    ' The path is mapped only when exactly one share has this folder as its path.
                    ' With zero or several, it is left as is.
                    If results.Count = 1 Then
                        For Each share As ManagementObject In results
                            uncPath = TryCast(share("Name"), String)
                            uncPath = String.Format("\\{0}\{1}", SystemInformation.ComputerName, uncPath)
                            ' If there is no remainder, the result is the share root.
                            If String.IsNullOrEmpty(appendPath) Then Exit For
                            uncPath = String.Format("{0}\{1}", uncPath, appendPath)
                            Exit For
                        Next
                    End If
                End Using
            End Using
            Return uncPath
        Catch ex As Exception
            Func.LogData(ex)
            Return local
        End Try
    End Function
    ''' <summary>
    ''' convert paths in the message to clickable links
    ''' </summary>
    ''' <param name="msg"></param>
    Public Shared Function ConvertLocalPath(msg As String) As String
        Try
            ' Unlike the UNC pattern, this one also excludes line feeds, so a match stops at a
            ' line break.
            Dim pattern As String = "(?<path>(?:[a-zA-Z]\:(\\|\/)|file\:\/\/|\\\\|\.(\/|\\))([^\\\/\:\*\?\<\>\""\|\n]+(\\|\/){0,1})+)"
            Dim newRx As New Regex(pattern, RegexOptions.IgnoreCase)
            msg = newRx.Replace(msg, AddressOf ReplaceLocalPath)
            Return msg
        Catch ex As Exception
            Return msg
        End Try
    End Function
    ''' <summary>
    ''' build a link for the matched path
    ''' </summary>
    ''' <param name="m"></param>
    Private Shared Function ReplaceLocalPath(m As Match) As String
        Dim str As String = m.ToString
        Try
            If m.Success Then
                ' The link target is the path's file URI. The visible text stays the original
                ' match. If the Uri constructor throws, the raw text is returned below.
                Return String.Format("<a onclick='return openurl(""{0}"")' >{1}</a>", BELREDOR.Plugin.Func.ConvertDoubleQuotes(BELREDOR.Plugin.Func.ConvertApostrophe(New Uri(str.Replace("&nbsp;", " "), True).AbsoluteUri)), str)
            End If
        Catch ex As Exception

        End Try
        Return str
    End Function
    Public Shared Function ConvertUrlsToLinks(msg As String) As String
        Dim strRegex As String = "<a\b[^>]*>(?<url>(.*?))</a>"
        Dim myRegex As New Regex(strRegex, RegexOptions.IgnoreCase)
        ' Existing anchors are reduced to their inner text so they are not linked twice. A space
        ' is put before &nbsp; so the URL pattern, which stops at whitespace, ends before the
        ' entity.
        msg = myRegex.Replace(msg, "$2").Replace("&nbsp;", " &nbsp;")
        Dim href As String = "((www\.|(http|https|ftp|sftp|news|file)+\:\/\/)[&#95;.a-z0-9-_]+[\.a-z0-9\/&#95;:_@=.+?,##!%&~-]*[^.|\""|\# |!|\(|?|,| |>|<|;|\)|\n|\r|\r\n|\s]*)"
        Dim myReg As Regex = New Regex(href, RegexOptions.IgnoreCase)
        ' The final replace removes the space that was put before &nbsp;.
        Return myReg.Replace(msg, AddressOf ReplaceConvertUrlsToLinks).Replace("href=""www", "href=""http://www").Replace(" &nbsp;", "&nbsp;")
    End Function
    ''' <summary>
    ''' callback
    ''' </summary>
    ''' <param name="m"></param>
    Private Shared Function ReplaceConvertUrlsToLinks(m As Match) As String
        Try
            Dim str As String = m.Groups.Item(1).Value
            ' Entities are decoded first so &amp; reaches the script as &. The visible text stays
            ' encoded.
            Return String.Format("<a style='cursor: pointer;' onclick=""return openinnewtab('{0}')"" >{1}</a>", ToScriptString(WebUtility.HtmlDecode(str)), str)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Private Shared Function ToScriptString(value As String) As String
        Dim sb As New Text.StringBuilder(value.Length)
        For Each c As Char In value
            If Char.IsLetterOrDigit(c) OrElse "/:.-_~?=%+,@!*;#$".IndexOf(c) > -1 Then
                sb.Append(c)
            Else
                sb.AppendFormat("\u{0:x4}", AscW(c))
            End If
        Next
        Return sb.ToString()
    End Function
    Public Shared Function ConvertUrl(msg As String) As String
        Dim pattern As String = "<a\b[^>]*href=['|""](?<href>(.*?))['|""]>(?<url>(.*?))</a>"
        Dim newRx As New Regex(pattern, RegexOptions.IgnoreCase)
        Try
            ' Only the href and the inner text are kept. Any other attributes of the anchor are
            ' dropped. On an exception, msg keeps its original value.
            msg = newRx.Replace(msg, Function(m As Match) String.Format("<a style='cursor: pointer;' onclick='openinnewtab(""{0}"")'>{1}</a>", ToScriptString(WebUtility.HtmlDecode(m.Groups("href").Value)), m.Groups("url").Value))
        Catch ex As Exception

        End Try
        Return msg
    End Function
End Class
