' Drives the ticket detail window's embedded browser. It loads older messages when the chat list
' is scrolled to the top, sets reply tabs from the visitor's online state, and auto-closes the
' window after it has been inactive. It also handles file drops and attachments, right-click menus
' over messages, and copying selected chat text as plain text. Server callbacks for visitor status
' and added files are checked against _ticketID and moved to the UI thread with BeginInvoke.
' Mouse-down stores the clicked message in _activeElement, which the menu and attribute methods
' then read. Nearly every method catches exceptions and passes them to LogData instead of
' rethrowing.
Imports System.Text
Imports System.Text.RegularExpressions
Imports BELREDOR.Common
Imports BELREDOR.Common.Resources
Imports BELREDOR.Plugin
Imports BELREDOR.Plugin.PubMessage
Imports BELREDOR.User
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Net.Mail
Imports System.IO
Imports System.Threading
Imports BELREDOR.Desk.TicketCollections
Imports BELREDOR.Common.External
Imports BELREDOR.Desk.NewFileRequest
Imports BELREDOR.Desk.NewFileResponse
Imports mshtml
Imports System.Runtime.InteropServices
Imports BELREDOR.Common.WinAPI


Partial Public Class TicketDetail
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Returns webbrowser's boby scroll rectangle
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBodyScrollRectangle()
        Try
            ' rect stays the default Rectangle unless ticket-chats exists, so a missing chat
            ' container reads as Top = 0; the function has no declared return type, so callers
            ' receive an Object.
            Dim rect As Rectangle
            Dim ele As HtmlElement = webTicket.Document.GetElementById("ticket-chats")

            If ele IsNot Nothing Then
                rect = ele.ScrollRectangle
            End If

            Return rect

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Starts checking while scrolling more pages one by one
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartPreviousMessageTimer()
        Try
            If Me.IsDisposed Then Exit Sub

            ' A Top of 0 means the chat list is scrolled to its first row, which is when the
            ' previous page is requested; the value is also kept in _scrollTop.
            Dim bodyTop As Integer = GetBodyScrollRectangle.Top
            _scrollTop = bodyTop

            ' The body-content check stops a blank, not yet loaded document from requesting
            ' history just because its Top is 0.
            If bodyTop = 0 AndAlso Not String.IsNullOrEmpty(webTicket.Document.Body.InnerHtml) Then
                ClickPrevMessageLink()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invokes script function to click on prevmesage history link
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClickPrevMessageLink()
        Try
            If Me.IsDisposed Then Exit Sub

            ' Passes the current _pageNo to the page script as a string; this method does not
            ' change the page number itself.
            webTicket.Document.InvokeScript("clickprevmsg", {CStr(_pageNo)})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks visitor online status and invokes script to update status in window
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckVisitorOnline()
        Try
            Dim isShown As Boolean = False

            ' The two images are embedded before any script call below, so tab markup that refers
            ' to them finds them.
            HtmlHelper.EmbedImageToSourcePath(My.Resources.fb, "facebook2.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.chatreply2, "chatreply2.png", True)

            ' The visitor counts as online when the client holds a chat ticket for this ticket ID;
            ' isShown also needs this ticket to be the active plugin detail and this window to be
            ' the active plugin window.
            Dim isOnline As Boolean = ModCommon.DCLIENT.CheckChatTicketExists(_ticketID)
            If isOnline AndAlso PLUGIN_HOST.IsActivePluginInDetail(_ticketID) AndAlso PLUGIN_HOST.IsActivePluginWindow(Me.Handle) Then
                isShown = True
            End If

            ' For source F, the chat tab is hidden and the F tab is shown, enabled and selected,
            ' while the email tab stays enabled whatever the online state.
            If _src = "F" Then 'for facebook messenger tickets
                webTicket.Document.InvokeScript("enablerepltab", {"E", "0"})
                webTicket.Document.InvokeScript("hiderepltab", {"C", "0"})

                webTicket.Document.InvokeScript("hiderepltab", {"F", "1"})
                webTicket.Document.InvokeScript("enablerepltab", {"F", "1"})
                webTicket.Document.InvokeScript("selectreplytab", {"F", CStr(CBit(isShown))})
            Else
                ' For other sources, the chat tab is enabled only when the visitor is online and
                ' the email tab is always enabled; chat is selected only if the agent last picked
                ' tab C manually.
                webTicket.Document.InvokeScript("enablerepltab", {"C", CStr(CBit(isOnline))})
                webTicket.Document.InvokeScript("enablerepltab", {"E", "1"})

                If isOnline AndAlso LastManualSelectTab = "C" Then
                    webTicket.Document.InvokeScript("selectreplytab", {"C", CStr(CBit(isShown))})
                End If
            End If


            'If email ticket and it is not facebook messenger ticket
            If Not isOnline AndAlso _src IsNot Nothing AndAlso Not _src.Equals("F") Then
                webTicket.Document.InvokeScript("selectreplytab", {"E", CStr(CBit(isShown))})
                HideVisitorPagesAndConnections()
            ElseIf _isReceivedVisitorDetails Then
                DeskActions.RequestVisitorDetails(_ticketID, _visitorID)
            End If


            ' The page script receives the literal text "online" or "offline", never a boolean.
            webTicket.Document.InvokeScript("updatevisitorstatus", {CStr(IIf(isOnline, "online", "offline"))})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invokes a method in webbrowser's window with visitor online status
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <remarks></remarks>
    Private Sub OnVisitorOnline(ticketID As String)
        Try
            'Ignoring multiple visitor online response from server
            If ticketID <> _ticketID Then Exit Sub

            ' The server callback may arrive off the UI thread, and the WebBrowser document must
            ' be used on the thread that owns the control, so the work is queued with BeginInvoke.
            Me.BeginInvoke(New MethodInvoker(Sub()

                                                 CheckVisitorOnline()

                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disable or enable webticket panel for mouse drag and drop
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Public Sub DisablePanelforDragDrop(ByVal val As Boolean)
        Try
            ' True enables the receive panel and False disables it; the drag handlers pass False
            ' on enter and True on leave or drop.
            pnlReceiveContainer.Enabled = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts auto close timer if open more than minite
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartAutoCloseTimer()
        Try
            ' The threshold is reread from the host on every start, so a changed setting applies
            ' from the next deactivation.
            close_inactive_chat_min = DeskModule.PLUGIN_HOST.IsCloseInactiveChatMin
            If DeskModule.PLUGIN_HOST.IsCloseInactiveChat Then
                TmrChatclose.Enabled = True
            End If
        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops auto close timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopAutoCloseTimer()
        Try
            ' The tick counter is reset only when the timer was running, so the next start always
            ' counts from zero.
            If TmrChatclose.Enabled Then
                TmrChatclose.Enabled = False
                _chatcloseinterval = 0
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TmrChatclose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrChatclose.Tick
        Try
            ' Turning off the host setting while the timer runs stops it on its next tick.
            If Not DeskModule.PLUGIN_HOST.IsCloseInactiveChat Then
                StopAutoCloseTimer()
                Exit Sub
            End If

            ' Each tick adds one; with close_inactive_chat_min = 5, the fifth tick reaches the
            ' limit.
            _chatcloseinterval += 1
            If _chatcloseinterval >= close_inactive_chat_min Then

                ' The timer is stopped before the inbox check, so if the form is kept open the
                ' timer stays off until the window is deactivated again.
                StopAutoCloseTimer()

                ' When the page script reports "True", the window is left open instead of being
                ' closed.
                If webTicket.Document.InvokeScript("havemessageinbox").ToString = "True" Then
                    Exit Sub
                End If

                CloseForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub TicketDetail_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver

        ' Every drag over the form is offered as a copy, whatever the data format.
        e.Effect = DragDropEffects.Copy

    End Sub


    Private Sub TicketDetail_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter

        DisablePanelforDragDrop(False)

    End Sub

    Private Sub TicketDetail_DragLeave(sender As Object, e As System.EventArgs) Handles Me.DragLeave

        DisablePanelforDragDrop(True)

    End Sub

    Private Sub TicketDetail_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Try
            ' Only file-drop data is handled; each dropped path goes to AddDragFile and the panel
            ' is enabled again afterwards.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then

                Dim fp() As String = e.Data.GetData(DataFormats.FileDrop)


                For Each f As String In fp
                    AddDragFile(f)
                Next

                DisablePanelforDragDrop(True)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_EnablePanelForDragDrop(state As Boolean) Handles Me.EnablePanelForDragDrop
        DisablePanelforDragDrop(state)
    End Sub

    Private Sub TicketDetail_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            ' The default view never uses auto-close, so only a non-default view stops its
            ' countdown on activation.
            If Not _defaultView AndAlso TmrChatclose.Enabled Then
                StopAutoCloseTimer()
            End If
            PLUGIN_HOST.StopFlashWindow(Me.Handle)
            DisablePanelforDragDrop(True)

            ' Activation runs the same steps as the ActivePluginForm event: clearing
            ' notifications, focusing the send box and sending seen messages.
            TicketDetail_ActivePluginForm(Key)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Try
            ' Deactivating a non-default view starts the inactivity countdown, registers the
            ' ticket with AutoCloseTickets and disables the panel.
            If Not _defaultView AndAlso PLUGIN_HOST.IsCloseInactiveChat Then
                StartAutoCloseTimer()
            End If
            DisablePanelforDragDrop(False)
            TicketDetail_DeactivePluginForm(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddDragFile(fName As String, Optional isServerFile As Boolean = False, Optional displayFilename As String = "")
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function CollectFiles() As String
        Try
            ' Whatever the script returns is appended as text; Nothing appends nothing and gives
            ' an empty string.
            Dim files As Object = webTicket.Document.InvokeScript("collectattachments")

            Dim fn As New StringBuilder
            fn.Append(files)

            ' Drops the final character of the script's result; for example, a result of "x,y,"
            ' becomes "x,y".
            If fn.Length > 0 Then
                fn.Remove(fn.Length - 1, 1)
            End If
            Return fn.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub ClearFiles()
        Try
            webTicket.Document.InvokeScript("clearattachment")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnAddFileToMessage(ticketID As String, messageID As String, response As Object)
        Try
            ' Responses for another ticket are ignored, and so are responses before the form's
            ' handle exists, because BeginInvoke needs a created handle.
            If ticketID <> _ticketID OrElse Not Me.Created Then Exit Sub

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 AddFileToMessage(ticketID, messageID, response)
                                             End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddFileToMessage(ticketID As String, messageID As String, response As Object)
        Try
            ' Each response entry supplies a stored name under "file" and a display name under
            ' "filename"; an item is built with the current time and added to the message's
            ' element.
            For Each resFile As Object In response
                Dim fileName As String = ModCommon.GetVal(resFile, "file")
                Dim displayFilename As String = ModCommon.GetVal(resFile, "filename")
                Dim li As String = GetFileLIHtml(Now, fileName, displayFilename)
                webTicket.Document.InvokeScript("addfile", {messageID, li})
            Next
            ' The view scrolls once, after all files are added, rather than once per file.
            ScrollToBottom()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_ActivePluginForm(ticketKey As String) Handles Me.ActivePluginForm
        Try
            ' Activation clears the new-message notification, marks the ticket as not new and then
            ' rechecks notifications, so the host's indicator reflects this change.
            ModCommon.DCLIENT.RaiseNewMessageNotificationOnly(ticketKey, False)

            TicketCollections.SetIsNewTicket(ticketKey, False)

            ModCommon.DCLIENT.CheckNewTicketNotification()

            SetFocusToSendbox()

            DisablePanelforDragDrop(True)

            ' An active ticket is taken off the auto-close list; TicketDetail_DeactivePluginForm
            ' puts it back.
            AutoCloseTickets.RemoveTicket(ticketKey)

            'If the message is received and the tab is not active then the messages are marked as unseen. If the tab is not active messages are not send as seen to server. If tab gets active then all messages are mareked as seen and seen messages are collected and sent to server.
            SendSeenMessages()


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketDetail_DeactivePluginForm(ticketKey As String) Handles Me.DeactivePluginForm
        Try
            ' Deactivation registers the ticket for auto-close and raises the unselect event for
            ' other listeners.
            AutoCloseTickets.AddTicket(ticketKey)

            EventHandlers.RaiseUnselectTicket(ticketKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides or disables menus
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetTicketMenus()
        Try

            ' Every item starts hidden and the download tag is cleared, so each right-click shows
            ' only what the caller then makes visible.
            mnuCopyMessage.Visible = False
            mnuPasteMessage.Visible = False
            mnuEditMessage.Visible = False
            mnuDeleteMessage.Visible = False
            mnuDownloadFile.Visible = False
            mnuImproveReply.Visible = False

            mnuDownloadFile.Tag = String.Empty

        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    Private Function WebBrowser_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Dim kc As Integer = pEvtObj.keyCode
            ' Escape closes the form only when CanCloseMe(True) allows it; otherwise bubbling is
            ' cancelled and the function returns its default False, while other keys return True.
            Select Case kc
                Case Keys.Escape
                    If Not Me.CanCloseMe(True) Then
                        pEvtObj.cancelBubble = True
                        Exit Function
                    Else
                        CloseForm()
                    End If
            End Select

            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes action when the mouse pressed down
    ''' </summary>
    ''' <param name="pEvtObj"></param>
    ''' <remarks></remarks>
    Private Sub WebBrowser_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            ' Cleared on every press so a click outside any message leaves no stale selection for
            ' the menus.
            _activeElement = Nothing

            Dim curElement As mshtml.IHTMLElement = Nothing
            Dim sourcElement As String = Nothing
            Dim outerHTML As String

            Dim cls As String
            Dim id As String = String.Empty

            ' The tag and outer HTML are taken from the exact clicked element before climbing, so
            ' an image click still reaches ShowTicketMenus as "img".
            curElement = pEvtObj.srcElement
            cls = curElement.className
            sourcElement = curElement.tagName
            outerHTML = curElement.outerHTML

            ' An element without a class takes its parent's class once, which covers plain text or
            ' inline tags inside styled containers.
            If String.IsNullOrEmpty(cls) AndAlso curElement.parentElement IsNot Nothing Then
                curElement = curElement.parentElement
                cls = curElement.className
            End If

            If cls Is Nothing Then
                cls = String.Empty
            End If

            ' A right click (button 2) inside the reply box shows Improve Reply only when the box
            ' has content and Paste only when the clipboard has text, then skips the message
            ' lookup.
            If cls.Contains("reply-box") AndAlso pEvtObj.button = 2 Then
                ResetTicketMenus()

                Dim currentMsg As String = GetContentInReplyBox()

                If Not String.IsNullOrEmpty(currentMsg) Then
                    mnuImproveReply.Visible = True
                    mnuImproveReply.Text = ChangeLanguageForText("Improve Reply")
                End If

                If ContainsClipboardText() Then mnuPasteMessage.Visible = True
                mnuTicket.Show(webTicket, New Point(pEvtObj.clientX, pEvtObj.clientY))
                Exit Sub
            End If

            ' Contains is a substring test, so any class name that includes "message" identifies
            ' the message container.
            If cls.Contains("message") Then
                'Get selected message ID
                id = curElement.id
            Else
                'Get selected message ID
                Do While curElement.parentElement IsNot Nothing
                    curElement = curElement.parentElement
                    If curElement.className IsNot Nothing Then
                        If curElement.className.Contains("message") Then
                            id = curElement.id
                            Exit Do
                        End If
                    End If
                Loop
            End If

            If Not String.IsNullOrEmpty(id) Then
                ' The ID is looked up again through the WinForms document so _activeElement is an
                ' HtmlElement rather than an mshtml element.
                _activeElement = webTicket.Document.GetElementById(id)
            End If

            If _activeElement IsNot Nothing Then
                ' A left click only records the selected message; the menu appears only for a
                ' right click.
                If pEvtObj.button = 2 Then
                    ShowTicketMenus(sourcElement, curElement, outerHTML)
                    mnuTicket.Show(webTicket, New Point(pEvtObj.clientX, pEvtObj.clientY))

                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Shows menus according to clicked message type
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowTicketMenus(tagName As String, curElement As mshtml.IHTMLElement, sourceHtml As String)
        Try
            ResetTicketMenus()

            If tagName Is Nothing Then
                tagName = String.Empty
            End If

            tagName = tagName.ToLower()
            ' An image with a resolvable source shows only the download item, whose Tag holds that
            ' source; an image without one falls through to the copy menu.
            Select Case tagName
                Case "img"
                    If String.IsNullOrEmpty(sourceHtml) Then
                        sourceHtml = curElement.outerHTML
                    End If

                    mnuDownloadFile.Tag = StringHelper.GetImageSource(sourceHtml)
                    If Not String.IsNullOrEmpty(mnuDownloadFile.Tag) Then
                        mnuImproveReply.Visible = False
                        mnuDownloadFile.Visible = True
                        Exit Sub
                    End If

            End Select


            mnuCopyMessage.Visible = True

            If _activeElement Is Nothing Then Exit Sub

            Dim message As MessageAttributes
            message = GetMessageAtributes()

            ' Edit and delete appear only while the email reply tab is active and the message's
            ' cedit attribute is "1".
            If CBoolean(webTicket.Document.InvokeScript("isemailreplytab").ToString) AndAlso message.CanEdit Then

                mnuEditMessage.Visible = True
                mnuDeleteMessage.Visible = True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetMessageAtributes() As MessageAttributes
        Try
            Return GetMessageAtributes(_activeElement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetMessageAtributes(ele As HtmlElement) As MessageAttributes
        Try
            ' Returns Nothing when no message element is given.
            If ele Is Nothing Then Exit Function

            Dim mAtt As New MessageAttributes
            Dim cEdit As String

            cEdit = ele.GetAttribute("cedit")

            ' The message ID is the element ID with "m_" removed, so "m_123" gives "123".
            mAtt.MessageID = ele.Id.Replace("m_", "")

            If cEdit IsNot Nothing Then
                ' CanEdit is True only for the exact string "1"; any other value leaves it False.
                mAtt.CanEdit = cEdit.Equals("1")
            End If

            mAtt.Message = GetMessageFromElement(ele)
            mAtt.HtmlMessage = GetHtmlMessageFromElement(ele)
            Return mAtt

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Get text from clicked element
    ''' </summary>
    ''' <param name="ele"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMessageFromElement(ele As HtmlElement) As String
        Try
            Dim msg As String
            ' A message element with children reads its first child, otherwise its own text;
            ' Nothing becomes an empty string.
            If ele.FirstChild IsNot Nothing Then
                msg = ele.FirstChild.InnerText
            Else
                msg = ele.InnerText
            End If

            If msg Is Nothing Then
                msg = String.Empty
            End If
            Return msg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Get HTML from clicked element
    ''' </summary>
    ''' <param name="ele"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetHtmlMessageFromElement(ele As HtmlElement) As String
        Try
            Dim msg As String
            ' Same first-child rule as GetMessageFromElement, but returns HTML instead of text.
            If ele.FirstChild IsNot Nothing Then
                msg = ele.FirstChild.InnerHtml
            Else
                msg = ele.InnerHtml
            End If

            If msg Is Nothing Then
                msg = String.Empty
            End If
            Return msg
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Public Function webticketselectionchange()
        Try
            Dim rng As mshtml.IHTMLTxtRange
            ' The range covers the user's current selection in the ticket document.
            rng = CType(webTicket.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange()
            ' undodesk is a one-shot flag: when it is set, this selection change is skipped and
            ' the flag is cleared.
            If undodesk Then
                undodesk = False
                Return True
            End If
            If rng.text IsNot Nothing Then
                Dim txtMsg As String = FormatCopyMessage(rng.htmlText, rng.text.Trim())
                If Not String.IsNullOrEmpty(txtMsg) Then
                    ' The body title acts as a brief "copied" tooltip; TmrAutoCopy clears it on
                    ' its next tick.
                    webTicket.Document.Body.SetAttribute("title", "Copied the selected text")
                    TmrAutoCopy.Enabled = True
                    Clipboard.Clear()
                    Clipboard.SetText(txtMsg, TextDataFormat.UnicodeText)
                End If
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsWebBrowserDisposed(Optional ByVal shouldCloseForm As Boolean = True) As Boolean
        Try
            If webTicket.IsDisposed Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' One-shot timer: it clears the tooltip title if the browser still exists, then turns itself
    ''' off.
    ''' </summary>
    Private Sub TmrAutoCopy_Tick(sender As Object, e As System.EventArgs) Handles TmrAutoCopy.Tick
        Try
            If Not IsWebBrowserDisposed() Then
                webTicket.Document.Body.SetAttribute("title", "")
            End If
            TmrAutoCopy.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String
        Try
            ' Each separator div splits the selection into header and message pieces; fewer than
            ' two pieces means no message structure, so the caller's plain text is returned
            ' unchanged.
            Dim headerArray As String() = Split(htmlMsg, "<DIV class=""sep""></DIV>")

            If headerArray.Count < 2 Then Exit Try


            Dim sb As New StringBuilder
            Dim eachMsg As String

            Dim msgPattern As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim namePattern As String = "<span\s*class=""?(currentusernickname|nickname)""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim timePattern As String = "<span\s*class=""?msg_time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"

            Dim msg As String
            Dim senderName As String
            Dim timeVal As String

            Dim lastName As String
            Dim lastTime As String
            ' Each piece is read for a pre body, a nickname span and a msg_time span.
            For Each eachMsg In headerArray
                msg = String.Empty
                senderName = String.Empty
                timeVal = String.Empty
                msg = GetRegexValue(eachMsg, msgPattern, "msg")
                senderName = GetRegexValue(eachMsg, namePattern, "name")
                timeVal = GetRegexValue(eachMsg, timePattern, "time")


                If Not String.IsNullOrEmpty(msg) Then

                    ' The order of these steps matters. Anchors become their inner text and
                    ' images are dropped before RemoveHTMLTag strips what is left. The &gt;
                    ' and &lt; entities are decoded last so the decoded brackets are not
                    ' treated as tags.
                    msg = msg.Replace(vbLf, vbCrLf)
                    msg = ReplaceLinksToUrl(msg)
                    msg = ReplaceEmojiToEmpty(msg)
                    msg = RemoveHTMLTag(msg)
                    msg = ReplaceGTamp(msg)
                    msg = ReplaceLTamp(msg)
                End If

                ' A piece with a name but no message body is a header whose name and time are kept
                ' for the next message piece. For example, a header giving Ann and 10:02 followed
                ' by a piece giving only Hi produces "Ann  10:02", a line break, then "Hi".
                If Not String.IsNullOrEmpty(msg) Then

                    If String.IsNullOrEmpty(senderName) Then
                        senderName = lastName
                        timeVal = lastTime
                    End If

                    If Not String.IsNullOrEmpty(senderName) Then
                        ' Line breaks are removed from name and time so the header stays on one
                        ' line, joined by two spaces.
                        senderName = senderName.Trim().Replace(vbCrLf, "")
                        timeVal = timeVal.Trim().Replace(vbCrLf, "")
                        ' A blank line separates consecutive message blocks, but not before the
                        ' first one.
                        If sb.Length > 0 Then
                            sb.Append(vbCrLf)
                        End If
                        sb.AppendFormat("{0}  {1}", senderName, timeVal).Append(vbCrLf)
                    End If
                    sb.Append(msg).Append(vbCrLf)

                    ' The remembered header is used only once; a later message without its own
                    ' name is written without a header.
                    lastName = String.Empty
                    lastTime = String.Empty
                ElseIf Not String.IsNullOrEmpty(senderName) Then
                    lastName = senderName
                    lastTime = timeVal
                End If
            Next

            If sb.Length > 0 Then
                ' Every message is followed by a CRLF, so removing the last two characters strips
                ' only the trailing line break.
                sb.Remove(sb.Length - 2, 2)
                txtMsg = sb.ToString()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        ' The caller's plain text is returned when the selection had fewer than two pieces, when
        ' no piece gave a message, or after an exception.
        Return txtMsg
    End Function

    Public Function ReplaceLTamp(content As String) As String
        ' Decodes only the &lt; entity; other entities are left as they are.
        Return content.Replace("&lt;", "<")
    End Function

    Public Function ReplaceGTamp(content As String) As String
        Return content.Replace("&gt;", ">")
    End Function

    Public Function ReplaceEmojiToEmpty(msg As String) As String
        Try
            ' Drops every IMG tag regardless of case, so emoji images leave no text behind.
            Return Regex.Replace(msg, "<IMG.*?>", String.Empty, RegexOptions.IgnoreCase)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg
    End Function

    Public Function ReplaceLinksToUrl(msg As String) As String
        Try
            ' Each anchor is replaced by its inner content, not its href, so "<a href=x>site</a>"
            ' becomes "site"; the Count check skips the replace when there are no anchors.
            Dim linkRegex As New Regex("<a.*?([\S\s]*?)>(?<URL>([\S\s]*?))<\/a>", RegexOptions.IgnoreCase)
            If linkRegex.Matches(msg).Count > 0 Then
                msg = linkRegex.Replace(msg, "${URL}")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg
    End Function
End Class
