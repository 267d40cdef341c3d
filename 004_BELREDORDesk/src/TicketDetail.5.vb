Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Packet
Imports BELREDOR.Common.WebBrowserEx
Imports System.Text
Imports BELREDOR.User
Imports Newtonsoft.Json

Partial Public Class TicketDetail
    Inherits BELREDOR.Plugin.Details

#Region " Methods "


#Region "Private Methods"

#Region "Followers Html"
    ''' <summary>
    ''' Builds the static markup for the followers dropdown: a toggle showing the follower count and
    ''' an arrow, and a hidden popover with a search box and an add button. The count span and the
    ''' list start out empty. Entries are pushed in later through script calls such as
    ''' addfollowertolist in AddFollowers. The tDetail argument is not read here. On any exception
    ''' the error is logged and whatever markup was built so far is returned.
    ''' </summary>
    Private Function GetFollowersHTML(ByVal tDetail As ServerTicketDetail) As String
        Dim sbHtml As New StringBuilder
        ' Each icon is embedded as an image source path. The plain and blue variants form hover
        ' pairs that the page's mouseover and mouseout handlers swap between.
        Dim plusimgpath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus, "plus.png", True)
        Dim plusbluepath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_blue, "plus_b.png", True)
        Dim greendownarrow As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.green_down_arrow, "green_down_arrow.png", True)
        Dim greendownarrowblue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.green_down_arrow_blue, "green_down_arrow_blue.png", True)

        Try
            With sbHtml
                .Append("<div class='dropdown followers pull-left'>")
                ' {0} is the resting arrow and {1} the hover arrow. mouseoveroutdotimage swaps the
                ' img src, and the same value {0} is also the initial src.
                .AppendFormat("<div draggable='false' class='dropdown-toggle followers-name' onclick='javascript: showackusers(""followers"", 2);'><span class='followers-count'></span> <img draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,""{1}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' class='followers-down-arrow' src=""{0}"" /></div>", greendownarrow, greendownarrowblue)
                .Append("<div class='popover-container left'>")
                .Append("<div class='popover left' id='au_followers' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                .Append("<li class='popover-item no-hover'>")
                .Append("<div id='search-container'>")
                ' The add icon is an <i> element, so it uses mouseoveroutbackimage, which swaps a
                ' background image rather than a src. {2} is the localized tooltip text.
                .AppendFormat("<i class='search-add' title='{2}'  onmouseover='javascript:mouseoveroutbackimage(this,""{1}"");' onmouseout='javascript:mouseoveroutbackimage(this,""{0}"");' onclick='javascript: addfollower();'></i>", plusimgpath, plusbluepath, ChangeLanguageForText("Add"))
                .Append("<input class='search-input' id='fsearch' type='text' placeholder='" + ChangeLanguageForText("Add CC/Followers") + "' onkeyup='javascript: searchfollowers(this, event);' onkeypress='javascript: selectfollower(this, event);' />")
                ' A disabled companion input with id fsuggestion sits beside the search field (id
                ' fsearch). The key handlers searchfollowers and selectfollower work against these
                ' ids.
                .Append("<input class='search-suggestion' disabled='disabled' id='fsuggestion' type='text' />")
                .Append("</div>")
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sbHtml.ToString()
    End Function

#End Region

#Region "Tags Html"
    ''' <summary>
    ''' Builds the tag bar: an add icon, a tag input that starts hidden and is shown by
    ''' showtaginput, and two empty lists. The lists are filled later by AddTags (class 'tags') and
    ''' AddContactTags (class 'contact-tags') through script calls. On failure the error is logged
    ''' and the partial markup is returned.
    ''' </summary>
    Private Function GetTagsHTML(ByVal tDetail As ServerTicketDetail) As String
        Dim sbHtml As New StringBuilder
        Dim plusimgpath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc_w, "closegc_w.png", True)
        Dim plusownimgpath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_11, "add_11.png", True)
        Dim plusownbluepath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_11_blue, "add_11_b.png", True)

        Try
            With sbHtml
                .Append("<div class='custom-tags pull-left'>")
                .Append("<ul class='add-tags pull-left'>")
                ' {0} is the resting icon and {1} the hover icon. The handler swaps the img src on
                ' hover, and clicking the icon reveals the tag input.
                .AppendFormat("<li><img draggable='false' class='add-tag-img' src=""{0}"" onmouseover='javascript:mouseoveroutdotimage(this,""{1}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' onclick='javascript: showtaginput(this);' /></li>", plusownimgpath, plusownbluepath)
                ' Pressing a key in the input is handled by addtag. Leaving the field calls
                ' hidetaginput, so the input is only visible while the user is entering a tag.
                .AppendFormat("<li><input class='add-tag-input' id='addtag' type='text' placeholder='{0}' onkeypress='javascript: addtag(this, event);' onblur='javascript: hidetaginput(this);'></li>", ChangeLanguageForText("Add Tag"))
                .Append("</ul>")
                .Append("<ul class='tags pull-left'>")
                .Append("</ul>")
                .Append("<ul class='contact-tags pull-left'>")
                .Append("</ul>")
                .Append("</div>")

            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sbHtml.ToString()
    End Function

#End Region

    ''' <summary>
    ''' Pushes each known operator's user name and email into the page through the addOperator
    ''' script function. The page in webTicket must already be loaded and define that function
    ''' before this runs.
    ''' </summary>
    Private Sub AddOperatorsToCollection()
        Try
            For Each de As DeskOperator In OperatorCollections.GetOperators()
                webTicket.Document.InvokeScript("addOperator", New String() {de.UserName, de.Email})
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload that forwards the ticket's CC list to the list overload. Its own Try
    ''' covers the case where tDetail itself fails to dereference.
    ''' </summary>
    Private Sub AddFollowers(ByVal tDetail As ServerTicketDetail)
        Try
            AddFollowers(tDetail.CC)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds each CC recipient to the page's follower list. If no recipient is usable, only the
    ''' page's follower count is refreshed. The refresh happens when the list is Nothing, when it is
    ''' empty, and when every entry has a blank address.
    ''' </summary>
    Private Sub AddFollowers(ByVal ccUsers As List(Of TicketEmail))
        Try
            If ccUsers Is Nothing OrElse ccUsers.Count = 0 Then
                webTicket.Document.InvokeScript("updatefollowerscount")
                Exit Sub
            Else
                Dim isFollowersAvailable As Boolean
                For Each email As TicketEmail In ccUsers
                    ' Entries with an empty address are skipped entirely. A name alone never
                    ' produces a follower.
                    If Not String.IsNullOrEmpty(email.Address) Then
                        isFollowersAvailable = True
                        If String.IsNullOrEmpty(email.Name) Then
                            ' Falls back to the address as the display name. This writes into the
                            ' TicketEmail object itself, so the caller's list sees the changed
                            ' Name afterwards.
                            email.Name = email.Address
                        End If
                        webTicket.Document.InvokeScript("addfollowertolist", New String() {email.Name, email.Address})
                    End If
                Next

                ' Reached only when the list had entries but none had an address. When at least
                ' one follower was added, this method does not call updatefollowerscount.
                If isFollowersAvailable = False Then
                    webTicket.Document.InvokeScript("updatefollowerscount")
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each ticket tag to the page, one addtaghtml call per tag and in list order. A Nothing
    ''' or empty list is a no-op.
    ''' </summary>
    Private Sub AddTags(ByVal tags As List(Of String))
        Try
            If tags Is Nothing OrElse tags.Count = 0 Then Exit Sub
            For Each tag As String In tags
                webTicket.Document.InvokeScript("addtaghtml", New String() {tag})
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as AddTags, but for contact tags. Each tag goes through addcontacttaghtml, into
    ''' the 'contact-tags' list built by GetTagsHTML.
    ''' </summary>
    Private Sub AddContactTags(ByVal tags As List(Of String))
        Try
            If tags Is Nothing OrElse tags.Count = 0 Then Exit Sub
            For Each tag As String In tags
                webTicket.Document.InvokeScript("addcontacttaghtml", New String() {tag.ToString})
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Public Methods"


    ''' <summary>
    ''' Concatenates the rendered HTML of every reply in list order. The order matters because
    ''' GetMessage carries state from one reply to the next: header grouping via prevchattime and
    ''' prevusername, and the duplicate check via _prevreplyid. GetMessage is called without an
    ''' assignee, so "N" notices get no assignment sentence. If replys is Nothing, the loop throws,
    ''' the error is logged and an empty string is returned.
    ''' </summary>
    Private Function GetTicketChatMessages(ByVal replys As List(Of TicketReply)) As String
        Dim sbHtml As New StringBuilder
        Try

            With sbHtml
                For Each reply As TicketReply In replys
                    .Append(GetMessage(reply))
                Next

            End With

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sbHtml.ToString()
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Injects the theme CSS into the loaded document as a new style sheet. Passing
    ''' styleSheets.length as the index places it after every existing sheet. Under the CSS cascade,
    ''' its rules therefore win over earlier rules of equal specificity.
    ''' </summary>
    Private Sub AppendStyleSheet()
        Try

            Dim doc As mshtml.IHTMLDocument2 = webTicket.Document.DomDocument
            ' css is typed Object, so the cssText assignment below is resolved late-bound against
            ' the COM style sheet.
            Dim css As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), mshtml.IHTMLStyleSheet2)
            css.cssText = HtmlHelper.GetThemeCSS()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Turns a string into a JavaScript string literal that can sit inside a single-quoted HTML
    ''' attribute. JsonConvert.ToString adds the double quotes and JSON escapes, and HtmlEncode then
    ''' escapes quotes and ampersands. The browser decodes the entities before running the script.
    ''' For example, a'b becomes "a'b", which becomes &amp;quot;a&amp;#39;b&amp;quot;.
    ''' </summary>
    Private Function ToScriptArgument(ByVal value As String) As String
        Return System.Net.WebUtility.HtmlEncode(JsonConvert.ToString(value))
    End Function
    ''' <summary>
    ''' Renders a screen-share notice on its own. "SNOTT" is a stop notice and "SNOTS" a start
    ''' notice; any other type yields only the clearing div. Both notice types reset the
    ''' header-grouping state, so the next regular message always gets its name and time header.
    ''' </summary>
    Private Function GetScreenShare(reply As TicketReply) As String
        Dim sbHtml As New StringBuilder
        Try

            Dim imgpath As String = String.Empty
            Dim text As String = reply.Content
            Dim chatName As String = ""

            prevchattime = ""
            prevusername = ""


            With sbHtml
                Select Case reply.Type
                    Case "SNOTT"
                        ' Asks the page whether it already shows a stop notice for this id. Only
                        ' when the script answers "F" is the live share element removed and an
                        ' "ended" notice emitted. This keeps the notice from being duplicated.
                        Dim scriptExecute = webTicket.Document.InvokeScript("existsscreensharestop", New String() {reply.Id}).ToString()
                        If scriptExecute = "F" Then
                            webTicket.Document.InvokeScript("removescreenshare", New String() {reply.Id})
                            .AppendFormat("<div  id='s_{0}' class='msg_screen_main'><div class='screen_box'><span style='vertical-align: baseline;' > Screen Shared Session Ended </span></div></div>", reply.Id)
                        End If
                    Case "SNOTS"
                        ' Capitalizes only the first character of the sender's name, so "xyz"
                        ' becomes "Xyz". The name is HTML-encoded when inserted, and the content
                        ' goes through ToScriptArgument for the onclick call.
                        chatName = Char.ToUpper(Mid(reply.From.Name, 1, 1)) & Mid(reply.From.Name, 2)
                        .AppendFormat("<div id='n_{2}' class='msg_screen_main'><div class='screen_box'><span style='vertical-align: baseline;' >{0} shared their Screen <button class='orange_button' onclick='javascript: window.external.OpenScreenShareInNewTab({1})'>View</button> </span></div></div>", System.Net.WebUtility.HtmlEncode(chatName), ToScriptArgument(reply.Content), reply.Id)
                End Select


                ' Appended for every type, including unmatched ones, so each call contributes at
                ' least this clearing div.
                .Append("<div class='clear'></div>")
            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try


        Return sbHtml.ToString()
    End Function
    ''' <summary>
    ''' Produces the HTML for one reply and updates shared state along the way. It collects unread
    ''' ids in _unreadMessageIds and HTML bodies in _htmlReplies. It also updates prevchattime,
    ''' prevusername and _prevreplyid, which affect how the following replies render. "SN" types
    ''' become screen-share notices, "N" types become centered status notices, and every other type
    ''' becomes a chat or email bubble. On exception the error is logged and the markup built so far
    ''' is returned.
    ''' </summary>
    Private Function GetMessage(ByVal reply As TicketReply, Optional ByVal assigneeID As String = "") As String
        Dim sbHtml As New StringBuilder
        Try

            Dim divPosition As String = String.Empty
            Dim divOrigin As String = "other-message"
            Dim statusLabel As String = String.Empty
            Dim edittmsg As String = String.Empty
            Dim imgpath As String = String.Empty
            Dim from As String = String.Empty
            Dim IsOpMessage As Boolean
            ' Messages from an operator are right-aligned, styled as my-message, and marked
            ' editable through a cedit attribute when the reply allows it.
            If Not reply.From Is Nothing AndAlso reply.From.IsOP Then
                IsOpMessage = True
                divPosition = "align-right"
                divOrigin = "my-message"
                If reply.CanEdit Then edittmsg = " cedit=1"
            Else
                ' Any non-operator message, including one with no sender, is recorded as unread
                ' when the current user's id is absent from its Seen list. Operator messages are
                ' never recorded.
                If Not CheckAmSeenMessage(reply.Seen) Then _unreadMessageIds.Add(reply.Id)
            End If
            If reply.IsInternalNote Then divOrigin += " internal-notes"
            With sbHtml
                Select Case reply.Type
                    Case "SN"
                        ' A screen-share notice breaks header grouping, so the next bubble starts
                        ' with a fresh name and time header.
                        prevchattime = ""
                        prevusername = ""
                        If Not reply.IsSessionEnd Then
                            Dim chatName As String = Char.ToUpper(Mid(reply.From.Name, 1, 1)) & Mid(reply.From.Name, 2)
                            .AppendFormat("<div id='n_{2}' class='msg_screen_main'><div class='screen_box'><span style='vertical-align: baseline;' >{0} shared their Screen <button class='orange_button' onclick='javascript: window.external.OpenScreenShareInNewTab({1})'>View</button> </span></div></div>", System.Net.WebUtility.HtmlEncode(chatName), ToScriptArgument(reply.Content), reply.Id)
                        Else
                            .AppendFormat("<div class='msg_screen_main'><div class='screen_box'><span style='vertical-align: baseline;' > Screen Shared Session Ended </span></div><div class='message-data-time alert_time'>{1}</div></div>", reply.Content, HtmlHelper.GetDateString(reply.PostedOn))
                        End If
                    Case "N"
                        ' The original notice text is set aside here. Content is then rebuilt as
                        ' an assignment sentence, and the original text is appended after it
                        ' further down.
                        Dim replyContent As String = reply.Content
                        reply.Content = ""
                        ' When the sender is also the assignee and is a known operator, both names
                        ' are looked up from that same id. For example, From.Id "7" with
                        ' assigneeID "7" uses operator 7's name twice.
                        If Not reply.From Is Nothing AndAlso reply.From.Id.ToString = assigneeID AndAlso OperatorCollections.GetOperator(assigneeID) IsNot Nothing Then
                            reply.Content = String.Format("This ticket has been assigned to {0}  by operator {1}", OperatorCollections.GetOperator(reply.From.Id.ToString).UserName, OperatorCollections.GetOperator(assigneeID).UserName)
                        Else

                            Dim fromOperator, toOperator As DeskOperator
                            Dim fromName, toName As String

                            If Not reply.From Is Nothing Then
                                fromOperator = OperatorCollections.GetOperator(reply.From.Id.ToString)
                                If Not fromOperator Is Nothing Then
                                    fromName = fromOperator.UserName
                                End If
                            End If
                            toOperator = OperatorCollections.GetOperator(assigneeID)
                            toName = "" : If Not toOperator Is Nothing Then toName = toOperator.UserName


                            ' The branch is chosen from three values. If the assignee is unknown
                            ' but the id is given, the raw id is shown HTML-encoded, for example
                            ' "System has assigned this ticket to 12". If a sender name is known,
                            ' the text reads "<from> has assigned this ticket to <to>". If only
                            ' the assignee name is known, the system is credited. With an empty
                            ' assigneeID, no sentence is produced.
                            If String.IsNullOrEmpty(toName) AndAlso Not String.IsNullOrEmpty(assigneeID) Then
                                reply.Content = String.Format("System has assigned this ticket to {0}", System.Net.WebUtility.HtmlEncode(assigneeID))
                            ElseIf Not String.IsNullOrEmpty(assigneeID) AndAlso Not String.IsNullOrEmpty(fromName) Then
                                reply.Content = String.Format("{0} has assigned this ticket to {1}", fromName, toName)
                            ElseIf Not String.IsNullOrEmpty(toName) AndAlso Not String.IsNullOrEmpty(assigneeID) Then 'if assignee is operator then assigning by system
                                reply.Content = String.Format("System has assigned this ticket to {0}", toName)
                            End If

                        End If

                        ' Rejoins the saved original text. If an assignment sentence exists, the
                        ' result is "<sentence><br><br><original>"; otherwise it is the original
                        ' alone. Content is inserted below as raw HTML, so the <br> tags render as
                        ' breaks.
                        If Not replyContent Is Nothing AndAlso Not String.IsNullOrEmpty(replyContent) Then
                            If Not String.IsNullOrEmpty(reply.Content) Then
                                reply.Content = String.Format("{0}<br><br>{1}", reply.Content, replyContent)
                            Else
                                reply.Content = replyContent
                            End If
                        End If

                        .AppendFormat("<div class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div><div class='message-data-time alert_time'>{1}</div></div>", reply.Content, HtmlHelper.GetDateString(reply.PostedOn))

                    Case Else

                        If Not reply.Source Is Nothing Then
                            Select Case reply.Source
                                ' Replies from source "E" or "W" get an extra email class on both
                                ' the bubble and its header. For non-operator replies, divPosition
                                ' had no prior value and becomes " email".
                                Case "E", "W"
                                    divOrigin = divOrigin + " email"
                                    divPosition = divPosition + " email"
                            End Select
                        End If

                        If Not reply.From Is Nothing Then

                            Dim beforeStatus, afterStatus As String
                            If Not reply.Status Is Nothing Then
                                ' Each status description doubles as its lowercased CSS class. The
                                ' label renders as before ➔ after.
                                beforeStatus = HtmlHelper.ConvertTicketTypeToDescription(reply.Status.Before)
                                afterStatus = HtmlHelper.ConvertTicketTypeToDescription(reply.Status.After)
                                statusLabel = String.Format("<div class='ticket-status'><span class='label {0}'>{1}</span> ➔ <span class='label {2}'>{3}</span></div>", beforeStatus.ToLower, beforeStatus, afterStatus.ToLower, afterStatus)
                            End If
                            .AppendFormat("<div id='n_{1}' class='message-data {0}'>", divPosition, reply.Id)

                            Dim isInnerMessage As Boolean = False
                            ' A reply is folded under the previous header when its formatted time
                            ' and sender name both match the previous reply and it has content.
                            ' Two same-sender messages whose GetDateString values are equal
                            ' therefore show the name and time only once.
                            If prevchattime.Equals(HtmlHelper.GetDateString(reply.PostedOn)) AndAlso prevusername.Equals(reply.From.Name) AndAlso Not String.IsNullOrEmpty(reply.Content) Then
                                isInnerMessage = True
                            End If

                            If Not isInnerMessage Then
                                ' Operator headers put the status label and time before the name;
                                ' customer headers put the name first and the status last.
                                If reply.From.IsOP Then
                                    .AppendFormat("{2}<span class='message-data-time'>{0}</span> &nbsp; <span class='message-data-name'>{1}</span>", HtmlHelper.GetDateString(reply.PostedOn), System.Net.WebUtility.HtmlEncode(reply.From.Name), statusLabel)
                                Else
                                    .AppendFormat("<span class='message-data-name'>{0}</span>&nbsp;<span class='message-data-time'>{1}</span> &nbsp; {2}", System.Net.WebUtility.HtmlEncode(reply.From.Name), HtmlHelper.GetDateString(reply.PostedOn), statusLabel)
                                End If
                            End If

                            ' Remembered for the next call's grouping check. The values are only
                            ' updated when the reply has a sender.
                            prevchattime = HtmlHelper.GetDateString(reply.PostedOn)
                            prevusername = reply.From.Name

                            ' The "To:" line is shown only on the first reply of a ticket that is
                            ' not a chat ticket, and only when a recipient address is known.
                            If Not DCLIENT.CheckChatTicketExists(_ticketID) AndAlso reply.IsFirstReply AndAlso Not String.IsNullOrEmpty(_toEmail) Then
                                If _prevreplyid = reply.Id Then
                                    ' If this same reply id was the last one rendered, the whole
                                    ' reply is suppressed and an empty string is returned. This
                                    ' prevents a repeated first reply from appearing twice.
                                    Return ""
                                Else
                                    .AppendFormat("<span class='to-email'>To: {0}</span>", System.Net.WebUtility.HtmlEncode(_toEmail))
                                End If
                            End If

                            .Append("</div>")
                        End If

                        ' Updated for every bubble-type reply, even one without a sender, so the
                        ' duplicate check above compares against the last bubble rendered.
                        _prevreplyid = reply.Id

                        ' A reply counts as having files when it carries file attributes, or when
                        ' its CMsgID refers to an existing to-do task.
                        Dim hasFiles As Boolean = (Not reply.FileAttributes Is Nothing AndAlso reply.FileAttributes.Count > 0) OrElse (Not String.IsNullOrEmpty(reply.CMsgID) AndAlso ToDoTask.CheckTaskExists(reply.CMsgID))

                        If Not String.IsNullOrEmpty(reply.Content) OrElse hasFiles Then
                            .AppendFormat("<div id='m_{1}' class='message {0}' {2}>", divOrigin, reply.Id, edittmsg)
                            ' A case-sensitive search for "<html" in the raw content decides the
                            ' flag passed to NewLineToBr.
                            Dim IsHTMLTagsAvailable As Boolean = reply.Content IsNot Nothing AndAlso reply.Content.IndexOf("<html") > -1
                            ' Content is processed in a fixed order: the body wrapper is stripped,
                            ' the result is converted by ReplaceToHTML, and then newlines are
                            ' turned into breaks. Nothing content is treated as empty.
                            Dim content As String = StringHelper.NewLineToBr(StringHelper.ReplaceToHTML(StringHelper.StripBodyHtml(If(reply.Content, String.Empty))), IsHTMLTagsAvailable)
                            ' If processing leaves no text and there are no files, the function
                            ' exits early. The implicit String return value, Nothing, is returned
                            ' instead of the markup built so far.
                            If String.IsNullOrEmpty(content) AndAlso Not hasFiles Then Exit Function
                            content = StringHelper.ReplaceToPRE(content, reply.IsHtml)
                            ' Inbound email from a customer has its attachment paths converted.
                            ' All other replies have URLs turned into links instead.
                            If reply.Source = "E" AndAlso Not IsOpMessage Then
                                content = StringHelper.ConvertAttachmentPath(content)
                            Else
                                content = StringHelper.ConvertUrlsToLinks(content)
                            End If

                            ' The full HTML body is kept in _htmlReplies by id. A dots control
                            ' from GetViewHtmlDots is placed before the text.
                            If Not String.IsNullOrEmpty(reply.HtmlContent) Then
                                _htmlReplies.Add(New TicketHtmlReply With {.Id = reply.Id, .HtmlContent = reply.HtmlContent})
                                .Append(GetViewHtmlDots(reply.Id, reply.HtmlContent))
                            End If

                            .Append(content)

                            If Not String.IsNullOrEmpty(reply.StripMessage) Then
                                ' The stripped part of the message gets newline-to-break
                                ' conversion with the HTML flag off, and is then wrapped by
                                ' ReplaceToPRE, also non-HTML.
                                .Append(StringHelper.ReplaceToPRE(StringHelper.NewLineToBr(reply.StripMessage, False), False))
                            End If


                            If hasFiles Then
                                ' A line break separates the text from the attachment list only
                                ' when there is text above it.
                                If Not String.IsNullOrEmpty(reply.Content) Then
                                    .Append("<br/>")
                                End If
                                .Append(GetAttachmentHtml(reply))
                            End If

                            Select Case reply.Source
                                Case "C", "L"
                                    ' In chat sources "C" and "L", an operator's own "M" message
                                    ' shows a seen tick when anyone has read it, with the tooltip
                                    ' giving the message's posted time. If no one has read it, an
                                    ' unseen icon is shown with the sender's email. All other chat
                                    ' replies show the eye-and-count indicator.
                                    If IsOpMessage AndAlso reply.Type = "M" Then
                                        If Not reply.Seen Is Nothing AndAlso reply.Seen.Count > 0 Then
                                            .Append(GetOperatorSeenHMTL(HtmlHelper.GetDateString(reply.PostedOn)))
                                        Else
                                            .Append(GetUnSeenHMTL(reply.Id, reply.From.Email))
                                        End If
                                    Else
                                        If Not reply.Seen Is Nothing AndAlso reply.Seen.Count > 0 Then
                                            .Append(GetSeenHMTL(reply.Seen))
                                        End If
                                    End If
                                Case "E"
                                    ' For source "E", operator emails get the sent-email block
                                    ' from GetSentEmailHMTL, and customer emails get the seen
                                    ' indicator.
                                    If IsOpMessage Then
                                        If Not reply.From Is Nothing Then
                                            .Append(GetSentEmailHMTL(reply))
                                        End If
                                    Else
                                        If Not reply.Seen Is Nothing AndAlso reply.Seen.Count > 0 Then
                                            .Append(GetSeenHMTL(reply.Seen))
                                        End If
                                    End If
                            End Select

                            .Append("</div>")
                        End If
                End Select

                .Append("<div class='clear'></div>")
            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sbHtml.ToString
    End Function
    ''' <summary>
    ''' Delegates attachment rendering to DeskActions, passing this ticket's entity id and app URL.
    ''' If the call throws, the error is logged and the function falls through, returning Nothing.
    ''' </summary>
    Private Function GetAttachmentHtml(ByVal reply As TicketReply) As String
        Try
            Return DeskActions.GetAttachmentHtml(reply.Id, _entityID, _appUrl, reply.PostedOn, reply.FileAttributes, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds a single file list item through DeskActions. No return type is declared, so the
    ''' function returns Object, and Nothing after a logged exception.
    ''' </summary>
    Private Function GetFileLIHtml(ByVal postedOn As DateTime, ByVal downloadFileName As String, ByVal displayFileName As String)
        Try
            Return DeskActions.GetFileLIHtml(_entityID, _appUrl, postedOn, downloadFileName, displayFileName, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when some Seen entry has the current user's id. A Nothing or empty list
    ''' gives False, which GetMessage treats as unread.
    ''' </summary>
    Private Function CheckAmSeenMessage(ByVal seen As List(Of TicketSeen)) As Boolean
        If Not seen Is Nothing AndAlso seen.Count > 0 Then
            Return seen.Where(Function(o) o.ID = DCLIENT.UserID).Count > 0
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Renders the unseen icon with a hover tooltip naming the sender's email. The element id is
    ''' seen_ followed by the message id. After a logged exception the function returns Nothing.
    ''' </summary>
    Private Function GetUnSeenHMTL(ByVal msgID As String, ByVal email As String) As String
        Try

            Dim sbHtml As New StringBuilder
            With sbHtml
                .AppendFormat("<div id='seen_{0}' class='pull-right seenText' onmouseover='javascript: showtooltip(this)' onmouseout='hidetooltip(this)'>", msgID)
                .Append("<span class='unseenIcon'></span>")
                .Append("<div class='tooltip top'>")
                .Append("<div class='tooltip-arrow'></div>")
                .Append("<div class='tooltip-inner'>")
                .Append("<ul class='tooltip-list'>")
                .Append("<li>")

                .Append("Sent from " + System.Net.WebUtility.HtmlEncode(email))
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
            End With
            Return sbHtml.ToString()

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Renders the seen tick whose tooltip shows the given time string. That string is inserted
    ''' as-is, without encoding.
    ''' </summary>
    Private Function GetOperatorSeenHMTL(ByVal time As String) As String
        Try

            Dim sbHtml As New StringBuilder
            With sbHtml
                .Append("<div class='pull-right seenText' onmouseover='javascript: showtooltip(this)' onmouseout='hidetooltip(this)'>")
                .Append("<span class='seenIcon'></span>")
                .Append("<div class='tooltip top'>")
                .Append("<div class='tooltip-arrow'></div>")
                .Append("<div class='tooltip-inner'>")
                .Append("<ul class='tooltip-list'>")
                .Append("<li>")

                .Append(time)
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
            End With
            Return sbHtml.ToString()

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Renders the eye icon with a reader count and a tooltip listing readers, newest read first.
    ''' Entries with an empty ID are dropped before anything else.
    ''' </summary>
    Private Function GetSeenHMTL(ByVal seen As List(Of TicketSeen)) As String
        Try

            seen = seen.Where(Function(o) Not String.IsNullOrEmpty(o.ID)).OrderByDescending(Function(o) o.ReadOn).ToList()

            ' Nothing is shown when no reader remains, when DCLIENT reports IsGotOperators as
            ' False, or when AvailableOperatorsSeenCount returns 0.
            If seen.Count = 0 OrElse Not DCLIENT.IsGotOperators Then Return String.Empty
            Dim availableOpertorsSeenCount As Int16 = AvailableOperatorsSeenCount(seen)
            If availableOpertorsSeenCount = 0 Then Return String.Empty
            Dim sbHtml As New StringBuilder
            With sbHtml
                .Append("<div class='pull-right seenText' onmouseover='javascript: showtooltip(this)' onmouseout='hidetooltip(this)'>")
                .Append("<span class='eyeIcon'></span>")
                .AppendFormat("<span class='pull-right name_blue viewCount'>{0}</span>", availableOpertorsSeenCount)
                .Append("<div class='tooltip top'>")
                .Append("<div class='tooltip-arrow'></div>")
                .Append("<div class='tooltip-inner'>")
                .Append("<ul class='tooltip-list'>")
                Dim seenli As String
                For Each seenObj As TicketSeen In seen
                    ' GetSeenLi may return an empty string for an entry. Such entries are left out
                    ' of the tooltip list, while the badge keeps the count computed above.
                    seenli = GetSeenLi(seenObj.ID, seenObj.ReadOn)
                    If Not String.IsNullOrEmpty(seenli) Then
                        .Append("<li>")
                        .Append(seenli)
                        .Append("</li>")
                    End If
                Next
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")


            End With
            Return sbHtml.ToString()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

End Class
