Imports BELREDOR.Desk.RootCommon
Imports BELREDOR.Common
Imports OM.Packet
Imports System.ComponentModel
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports Newtonsoft.Json
Imports System.Drawing.Imaging
Imports BELREDOR.Common.modCommon
Partial Public Class TicketDetail



    Inherits Details


#Region "Helper method"
    ''' <summary>
    ''' Groups the string values "character", "word", "sentence" and "textedit" as constants, so
    ''' callers can refer to them by name instead of repeating the literals.
    ''' </summary>
    Friend NotInheritable Class WebbrowserExpandMethodType
        Public Const CHARACTER As String = "character"
        Public Const WORD As String = "word"
        Public Const SENTENCE As String = "sentence"
        Public Const TEXTEDIT As String = "textedit"

    End Class

    ''' <summary>
    ''' Builds the markup for the merge-ticket popup as one string. Icons are turned into image
    ''' sources by EmbedImageToSourcePath, and the dark theme swaps in a different loading
    ''' animation. The ticket code and sender address are HTML-encoded before insertion; the
    ''' localized captions are inserted as they are. The ul list is emitted empty, since nothing in
    ''' this method fills it. On an exception the error is logged and the function ends without a
    ''' value, so the caller gets Nothing.
    ''' </summary>
    Private Function GetMergeTicketHtml()
        Try
            Dim arrowback3 As String = EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back3.png", True)
            Dim arrowback3blue As String = EmbedImageToSourcePath(My.Resources.arrow_back3_blue, "arrow_back3_blue.png", True)
            Dim load20 As String = EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif", True)
            If IS_DARK_THEME Then
                load20 = EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif", True)
            End If
            Dim sb As New System.Text.StringBuilder
            With sb
                .Append("<div id=" & Chr(39) & "merge-ticket-popup" & Chr(39) & ">")
                .Append("<div class=" & Chr(39) & "ticket-top" & Chr(39) & ">")
                ' Placeholder {0} is the plain back arrow and {1} the blue one: mouseover swaps to
                ' {1} and mouseout restores {0}. Chr(34) puts double quotes inside the
                ' single-quoted attribute.
                .AppendFormat("<div class='ticket-back' title='" & ChangeLanguageForText("Ticket Back") & "' onmouseover='javascript:mouseoveroutimage(this," & Chr(34) & "{1}" & Chr(34) & ");'  onmouseout ='javascript:mouseoveroutimage(this," & Chr(34) & "{0}" & Chr(34) & ");' onclick='javascript: hidemergeticketpopup();'><img src=" & Chr(34) & "{0}" & Chr(34) & " /></div>", arrowback3, arrowback3blue)
                .Append("<span class='ticket-title'>" & ChangeLanguageForText("Merge Ticket") & "</span>")
                .Append("<div class='ticket-button'>")
                .Append("<button id='btn' class='btn btn-success' type='button' onclick='javascript:savemergeticket();'>" & ChangeLanguageForText("Merge") & "</button>")
                .Append("&nbsp;<button id='btn' class='btn btn-closed' type='button' onclick='javascript: hidemergeticketpopup();'>" & ChangeLanguageForText("Cancel") & "</button>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='tickets-container'>")
                .Append("<div>")
                .AppendFormat("<span class='ticket-sub-title'>" & ChangeLanguageForText("Merge ticket") & " {0} " & ChangeLanguageForText("with") & "</span>", System.Net.WebUtility.HtmlEncode(_ticketCode))
                .AppendFormat("<span class='title-caption'>" & ChangeLanguageForText("Tickets related to") & " {0}</span>", System.Net.WebUtility.HtmlEncode(_fromEmail))
                .Append("</div>")
                .Append("<div class='merge-tickets-container'>")
                .Append("<ul id='merge-tickets' class='merge-tickets'>")
                .Append("</ul>")
                ' The load-more block pairs the loader image ({0}, chosen above by theme) with a
                ' clickable ellipsis that calls showmoremergetickets.
                .AppendFormat("<div id='load-more' class='load-more'><img class='load' src=" & Chr(34) & "{0}" & Chr(34) & " /><span class='info' onclick='javascript: showmoremergetickets();' title='" & ChangeLanguageForText("More Tickets") & "'>. . .</span></div>", load20)
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Handles the server's reply to a merge save. The reply is shown only when it belongs to this
    ''' tab's ticket, and only the first entry of its data array is parsed.
    ''' </summary>
    Private Sub ProcessSaveMergeTicket(response)
        Try
            Dim data = modCommon.GetVals(response, "data")
            Dim ticketId As String = modCommon.GetVal(response, "ticketid")
            ' Plain string comparison: a response for ticket "42" arriving in a tab showing ticket
            ' "17" is ignored.
            If Not ticketId = _ticketID Then
                Exit Sub
            End If
            Dim reply = DeskActions.ParseTicketReply(data(0))
            ' A reply that ParseTicketReply cannot turn into an object is skipped, so nothing is
            ' appended.
            If reply Is Nothing Then
                Exit Sub
            End If
            AppendHtml(GetMessage(reply, ""))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPasteMessage_Click(sender As System.Object, e As System.EventArgs) Handles mnuPasteMessage.Click
        Try
            PasteMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Whitespace-only text still counts as content. If reply-box is missing, the exception is
    ''' logged and the Boolean default False is returned, so a close is not blocked.
    ''' </summary>
    Public Function ContainsContentInReplyBox() As Boolean
        Try
            Return Not String.IsNullOrEmpty(webTicket.Document.GetElementById("reply-box").InnerText)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetContentInReplyBox() As String
        Try
            ' Returns the raw inner text without trimming; on an exception the error is logged and
            ' Nothing is returned.
            Return webTicket.Document.GetElementById("reply-box").InnerText
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetContentInChatBox() As String
        Try
            ' The Object returned by the page script is converted implicitly to String.
            Return webTicket.Document.InvokeScript("getSelectedMsgTicketChat")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Public Function GetSelectedContentInReplyBox() As String
        Try
            ' Runs eval in the page to read the current window selection. Unlike the getters
            ' above, it returns an empty string rather than Nothing on failure.
            Return Convert.ToString(webTicket.Document.InvokeScript("eval", {"window.getSelection().toString()"}))
        Catch ex As Exception
            LogData(ex)
            Return String.Empty
        End Try
    End Function

    Private Sub webTicket_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles webTicket.SizeChanged
        Try
            ' Resize events can fire before the page exists or after disposal, so the script call
            ' is made only on a live, loaded browser.
            If Not webTicket.Created OrElse webTicket.Document Is Nothing OrElse webTicket.IsDisposed Then
                Exit Sub
            End If
            webTicket.Document.InvokeScript("setreplyboxmaxheight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The assignee counts as online when status is exactly "Online" (case-sensitive Equals) or
    ''' when oponlinecnt is numerically positive. For example, Val("3") = 3 gives online, while
    ''' Val("") = 0 together with status "Away" gives offline.
    ''' </summary>
    Private Sub ParseAssigneeOnline(response)
        Try
            Dim status As String = modCommon.GetVal(response, "status")
            Dim onlineCount As String = modCommon.GetVal(response, "oponlinecnt")
            Dim isOnline As Boolean = False
            If status.Equals("Online") OrElse Val(onlineCount) > 0 Then
                isOnline = True
            End If
            SetOperatorOnline(isOnline)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The E and C tabs always get opposite flags from CBit. The C tab is selected when chat is
    ''' visible, otherwise E.
    ''' </summary>
    Private Sub SetOperatorOnline(isChatVisible As Boolean)
        Try
            webTicket.Document.InvokeScript("hiderepltab", {"E", CBit(Not isChatVisible)})
            webTicket.Document.InvokeScript("hiderepltab", {"C", CBit(isChatVisible)})
            webTicket.Document.InvokeScript("selectreplytab", {IIf(isChatVisible, "C", "E")})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Touches args only when the reply box has text. With ShowAlert the user is asked, and only
    ''' "No" blocks the close ("Yes" leaves IsValid as it was). Without ShowAlert, any text blocks
    ''' the close.
    ''' </summary>
    Private Sub TicketDetail_CloseTabValidator(args As BELREDOR.Plugin.ValidateEventArgs) Handles Me.CloseTabValidator
        Try
            If ContainsContentInReplyBox() Then
                If args.ShowAlert Then
                    If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        args.IsValid = False
                    End If
                Else
                    args.IsValid = False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' The unsent-message check is skipped for the default view and for closes started by
            ' Esc. When the close is cancelled, the method exits before StopImproveReply, so the
            ' improve-reply keeps running while the form stays open.
            If Not _defaultView AndAlso Not _isClosingByEsc AndAlso Not CanCloseMe(True) Then
                e.Cancel = True
                Exit Sub
            End If
            If _isStartOboReply Then
                StopImproveReply()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a vertical-dots dropdown for one reply. The toggle passes 'viewhtml_' plus id to
    ''' showackusers, while the hidden popover's element id is 'au_viewhtml_' plus id.
    ''' </summary>
    Private Function GetViewHtmlDots(id As String, html As String) As String
        Try
            Dim dotvertical As String = EmbedImageToSourcePath(My.Resources.dot_vertical, "dot_vertical.png", True)
            Dim dotvb As String = EmbedImageToSourcePath(My.Resources.dot_v_b, "dot_v_b.png", True)

            Dim sb As New System.Text.StringBuilder
            sb.Append("<div class='dropdown viewhtml-box'>")

            sb.Append("<div class='dropdown-toggle'>")
            sb.AppendFormat("<img class='v-arrow' src='{1}' onmouseover='javascript: mouseoveroutdotimage(this," & Chr(34) & "{2}" & Chr(34) & ");' onmouseout='javascript: mouseoveroutdotimage(this, " & Chr(34) & "{1}" & Chr(34) & ");' onclick=" & Chr(34) & "javascript: showackusers('viewhtml_{0}', -5);" & Chr(34) & " />", id, dotvertical, dotvb)
            sb.Append("</div>")

            sb.Append("<div class='popover-container right'>")
            sb.AppendFormat("<div class='popover left' id='au_viewhtml_{0}' style='display: none;'>", id)
            sb.Append("<div class='popover-content'>")
            sb.Append("<ul class='popover-list'>")
            ' The menu link calls window.external.ShowViewHtmlForm with the reply id, which
            ' matches the public ShowViewHtmlForm method below.
            sb.AppendFormat("<li class='popover-item'><a href=" & Chr(34) & "javascript:window.external.ShowViewHtmlForm('{1}')" & Chr(34) & ">{0}</a></li>", ChangeLanguageForText("View as HTML"), id)
            sb.Append("</ul>")
            sb.Append("</div>")
            sb.Append("</div>")
            sb.Append("</div>")

            sb.Append("</div>")

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub ShowViewHtmlForm(id As String)
        Try
            ' Takes the first stored reply with this id. An unknown id or empty content ends the
            ' call without opening a window.
            Dim html = _htmlReplies.Where(Function(r) r.Id = id).Select(Function(r) r.HtmlContent).FirstOrDefault
            If String.IsNullOrEmpty(html) Then
                Exit Sub
            End If
            ' Only one ViewHtml window is kept. It is created on first use with a close handler;
            ' later calls bring the existing window forward instead.
            If _viewHtml Is Nothing Then
                _viewHtml = New ViewHtml
                AddHandler _viewHtml.FormClosed, AddressOf OnViewHtmlFormClosed
                _viewHtml.Show()
            Else
                _viewHtml.SetMeActive()
                _viewHtml.Activate()
                _viewHtml.BringToFront()
            End If
            ' Prefixes a heading with the encoded ticket code (code "A1" gives "<h3>OD#A1</h3>"
            ' followed by the reply). The reply HTML itself is inserted unencoded, and because
            ' AppendHtml is used, repeated views add to the window's content.
            html = String.Format("<h3>OD#{0}</h3>{1}", System.Net.WebUtility.HtmlEncode(_ticketCode), html)
            _viewHtml.SetTitle(_ticketCode)
            _viewHtml.AppendHtml(html)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseViewHtmlForm()
        Try
            If _viewHtml Is Nothing Then
                Exit Sub
            End If
            ' Closing raises FormClosed, so the disposal and reset happen in OnViewHtmlFormClosed.
            _viewHtml.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnViewHtmlFormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        'Dispose form
        Try
            If _viewHtml Is Nothing Then
                Exit Sub
            End If
            ' The handler is detached before Dispose, and the field is then set to Nothing so the
            ' next ShowViewHtmlForm builds a fresh window.
            RemoveHandler _viewHtml.FormClosed, AddressOf OnViewHtmlFormClosed
            _viewHtml.Dispose()
            _viewHtml = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            ' Before the page has loaded there is no document to call into, so the notification is
            ' dropped. Only className and newTabCount reach the page script.
            If webTicket.Document Is Nothing Then
                Exit Sub
            End If
            webTicket.Document.InvokeScript("setmovetabclassname", {className, newTabCount})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
