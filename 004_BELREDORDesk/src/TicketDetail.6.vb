' Handles what the ticket detail view sends out, and builds small HTML pieces for its embedded
' page. A reply typed in the page enters through SendTicket, which strips the body HTML and routes
' it by a one-letter channel code to the email, Facebook, internal-note or chat sender; each
' sender builds a protocol packet, sends it through DCLIENT and clears the message box. An email
' reply may first go through an improve step: a prompt is sent to the "Obo" plugin and a modal
' ImproveReplyForm is shown, while streamed results arrive through OnEmailImproveReply and
' OnEmailImproveError, which hop onto the UI thread and write to _improveForm while it exists.
' Ticket status lives in _currentStatus; email sends read it back from the page's button, and it
' is mirrored into the submit button label. Older messages are paged in by advancing _pageNo and
' asking the server for that page.
Imports System.Windows.Forms
Imports BELREDOR.User.protocol.user
Imports BELREDOR.Packet.protocol
Imports System.Reflection
Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol.server
Imports BELREDOR.User.protocol
Imports BELREDOR.Common.ExtensionMethods
Imports BELREDOR.Packet.protocol.mclient
Imports System.Text
Imports System.IO


Partial Public Class TicketDetail
    Inherits BELREDOR.Plugin.Details

#Region "Properties"


#End Region

#Region "Constructor"
#End Region

#Region "Functions"

    ''' <summary>
    ''' Counts only the seen entries whose ID belongs to an operator that OperatorCollections
    ''' currently lists, and falls back to the raw count if the lookup fails; for example, 3 seen
    ''' entries of which 2 match listed operators give 2.
    ''' </summary>
    Private Function AvailableOperatorsSeenCount(seen As List(Of TicketSeen)) As Int16
        ' Starts at the full count so that an exception or a missing operator list still returns
        ' seen.Count.
        Dim seenCount As Int16 = seen.Count
        Try

            Dim operators As List(Of String) = (From o In OperatorCollections.GetOperators() Select o.ID).ToList
            If operators IsNot Nothing Then
                ' Repeated seen entries for the same operator are each counted.
                seenCount = seen.Where(Function(x) operators.Contains(x.ID)).Count
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return seenCount
    End Function

    ''' <summary>
    ''' Builds the name and date spans for one viewer, and returns an empty string when the operator
    ''' ID is unknown.
    ''' </summary>
    Private Function GetSeenLi(oid As String, dt As DateTime) As String
        Dim li As String
        Try
            Dim _opt As DeskOperator = OperatorCollections.GetOperator(oid)
            If _opt Is Nothing Then
                Return String.Empty
            Else
                li = String.Format("<span class='name'>{0}</span><span class='date'>{1}</span>", _opt.UserName, HtmlHelper.GetDateString(dt))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        Return li

    End Function

    ''' <summary>
    ''' Produces the "sent from" email icon with a hover tooltip for a reply, or an empty string
    ''' when the reply has no sender.
    ''' </summary>
    Private Function GetSentEmailHMTL(reply As TicketReply) As String
        Dim html As String
        Try
            If reply.From Is Nothing Then Return String.Empty

            Dim sb As New StringBuilder
            Dim style As String = String.Empty

            With sb
                ' For an editable reply, an unsent icon is emitted and the sent block below is
                ' rendered hidden through the style attribute.
                If reply.CanEdit Then
                    style = " style='display:none;'"
                    .Append("<div class='pull-right unsentEmail'>")
                    .Append("<span class='unsentIcon'></span>")
                    .Append("</div>")
                End If

                .AppendFormat("<div class='pull-right sentEmail' onmouseover='javascript: showtooltip(this)' onmouseout='hidetooltip(this)' {0}>", style)
                .Append("<span class='emailIcon'></span>")
                .Append("<div class='tooltip top'>")
                .Append("<div class='tooltip-arrow'></div>")
                .Append("<div class='tooltip-inner'>")
                .Append("<ul class='tooltip-list'>")
                .Append("<li>")
                ' The sender address is HTML-encoded before it goes into the markup.
                .AppendFormat("<span class='name'>Sent from {0}</span>", System.Net.WebUtility.HtmlEncode(reply.From.Email))
                .Append("</li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
            End With

            html = sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return html
    End Function

    ''' <summary>
    ''' Called from the page with a channel code and the raw editor content.
    ''' </summary>
    Public Sub SendTicket(ByVal status As String, ByVal msg As String)
        Try
            ' When not authenticated, an alert is shown in the page and nothing is sent.
            If DCLIENT.Authenticated = False Then
				webTicket.Document.InvokeScript("showconnectionalert", New String() {"Connection Failed", "alert"})
				Return
			End If

			msg = StripBodyHtmlForSend(msg)

            ' A message that is empty after stripping is dropped without any alert.
            If String.IsNullOrEmpty(msg) Then Return

            ' Codes are F, E, N and C; any other code sends nothing, but still reaches the reset
            ' of _cannedResponseID below.
            Select Case status
                Case "F" 'send facebook reply
                    SendAsFaceBookReply(msg)
                Case "E"
                    ' Email goes through the improve step only when both the client setting and
                    ' the host's Obo check are true.
                    If ShouldImproveEmailReply() Then
                        StartImproveEmailReply(msg)
                    Else
                        SendAsEmailReply(msg)
                    End If

                Case "N"
                    SendAsInternalNotes(msg)
                Case "C"
                    SendAsChatReply(msg)
            End Select
            ' Reset after every non-empty send attempt, including unmatched codes.
            _cannedResponseID = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
	End Sub

	#Region "Email Improve"

	''' <summary>
	''' Any exception while checking counts as disabled, so the reply falls back to a plain email
	''' send.
	''' </summary>
	Private Function ShouldImproveEmailReply() As Boolean
		Try
			Return DCLIENT.IsImproveReplyForEmail AndAlso DeskModule.PLUGIN_HOST.IsOboEnabled()
		Catch ex As Exception
			LogData(ex)
		End Try
		Return False
	End Function

	''' <summary>
	''' Sends a prompt made of the last two thread replies plus the draft with its tags stripped,
	''' then blocks on the modal form until the user picks an action.
	''' </summary>
	Private Sub StartImproveEmailReply(originalMsg As String)
		Try
			Dim currentReply As String = StringHelper.StripHtmlTagsOnly(originalMsg)
			Dim recentContext As String = GetRecentThreadContext(2)

			Dim promptBuilder As New StringBuilder
			' The "Recent conversation" header is left out entirely when the page returns no
			' context.
			If Not String.IsNullOrEmpty(recentContext) Then
				promptBuilder.AppendLine("Recent conversation:")
				promptBuilder.AppendLine(recentContext)
				promptBuilder.AppendLine()
			End If
			promptBuilder.AppendLine("Agent draft reply:")
			promptBuilder.Append(currentReply)

			' The form is assigned before the request goes out, so streamed results handled by
			' OnEmailImproveReply can find it.
			_improveForm = New ImproveReplyForm(originalMsg)
			AddHandler _improveForm.StopRequested, AddressOf OnImproveStopRequested

			Dim req As New Packet.protocol.client.Message
			req.SetAttribute("chatkey", key)
			req.SetAttribute("emailimprove", promptBuilder.ToString)
			req.SetAttribute("plugin_id", DeskModule.PLUGIN_ID)
			' The same key is sent with the stop request in OnImproveStopRequested.
			DeskModule.PLUGIN_HOST.SendMessageToMyPlugin("Obo", req)

			' Defaults to Cancel, so if ShowDialog throws, nothing is sent.
			Dim chosenAction As Desk.ImproveReplyForm.ResultAction = Desk.ImproveReplyForm.ResultAction.Cancel
			Try
				_improveForm.ShowDialog(Me)
				chosenAction = _improveForm.ChosenAction
				Dim improvedText As String = _improveForm.ImprovedText

				' Cancel, or any other result, sends nothing and does not clear the message box.
				Select Case chosenAction
					Case Desk.ImproveReplyForm.ResultAction.SendImproved
						SendAsEmailReply(improvedText)
					Case Desk.ImproveReplyForm.ResultAction.SendMine
						' SendMine sends originalMsg, the body-stripped HTML, not the tag-stripped
						' text used in the prompt.
						SendAsEmailReply(originalMsg)
				End Select
			Finally
				' Disposing and clearing the field makes late callbacks from the plugin find
				' Nothing and return without effect.
				_improveForm.Dispose()
				_improveForm = Nothing
			End Try
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Function GetRecentThreadContext(count As Integer) As String
		Try
			' The page script returns the last count replies; a null result or an exception yields
			' an empty string.
			Dim context = webTicket.Document.InvokeScript("getlastreplies", New Object() {count})
			If context Is Nothing Then Return String.Empty
			Return context.ToString
		Catch ex As Exception
			LogData(ex)
		End Try
		Return String.Empty
	End Function

	''' <summary>
	''' Raised by the form; it sends emailimprovestop for this tab's key to the Obo plugin.
	''' </summary>
	Private Sub OnImproveStopRequested(sender As Object, e As EventArgs)
		Try
			Dim req As New Packet.protocol.client.Message
			req.SetAttribute("chatkey", key)
			req.SetAttribute("emailimprovestop", "1")
			req.SetAttribute("plugin_id", DeskModule.PLUGIN_ID)
			DeskModule.PLUGIN_HOST.SendMessageToMyPlugin("Obo", req)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Receives streamed text for the open improve form and posts the update onto the UI thread
	''' with BeginInvoke.
	''' </summary>
	Public Sub OnEmailImproveReply(msg As String, isStream As Boolean, isDone As Boolean)
		Try
			' Checked before posting, because BeginInvoke on a disposed control throws.
			If IsDisposed Then Exit Sub
			BeginInvoke(CType(Sub()
							' Checked again when the posted delegate runs, since the view or the
							' form may have closed in between.
							If IsDisposed OrElse _improveForm Is Nothing OrElse _improveForm.IsDisposed Then Return
							_improveForm.AppendImprovedReply(msg, isStream, isDone)
						End Sub, MethodInvoker))
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Same hand-off as OnEmailImproveReply, but shows an error status on the form.
	''' </summary>
	Public Sub OnEmailImproveError(msg As String)
		Try
			If IsDisposed Then Exit Sub
			BeginInvoke(CType(Sub()
							If IsDisposed OrElse _improveForm Is Nothing OrElse _improveForm.IsDisposed Then Return
							_improveForm.ShowErrorStatus(msg)
						End Sub, MethodInvoker))
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	#End Region

	''' <summary>
	''' Builds a SAVREP packet; when the status chosen on the page differs from _currentStatus, the
	''' change travels in the same packet and local state is updated before sending.
	''' </summary>
	Private Sub SendAsEmailReply(msg As String)
        Try
            Dim submittedStatus As String = GetSubmittedStatus()
            Dim f As SendDeskTicket = New SendDeskTicket
            Dim cmsgid As String = GetUniqueAlphaNumericID()
            f.type = "SAVREP"
            f.ticketid = _ticketID
            f.cc = _cc
            ' Newlines are turned into br tags first, then paragraph tags are replaced.
            f.content = StringHelper.ReplaceParagraphTag(StringHelper.ReplaceLineToBr(msg))
            f.token = DCLIENT.Token
            f.rt = _cUpdateOn
            ' Example: current "O" and a button reading Pending give submitted "H", so the packet
            ' carries before O and after H, _currentStatus becomes H, and the submit label becomes
            ' "Submit Closed".
            If submittedStatus <> _currentStatus Then
                Dim _s As TicketStatus
                f.status = New SendTicketStatusType With {.before = _currentStatus, .after = submittedStatus}
                _s = New TicketStatus With {.Before = _currentStatus, .After = submittedStatus}
                _currentStatus = submittedStatus
                ChangeStatusInSubmit()
            End If

            f.cmsgid = cmsgid

            ' Attachments are registered under cmsgid, then the reply itself under "My_" plus
            ' cmsgid; for example, cmsgid a1 gives to-do keys a1 and My_a1.
            AddToDoFile(cmsgid)
            ToDoTask.Add(String.Format("My_{0}", cmsgid), _ticketID, "", Nothing)
            DCLIENT.Send(f)
            ClearMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same packet as an email reply, but it never carries a status change.
    ''' </summary>
    Private Sub SendAsFaceBookReply(msg As String)
        Try
            Dim submittedStatus As String = GetSubmittedStatus()
            Dim f As SendDeskTicket = New SendDeskTicket
            Dim cmsgid As String = GetUniqueAlphaNumericID()

            f.type = "SAVREP"
            f.ticketid = _ticketID
            f.cc = _cc
            f.content = StringHelper.ReplaceParagraphTag(StringHelper.ReplaceLineToBr(msg))
            f.token = DCLIENT.Token
            f.rt = _cUpdateOn

            f.cmsgid = cmsgid

            AddToDoFile(cmsgid)
            ToDoTask.Add(String.Format("My_{0}", cmsgid), _ticketID, "", Nothing)
            DCLIENT.Send(f)
            ClearMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the collected attachment list under the message ID; nothing is registered when no
    ''' files are attached.
    ''' </summary>
    Private Sub AddToDoFile(cmsgid As String)
        Try
            Dim files As String = CollectFiles()
            If String.IsNullOrEmpty(files) Then Exit Sub
            ToDoTask.Add(cmsgid, files, "", Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An SNOT note sends msg as is, without the line-break conversion, cc or attachments used for
    ''' replies.
    ''' </summary>
    Private Sub SendAsInternalNotes(msg As String)
        Try
            Dim sticket As SendDeskTicket = New SendDeskTicket
            sticket.type = "SNOT"
            sticket.ticketid = _ticketID
            sticket.content = msg
            sticket.token = DCLIENT.Token
            DCLIENT.Send(sticket)
            ClearMessage()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A PRY chat reply uploads any attached files first; file is set only when the upload returns
    ''' non-null content.
    ''' </summary>
    Private Sub SendAsChatReply(msg As String)
        Try
            Dim sticket As SendChatReply = New SendChatReply()
            sticket.type = "PRY"
            sticket.token = DCLIENT.Token
            sticket.ticketid = _ticketID
            sticket.visitor_id = _visitorID
            sticket.msg = msg

            Dim files As String = CollectFiles()
            If Not String.IsNullOrEmpty(files) Then
                ' The file list is semicolon-separated, so "a.png;b.pdf" gives two paths.
                sticket.content = DeskActions.UploadAllFiles(_ticketID, files.Split(";"c))
                If sticket.content IsNot Nothing Then sticket.file = True
            End If

            DCLIENT.Send(sticket)
            ClearMessage()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Appends ticket reply from received in ticket reply message
    ''' </summary>
    Private Sub AppendTicketReply(msg As String, tStatus As TicketStatus)
        ' Builds a local reply stamped now and attributed to the current operator, then appends
        ' its rendered HTML to the page.
        Try
            Dim reply = New TicketReply()
            reply.Content = msg
            reply.PostedOn = Now
            reply.From = New TicketEmail() With {.IsOP = True, .Name = DCLIENT.DisplayName}
            ' Without a status, the reply keeps its default Status.
            If tStatus IsNot Nothing Then
                reply.Status = tStatus
            End If
            AppendHtml(GetMessage(reply, ""))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates status in dropdown.
    ''' </summary>
    Private Sub UpdateStatusInDropdown()
        Try
            ' Pushes the description and CSS class of _currentStatus to the page dropdown.
            Me.webTicket.Document.InvokeScript("updatestatus", New String() {HtmlHelper.ConvertTicketTypeToDescription(_currentStatus), HtmlHelper.GetTicketTypeClass(_currentStatus)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the page button text to a status code by substring; with no match, or on an exception,
    ''' _currentStatus is returned.
    ''' </summary>
    Private Function GetSubmittedStatus() As String
        Dim submitted As String = _currentStatus
        Try
            Dim status As String = _currentStatus
            'check if user updated the status from dropdown element, then carry put to submited status
            Dim t As String = Me.webTicket.Document.InvokeScript("getbuttonstatus")
            ' Order matters: Pending, then Progress, Open and Closed, so "Submit In Progress"
            ' gives "P".
            If t.Contains("Pending") Then
                status = "H"
            ElseIf t.Contains("Progress") Then
                status = "P"
            ElseIf t.Contains("Open") Then
                status = "O"
            ElseIf t.Contains("Closed") Then
                status = "C"
            End If
            submitted = status
        Catch ex As Exception
            LogData(ex)
        End Try
        Return submitted
    End Function

    ''' <summary>
    ''' Clears the page's message box, then the attached files.
    ''' </summary>
    Private Sub ClearMessage()
        Try
            Me.webTicket.Document.InvokeScript("clearmsgbox")
            ClearFiles()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs msg through two StringHelper replacements; on an exception it returns whatever was
    ''' replaced so far.
    ''' </summary>
    Private Function ReplaceMessage(msg As String)
        Try
            msg = StringHelper.ReplaceAmpLT(msg)
            msg = StringHelper.ReplaceAmpGT(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Handles escape key from details
    ''' </summary>
    Private Sub TicketDetail_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ' If the close validator refuses, the Esc key is suppressed and the tab stays
                    ' open.
                    If CanCloseMe() = False Then
                        e.SuppressKeyPress = True
                    Else
                        CloseForm()
                        e.Handled = False
                    End If
                Case Else

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the close-tab validator and records _isClosingByEsc only when closing is allowed; an
    ''' exception returns True, which allows the close.
    ''' </summary>
    Private Function CanCloseMe(Optional isClosingByEsc As Boolean = True) As Boolean
        Try
            Dim vargs As New ValidateEventArgs
            TicketDetail_CloseTabValidator(vargs)
            If vargs.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return vargs.IsValid
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes and disposes the view; the tab itself is removed only in the default view.
    ''' </summary>
    Public Sub CloseForm()
        Try
            Me.Close()
            Dispose(True)
            If _defaultView Then
                CloseTab()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The submit label names the next status: O or P gives "Submit Pending", H gives "Submit
    ''' Closed", anything else plain "Submit", each passed through ChangeLanguageForText.
    ''' </summary>
    Private Sub ChangeStatusInSubmit()
        Try
            Dim btnText As String = String.Empty
            Select Case _currentStatus
                Case "O", "P"
					btnText = String.Format(ChangeLanguageForText("Submit") & " {0}", ChangeLanguageForText("Pending"))
                Case "H"
					btnText = String.Format(ChangeLanguageForText("Submit") & " {0}", ChangeLanguageForText("Closed"))
                Case Else
					btnText = ChangeLanguageForText("Submit")
            End Select
            ChangeStatusInSubmit(btnText)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the given label text into the page's submit button.
    ''' </summary>
    Private Sub ChangeStatusInSubmit(status As String)
        webTicket.Document.InvokeScript("changeticketstatus", New String() {status})
    End Sub

    Private Sub lblStatus_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ToggleBGColor(DirectCast(sender, Label), True)
    End Sub

    Private Sub lblStatus_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ToggleBGColor(DirectCast(sender, Label), False)
    End Sub

    Private Sub lblStatus_MouseLeave(sender As Object, e As System.EventArgs)
        ToggleBGColor(DirectCast(sender, Label), False)
    End Sub

    ''' <summary>
    ''' Pressed labels get the darker green; MouseUp and MouseLeave restore the normal green.
    ''' </summary>
    Private Sub ToggleBGColor(sender As System.Windows.Forms.Label, isSelected As Boolean)
        Try
            Dim backColor = "#5CB85C"
            If isSelected Then backColor = "#439B43"
            sender.BackColor = System.Drawing.ColorTranslator.FromHtml(backColor)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Does nothing when unchanged; SendStatus must run before the field is updated because it
    ''' reads _currentStatus as the before value.
    ''' </summary>
    Public Sub ChangeStatus(newStatus As String)
        Try
            If newStatus = _currentStatus Then Exit Sub
            SendStatus(newStatus)
            _currentStatus = newStatus
            ChangeStatusInSubmit()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    'adding function to undo reply box im the details' tab

    Public Sub undoreplybox()
        Try
            ' Only sets the undodesk flag.
            undodesk = True
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Public Sub MoveToNextTab()
        Try
            ' Asks the host to move on from this view's tab, identified by key.
            DeskModule.PLUGIN_HOST.MoveToNextTab(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub ChangeAssignee(operatorID As String)
        Try
            DeskActions.SendAssignee(_ticketID, operatorID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisplaySubDepartments(departmentID As String)
        Try

            ' A result of Nothing removes the sub-department block; any string, even an empty one,
            ' is displayed.
            Dim html As String = GetSubDepartmentHTML("", departmentID)
            If html Is Nothing Then
                webTicket.Document.InvokeScript("removesubdepartment")
            Else
                webTicket.Document.InvokeScript("displaysubdepartment", New String() {html})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub SendStatus(newStatus As String)
        Try
            Dim sttak As SendTicketStatus = New SendTicketStatus
            sttak.type = "STD"
            sttak.token = DCLIENT.Token
            sttak.ticketid = _ticketID
            ' before is whatever _currentStatus holds at call time.
            sttak.status = New SendTicketStatusType() With {.before = _currentStatus, .after = newStatus}
            DCLIENT.Send(sttak)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the "show previous" link; for example, with _pageNo 2 and ticket T, the id is
    ''' prevmsg_2 and a click calls window.external.ShowMorelog('T', 2).
    ''' </summary>
    Private Function GetShowPreviousMessageLink() As String
        Dim link As String
        Try
            Dim linkID As String = String.Format("prevmsg_{0}", _pageNo)
            Dim imPath As String = DeskModule.PLUGIN_HOST.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
            Dim imPath2 As String = DeskModule.PLUGIN_HOST.GetEmbedImageToSourcePath("dots_loading", "dots_loading_g3", "dots_loading.gif", "dots_loading_g3.gif")

            Dim loadFunction As String = "window.external.ShowMorelog('" & _ticketID & "', " & _pageNo & ")"

            ' {2} is the loading gif, and {1} is the clickable info icon.
            link = String.Format("<div id='{0}' class='previous_message'><img class='load' src='{2}' /><img class='info' onclick=""{3}"" title='{4}' src=""{1}"" style='display:inline' /></div><div class='sep'></div>", linkID, imPath, imPath2, loadFunction, ChangeLanguageForText("Show Previous Messages"))

        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
        Return link
    End Function

    ''' <summary>
    ''' Displays show previous message loader
    ''' </summary>
    Private Sub ShowPrevMessageLoader(pageNo As Int16)
        Try
            If Me.IsDisposed Then Exit Sub
            Dim linkID As String = String.Format("prevmsg_{0}", pageNo)
            webTicket.Document.InvokeScript("showprevmsgloader", New String() {pageNo})
            ' DoEvents pumps pending messages so the loader change reaches the page before the
            ' caller goes on.
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HidePrevMessageLoader(pageNo As Int16)
        Try
            If Me.IsDisposed Then Exit Sub
            Dim linkID As String = String.Format("prevmsg_{0}", pageNo)
            webTicket.Document.InvokeScript("hideprevmsgloader", New String() {pageNo})
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Page numbers below 1 stop paging; for example, _pageNo 1 shows the loader for prevmsg_1,
    ''' then requests page 2.
    ''' </summary>
    Public Sub RequestMoreMessages()
        Try
            If Me._pageNo < 1 Then Exit Sub
            ' The loader is shown for the current page before the number is incremented, so
            ' HidePrevMessageLoader must be given that earlier number.
            ShowPrevMessageLoader(_pageNo)
            _pageNo += 1
            Dim moremsg As SendMoreMessages = New SendMoreMessages
            moremsg.type = "GREP"
            moremsg.token = DCLIENT.Token
            moremsg.ticketid = _ticketID
            moremsg.srctype = _src
            moremsg.pageno = _pageNo
            DCLIENT.Send(moremsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Function InsertReplyBox(msg As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True)
        Try
            BeginInvoke(CType(Sub()
                              End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function ShowOboReplyError(msg As String)
        Try
            BeginInvoke(CType(Sub()
                              End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

End Class
