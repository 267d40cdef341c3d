' Partial form code for the ticket detail view that drives an embedded WebBrowser page by calling
' its script functions through InvokeScript and reacting to context-menu clicks. Messages are
' edited, deleted, copied and pasted through the page's selection and the clipboard, while
' deletes, typing notices and reply-improvement requests also go to the server or the Obo plugin.
' Server responses for canned replies, recent tickets and merge candidates are turned into HTML
' fragments or argument arrays and pushed into the page. Shared state such as _activeElement,
' _typingInterval, _isStartOboReply and _cannedResponse ties the handlers to the rest of the
' class.
Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports OM.Packet.protocol

Partial Public Class TicketDetail
    Inherits Details

#Region " Declaration "

    'For context menu

#End Region

#Region "Function"

    ''' <summary>
    ''' Returns the named group from the first case-insensitive match only, for example pattern
    ''' "id=(?&lt;id&gt;\d+)" on "ID=42" gives "42". With no match it returns an empty string, and a
    ''' group name absent from the pattern also yields an empty Value. When construction or matching
    ''' throws, the exception is logged and the function ends without a Return, so it gives Nothing.
    ''' </summary>
    Public Function GetRegexValue(ByVal content As String, ByVal pattern As String, ByVal groupname As String) As String
        Try
            Dim pat As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
            ' Perform the Regular Expression Match.
            Dim m As Match = pat.Match(content)

            ' Loop through the Match objects if successful.
            If m.Success Then
                Return m.Groups(groupname).Value
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Account Controls"

    Private Sub webTicket_PreviewKeyDown(ByVal sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webTicket.PreviewKeyDown
        Try
            If e.Control AndAlso e.Alt = False Then
                Select Case e.KeyCode
                    Case Keys.I
                        webTicket.Document.ExecCommand("Italic", False, Nothing)
                    Case Keys.U
                        webTicket.Document.ExecCommand("Underline", False, Nothing)
                End Select
            Else
                Select Case (e.KeyCode)
                    Case (Keys.Z)
                    Case (Keys.Y)
                    Case (Keys.X)
                    Case (Keys.A)
                    Case (Keys.C)
                    Case (Keys.B)
                End Select
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuEditMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditMessage.Click
        Try
            ' _activeElement is the message element the context menu was opened on; EditMessage
            ' resolves its attributes itself.
            EditMessage(_activeElement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDeleteMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteMessage.Click
        Try
            ' A No answer stops here, before any attributes are read or anything is sent.
            If MessageBox.Show(ChangeLanguageForText("Are you sure to remove this message ?"), "OutputDesk", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then Return

            ' The overload without an element is used here, unlike EditMessage; a Nothing result
            ' means no message could be resolved, so nothing is deleted.
            Dim mAttr As MessageAttributes = GetMessageAtributes()

            If (mAttr Is Nothing) Then Return
            DeleteMessage(mAttr)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any string starting with "http" (so also https) is downloaded straight to outputPath.
    ''' Anything else is taken as base64, and only the PNG data-URL header is removed; any other
    ''' header stays in the text and reaches FromBase64String, whose exception is logged.
    ''' </summary>
    Public Sub SaveBase64OrUrlImage(ByVal inputString As String, ByVal outputPath As String)
        Try
            If inputString.StartsWith("http") Then
                ' Assuming inputString is a URL to an image file
                Using webClient As New System.Net.WebClient()
                    webClient.DownloadFile(inputString, outputPath)
                End Using
            Else
                If inputString.StartsWith("data:image/png;base64,") Then
                    ' Remove the "data:image/png;base64," prefix
                    inputString = inputString.Substring("data:image/png;base64,".Length)
                End If

                Dim bytes As Byte() = Convert.FromBase64String(inputString)

                ' Image.FromStream needs its stream kept open while the image is used, so the
                ' image is disposed inside the stream's Using block. The decoded image is saved as
                ' PNG whatever format it was in.
                Using ms As New System.IO.MemoryStream(bytes)
                    Using img As Image = Image.FromStream(ms)
                        ' Save the image to a file
                        img.Save(outputPath, System.Drawing.Imaging.ImageFormat.Png)
                    End Using
                End Using
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same decoding path as the base64 branch of SaveBase64OrUrlImage, without URL support.
    ''' </summary>
    Public Sub SaveBase64Image(ByVal base64String As String, ByVal outputPath As String)
        Try
            If base64String.StartsWith("data:image/png;base64,") Then
                ' Remove the "data:image/png;base64," prefix
                base64String = base64String.Substring("data:image/png;base64,".Length)
            End If

            Dim bytes As Byte() = Convert.FromBase64String(base64String)

            Using ms As New System.IO.MemoryStream(bytes)
                Using img As Image = Image.FromStream(ms)
                    ' Save the image to a file
                    img.Save(outputPath, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDownloadFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDownloadFile.Click
        Try
            ' The menu's Tag carries the image source, either a URL or base64 data; with no Tag
            ' the click does nothing.
            If String.IsNullOrEmpty(mnuDownloadFile.Tag) Then Return
            ' The file lands in the Downloads folder of the user profile with a name from
            ' ModCommon.GetUniqueID, for example SS_<id>.png, so repeated downloads do not
            ' overwrite each other.
            Dim filePath As String = IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads"), String.Format("SS_{0}.png", ModCommon.GetUniqueID))
            SaveBase64OrUrlImage(mnuDownloadFile.Tag, filePath)
            Dim psi As New System.Diagnostics.ProcessStartInfo(filePath)
            ' UseShellExecute opens the saved PNG with the system's default viewer, not as an
            ' executable.
            psi.UseShellExecute = True
            System.Diagnostics.Process.Start(psi)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Private Functions "

    Private Sub EditMessage(ByVal ele As HtmlElement)
        Try
            Dim mAttr As MessageAttributes = GetMessageAtributes(ele)

            ' Messages flagged as not editable are left alone, so nothing is deleted for them.
            If (mAttr Is Nothing) OrElse mAttr.CanEdit = False Then Return

            ' Editing works as delete-then-retype: the original is removed on the server and in
            ' the page, then its HTML is placed in the reply box so that sending again replaces
            ' it.
            DeleteMessage(mAttr)

            ' The reply box is cleared first so assignmessage does not mix the old message with a
            ' draft.
            webTicket.Document.InvokeScript("clearmsgbox")

            webTicket.Document.InvokeScript("assignmessage", New String() {mAttr.HtmlMessage})
            webTicket.Document.InvokeScript("focusreplybox")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DeleteMessage(ByVal mAttr As MessageAttributes)
        Try
            ' The server delete is sent before the page removes the message; if the send throws,
            ' the page keeps showing it.
            DeskActions.SendDeleteMessage(mAttr.MessageID)

            webTicket.Document.InvokeScript("deletemessage", New String() {mAttr.MessageID})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuImproveReply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuImproveReply.Click
        Try
            ' The processing status is switched on at the start and must be switched off again on
            ' every early exit, as done just below.
            ToggleTicketProcessingStatus(True)

            Dim improveReplyText As String = GetSelectedContentInReplyBox()

            ' The menu text decides the mode: in "Improve Reply" mode an empty selection falls
            ' back to the whole reply box. In the other mode only selected text is used.
            If String.IsNullOrEmpty(improveReplyText) AndAlso mnuImproveReply.Text = ChangeLanguageForText("Improve Reply") Then improveReplyText = GetContentInReplyBox()
            If String.IsNullOrEmpty(improveReplyText) Then
                ToggleTicketProcessingStatus(False)
                Return
            End If

            Dim jsonData As New Packet.protocol.client.Message()
            jsonData.SetAttribute("chatkey", key)

            'In case it is my reply
            If mnuImproveReply.Text = ChangeLanguageForText("Improve Reply") Then
                ' Own-reply text goes as alternatereply; the other mode sends the selection as
                ' suggestreply for the plugin to answer.
                jsonData.SetAttribute("alternatereply", improveReplyText)
            Else
                jsonData.SetAttribute("suggestreply", improveReplyText)
            End If

            jsonData.SetAttribute("plugin_id", DeskModule.PLUGIN_ID)

            ' The flag is set before sending, so a response from the Obo plugin can be matched to
            ' a request in progress; StopImproveReply clears it.
            _isStartOboReply = True
            DeskModule.PLUGIN_HOST.SendMessageToMyPlugin("Obo", jsonData)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the Obo flag and processing status first, then tells the plugin to stop with
    ''' oboreplystop=1 for this chat key.
    ''' </summary>
    Public Sub StopImproveReply()
        Try
            _isStartOboReply = False

            ToggleTicketProcessingStatus(False)

            Dim jsonData As New Packet.protocol.client.Message()
            jsonData.SetAttribute("chatkey", key)
            jsonData.SetAttribute("oboreplystop", "1")
            jsonData.SetAttribute("plugin_id", DeskModule.PLUGIN_ID)

            DeskModule.PLUGIN_HOST.SendMessageToMyPlugin("Obo", jsonData)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyMessage_Click(sender As Object, e As EventArgs) Handles mnuCopyMessage.Click
        CopyMessage()
    End Sub

    Private Sub CopyMessage()
        Try
            ' The text range of the current page selection decides what gets copied.
            Dim range As mshtml.IHTMLTxtRange = CType(webTicket.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange

            ' With no selected text, the whole text of the active message is copied and that
            ' element is then selected, so the user sees what went to the clipboard.
            If range.text Is Nothing Then
                If _activeElement Is Nothing Then Return

                Dim msg As String = GetMessageFromElement(_activeElement).Trim

                If String.IsNullOrEmpty(msg) = False Then
                    Clipboard.Clear()
                    Clipboard.SetText(msg, TextDataFormat.UnicodeText)

                    SelectElemntText(_activeElement.DomElement)
                End If
            Else
                'Try to copy select text
                Dim selectedMsg As String = range.text.Trim.Replace(vbCrLf & vbCrLf, vbCrLf)

                If String.IsNullOrEmpty(selectedMsg) = False Then
                    ' Clipboard is cleared before SetText so no other clipboard formats from an
                    ' earlier copy remain alongside the new text.
                    Clipboard.Clear()
                    Clipboard.SetText(selectedMsg, TextDataFormat.UnicodeText)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the page selection onto the element's full text; any failure is swallowed without
    ''' logging.
    ''' </summary>
    Private Sub SelectElemntText(element As mshtml.IHTMLElement)
        Try
            Dim strRange As mshtml.IHTMLTxtRange = CType(webTicket.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange
            strRange.moveToElementText(element)
            strRange.select()
        Catch ex As Exception

        End Try
    End Sub

    Private Function RemoveHTMLTag(ByVal html As String) As String
        ' Only the exact forms <br> and <BR> become line breaks and &nbsp; becomes a space; every
        ' other tag, including <br/>, is then removed by the lazy pattern. For example
        ' "a<br><b>x</b>" becomes "a" CRLF "x".
        html = html.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
        Return Regex.Replace(html, "<.*?>", "")
    End Function

    Private Sub PasteMessage()
        Try
            ' Availability is checked with the Text format, but the text is read as UnicodeText;
            ' an empty read stops the paste.
            If ContainsClipboardText() Then
                Dim txt As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If (String.IsNullOrEmpty(txt)) Then Return

                ' Copied with bold, link, etc format (a web page): the plain text is what the page
                ' showed, and pasteHtmlAtCaret sets it as text (innerText), so it is pasted as it is.
                If Not Clipboard.ContainsText(TextDataFormat.Html) Then
                    ' Only plain-text clipboard content, with no HTML format present, goes through
                    ' these two StringHelper replacements before the page inserts it at the caret.
                    txt = StringHelper.ReplaceAmpLT(txt)
                    txt = StringHelper.ReplaceAmpGT(txt)
                End If

                webTicket.Document.InvokeScript("pasteHtmlAtCaret", New String() {txt})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function ContainsClipboardText() As Boolean
        Return Clipboard.ContainsText(TextDataFormat.Text)
    End Function

#End Region

#Region " Send Functions "


    Private Sub SendTypingMessage()
        Try
            ' Nothing is sent while the page reports the notes tab as selected.
            If Func.CBoolean(webTicket.Document.InvokeScript("isnotestab").ToString()) Then Return

            ' A value of -1 is treated like 0, so the first call after a reset always sends.
            If _typingInterval = -1 Then _typingInterval = 0

            ' A typing notice goes out only when the counter is 0 or above 4; it is then set to 1,
            ' so calls while it stays between 1 and 4 send nothing.
            If _typingInterval = 0 OrElse _typingInterval > 4 Then
                _typingInterval = 1

                ' The notice carries the ticket, assignee, department, visitor and followers, so
                ' the server can route it to each of them.
                DeskActions.SendTypingMessage(_ticketID, _assignee, _departmentID, _visitorID, _followers)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the typing line shown in the page. A visitor with text gets Name typing..."text",
    ''' which replaces whatever was shown.
    ''' </summary>
    Private Sub ShowTypingMessage(ByVal displayName As String, ByVal isVisitor As Boolean, ByVal msg As String)
        Try
            Dim currMsg As String = Func.CString(webTicket.Document.InvokeScript("gettypingmessage"))

            If String.IsNullOrEmpty(currMsg) Then currMsg = String.Empty

            If isVisitor AndAlso String.IsNullOrEmpty(msg) = False Then
                currMsg = String.Format("{0} " & ChangeLanguageForText("typing...") & """{1}""", displayName, msg)
            Else
                ' Agent names are recovered by stripping the translated suffixes, so "Ann is
                ' typing message" becomes "Ann" before new names are added.
                currMsg = currMsg.Replace(" " & ChangeLanguageForText("is typing message"), "").Replace(" " & ChangeLanguageForText("are typing message"), "")
                ' Both strings are wrapped in ", " so only whole names match: with "Ann, Bob"
                ' shown, "Bob" returns early and leaves the page untouched, while "Bo" does not
                ' match.
                If String.Format(", {0}, ", currMsg).Contains(String.Format(", {0}, ", displayName)) = False Then
                    If String.IsNullOrEmpty(currMsg) = False AndAlso currMsg.Split(New Char() {","c}).Count > 0 Then
                        ' When some names are already shown, the new name is appended and the
                        ' plural suffix used, for example "Ann" plus "Bob" gives "Ann, Bob are
                        ' typing message".
                        currMsg = String.Format("{0}, {1} " & ChangeLanguageForText("are typing message"), currMsg, displayName)
                    Else
                        currMsg = String.Format("{0} " & ChangeLanguageForText("is typing message"), displayName)
                    End If
                Else
                    Return
                End If
            End If

            ' The second argument is the visitor flag converted with Func.CBit, so the page can
            ' tell visitor text from agent names.
            webTicket.Document.InvokeScript("showtypingmessage", New String() {currMsg, Func.CBit(isVisitor)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' Returns what the page's getselectedtab script gives back; after a logged exception the
    ''' function ends with Nothing.
    ''' </summary>
    Private Function GetSelectedTab() As String
        Try
            Return webTicket.Document.InvokeScript("getselectedtab")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function OpenAttachment()
        Try
            ' Several files can be picked at once; cancelling the dialog adds nothing.
            Dim ofd As New OpenFileDialog()
            ofd.Multiselect = True


            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The close icon is embedded once and shared by every list item built below.
                Dim removeImgSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png", True)
                Dim builder As New Text.StringBuilder()

                For Each Filename As String In ofd.FileNames
                    ' Each file becomes one list item holding the HTML-encoded full path in fpath,
                    ' the encoded file name, and an icon whose click calls removeattachment in the
                    ' page.
                    builder.AppendFormat("<li fpath='{0}'>{1} <img src=""{2}"" onclick='javascript: removeattachment(this)' /></li>", System.Net.WebUtility.HtmlEncode(Filename), System.Net.WebUtility.HtmlEncode(IO.Path.GetFileName(Filename)), removeImgSrc)
                Next

                ' All chosen files are added to the page in a single addattachment call.
                webTicket.Document.InvokeScript("addattachment", New String() {builder.ToString})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Canned Response "

    Private Sub LoadCannedResponseDetail(ByVal response As Object)
        Try
            Dim cannedResponse As CannedResponse = DeskActions.ParseCannedResponseDetail(response)

            If (cannedResponse Is Nothing) Then Return

            ' The parsed response is kept in _cannedResponse before the message is built; a parse
            ' result of Nothing leaves the earlier value in place.
            _cannedResponse = cannedResponse

            Dim responseMsg As String = DeskActions.FormCannedResponseMessage(cannedResponse)

            ' togglereplyload gets 0 before the built message is placed in the reply box.
            webTicket.Document.InvokeScript("togglereplyload", New String() {0})
            webTicket.Document.InvokeScript("assignmessage", New String() {responseMsg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Shortcut setting"

    Private Sub InitShortcutCmd()
        Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Datas from server"

    Private Sub SetVisitorHeader(ByVal tDetail As ServerTicketDetail)
        Try
            ' The header gets the sender's name and email and the ticket count, in that order.
            webTicket.Document.InvokeScript("updateticketinfoheader", New String() {tDetail.From.Name, tDetail.From.Email, tDetail.TicketCount})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ParseContactsRecentTickets(ByVal response As Object)
        Try
            ' The list sits two levels deep, under data inside data; when it is missing no rows
            ' are added.
            Dim recentData = GetVals(GetVals(response, "data"), "data")
            If recentData IsNot Nothing Then
                Dim mailImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.mail_11_b, "mail_11b.png", False)
                Dim chatImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.chatt_b, "chatb.png", False)
                Dim defaultImgPath As String
                Dim dImgPath As String
                Dim iconSrc As String
                Dim iconType As String


                ' The theme chooses the plain mail and chat icons, while the blue type icons are
                ' the same for both themes.
                If IS_DARK_THEME = False Then
                    defaultImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.mail_11, "mail_11.png", False)
                    dImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat, "chat.png", False)
                Else
                    defaultImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.mail2, "mail_12.png", False)
                    dImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat2, "chat2.png", False)
                End If
                For Each item In recentData
                    ' Items whose src is "C" get chat icons; every other value, including an empty
                    ' one, gets mail icons.
                    If GetVal(item, "src") = "C" Then
                        iconSrc = dImgPath
                        iconType = chatImgPath
                    Else
                        iconSrc = defaultImgPath
                        iconType = mailImgPath
                    End If

                    Dim postedon As String = GetVal(item, "postedon")

                    ' A non-empty posted time is converted to local time and then to a relative
                    ' difference; an empty one is passed on empty.
                    If String.IsNullOrEmpty(postedon) = False Then postedon = DeskActions.GetDiffTime(HtmlHelper.ToLocalTime(postedon))


                    ' Page arguments are id, ticket code, subject, source icon, type icon and
                    ' posted time, in that order.
                    webTicket.Document.InvokeScript("addrecenthtml", New String() {GetVal(item, "_id"),
                                                                                   GetVal(item, "ticket_code"),
                                                                                   GetVal(item, "subject"),
                                                                                   iconSrc, iconType, postedon})
                Next
            End If
            ' The page counter is advanced after each response, even when it held no data.
            webTicket.Document.InvokeScript("increaserecentticketpagecount")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a dropdown with a settings icon that switches to its blue image on hover; its popover
    ''' holds one item that opens the merge-ticket popup. The four images are embedded before the
    ''' Try, so a failure there is not caught by it.
    ''' </summary>
    Private Function GetMergeIcon(ByVal tDetail As ServerTicketDetail) As String
        Dim builder As New Text.StringBuilder
        Dim mergeImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.merge, "merge.png", True)
        Dim mergeBlueImgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.merge_blue, "mergeblue.png", True)
        Dim tSettingPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ticket_setting1, "ticket_setting1.png", True)
        Dim tSettingBluePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ticket_setting1_blue, "ticket_setting1blue.png", True)

        Try
            With builder
                builder.Append("<div class='dropdown pull-left'>")
                ' Placeholder {1} is the hover image and {0} both the normal and mouse-out image,
                ' so leaving restores the original icon.
                .AppendFormat("<div class='dropdown-toggle moresettings'><img draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,""{1}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' src=""{0}"" onclick='javascript:showackusers(""moresettings"", 0);'></div>", tSettingPath, tSettingBluePath)
                builder.Append("<div class='popover-container right'>")
                builder.Append("<div class='popover left' id='au_moresettings' style='display: none;'>")
                builder.Append("<div class='popover-content'>")
                builder.Append("<ul class='popover-list'>")
                .AppendFormat("<li class='popover-item'><img draggable='false'  class='ticket_setting' src=""{0}"" onmouseover='javascript:mouseoveroutdotimage(this,""{1}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' onclick='javascript:showmergeticketpopup()' title='" & ChangeLanguageForText("Merge Ticket") & "' /></li>", mergeImgPath, mergeBlueImgPath)
                builder.Append("</ul>")
                builder.Append("</div>")
                builder.Append("</div>")
                builder.Append("</div>")
                builder.Append("</div>")
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
        Return builder.ToString()
    End Function

    Private Sub AppendMergeTickets(ByVal response As Object)
        Try
            Dim mergeDetail As MergeTickets = DeskActions.ParseMergeTickets(response)

            If (mergeDetail Is Nothing) Then Return
            Dim liTag As String

            ' The load-more image is hidden with 0 before the new rows are appended.
            webTicket.Document.InvokeScript("showloadmoreimg", New String() {0})

            For Each mticketDetail As MergeTicketDetails In mergeDetail.MTicketDetails
                liTag = GetMergeTicketLi(mticketDetail)
                ' Each candidate is added to the page in its own addmergeticket call.
                webTicket.Document.InvokeScript("addmergeticket", New String() {liTag})

            Next
            ' After the rows are appended, OtherTicketsCount is passed so the page can check its
            ' count.
            webTicket.Document.InvokeScript("checkmergeticketcount", New String() {OtherTicketsCount})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetMergeTicketLi(ByVal mTicketDetails As MergeTicketDetails)
        Try
            ' The radio value packs id, code and raw status with "||", for example ID 42, code
            ' T100 and status 2 give "42||T100||2"; the visible status is the converted
            ' description instead.
            Dim valData As String = String.Format("{0}||{1}||{2}", mTicketDetails.ID, mTicketDetails.TicketCode, mTicketDetails.Status)
            Dim builder As New Text.StringBuilder()

            With builder
                ' Every value placed in the markup, including the packed radio value, is
                ' HTML-encoded, so ticket text cannot change the page's structure.
                .AppendFormat("<input type ='radio' name='mergecode' value='{3}' /><span class='ticket-subject'>{0} - {1}</span><span class='ticket-status'>({2})</span>", System.Net.WebUtility.HtmlEncode(mTicketDetails.TicketCode), System.Net.WebUtility.HtmlEncode(mTicketDetails.Subject), System.Net.WebUtility.HtmlEncode(HtmlHelper.ConvertTicketTypeToDescription(mTicketDetails.Status)), System.Net.WebUtility.HtmlEncode(valData))
                .AppendFormat("<span class='ticket-email'>{0}</span>", System.Net.WebUtility.HtmlEncode(mTicketDetails.From.Email))
            End With

            ' After a logged exception the function ends with Nothing instead of HTML.
            Return builder.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

End Class
