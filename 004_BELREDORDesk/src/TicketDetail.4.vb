Imports System.IO
Imports System.Text
Imports BELREDOR.Common
Imports OM.Packet
Imports Microsoft.VisualBasic.ControlChars

Partial Public Class TicketDetail
    Inherits Plugin.Details

#Region " Windows Form Designer generated code "

#End Region

#Region " Variable Declarations "

#End Region

#Region " Parse Response "

    ''' <summary>
    ''' Reads the "from" and "os" values and the "pgDet" list from the response, then fills the
    ''' system-details and recent-pages areas of the page through its script functions. Each script
    ''' call runs only after the Try begins, so any failure is logged and the remaining calls are
    ''' skipped.
    ''' </summary>
    Public Sub ParseVisitorDetails(ByVal response As Object)
        Try
            Dim from As String = ModCommon.GetVal(response, "from")
            Dim os As String = ModCommon.GetVal(response, "os")
            Dim pgDet As Object
            Dim unum As String
            Dim pages As New List(Of String)
            pgDet = ModCommon.GetVals(response, "pgDet")

            ' The image folder sits beside the running executable, under Images\Desk.
            Dim imgfolderPath As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Images\Desk")

            ' The folder path is turned into an absolute file URI so the page can load local
            ' images by URL. Apostrophes are then passed through ConvertApostrophe, because the
            ' result is inserted into markup and script.
            Dim imgSrcPath As String = Plugin.Func.ConvertApostrophe(New Uri(imgfolderPath, True).AbsoluteUri)

            ' Image file names are the raw field values plus ".png". For example, "from" = "X"
            ' gives "<folder uri>/X.png", and the "os" value is handled the same way.
            Dim browserImg As String = String.Format("{0}/{1}.png", imgSrcPath, from)
            Dim osImg As String = String.Format("{0}/{1}.png", imgSrcPath, os)

            ' System details are added only when the image folder exists on disk. Otherwise the
            ' system-details area is left as it is.
            If IO.Directory.Exists(imgfolderPath) Then
                Me.webTicket.Document.InvokeScript("addsystemdetails", New String() {browserImg, osImg})
            End If

            ' The recent-pages area is always hidden first. Entries are added back only when
            ' "pgDet" is present, so a response without it leaves the area hidden.
            Me.webTicket.Document.InvokeScript("hiderecentpages")

            If pgDet IsNot Nothing Then
                For Each pgDetj As Object In pgDet
                    unum = ModCommon.GetVal(pgDetj, "url")
                    ' Each page is sent twice: the full URL, and the shortened display form from
                    ' GetVisitingDisplayUrl.
                    Me.webTicket.Document.InvokeScript("addrecentpage", New String() {unum, GetVisitingDisplayUrl(unum)})
                Next

            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a status change pushed by the server. Only the "tostatus" value decides what
    ''' happens.
    ''' </summary>
    Private Sub ParseTicketStatusNotification(ByVal response As Object)
        Try
            Dim fStatus As String = ModCommon.GetVal(response, "fromstatus")
            Dim tStatus As String = ModCommon.GetVal(response, "tostatus")

            ' An empty target status, or one equal to the status already held in _currentStatus,
            ' is ignored. Repeated notifications therefore do not re-run the submit and dropdown
            ' updates.
            If String.IsNullOrEmpty(tStatus) OrElse _currentStatus = tStatus Then
                Return
            End If
            ' _currentStatus is set before the two updates below run, so they see the new status.
            _currentStatus = tStatus

            ChangeStatusInSubmit()
            Me.UpdateStatusInDropdown()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseChatClose(ByVal response As Object)
        Try
            ' Appends a fixed alert line to the end of the message list.
            AppendHtml("<div class='msg_alertstatus_main'><span class='msg_alertstatus'>Visitor has left the chat</span></div>")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides both visitor areas that ParseVisitorDetails fills.
    ''' </summary>
    Private Sub HideVisitorPagesAndConnections()
        Try
            Me.webTicket.Document.InvokeScript("hidesystemdetails")
            Me.webTicket.Document.InvokeScript("hiderecentpages")

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shortens a page URL to "." followed by its path and query. For example, a URL with path /a/b
    ''' and query ?x=1 becomes "./a/b?x=1", and a bare host gives "./".
    ''' </summary>
    Private Function GetVisitingDisplayUrl(ByVal url As String) As String
        Try
            ' A relative or malformed URL makes the Uri constructor throw. The exception is logged
            ' and the input string is returned unchanged.
            Dim currentUri As New Uri(url)
            If Not String.IsNullOrEmpty(currentUri.PathAndQuery) Then
                url = String.Format(".{0}", currentUri.PathAndQuery)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return url
    End Function

#End Region

#Region " Html Functions "

    ''' <summary>
    ''' Rebuilds the whole ticket view from the server detail. The order is: clear, header, subject,
    ''' messages, followers, tags, then paging, chat tab and colours. The header and messages depend
    ''' on the cleared page, so ClearHtml has to run first.
    ''' </summary>
    Private Sub LoadTicketDetail(ByVal tDetail As ServerTicketDetail)
        Try
            ' ClearHtml also empties _unreadMessageIds, so unread tracking starts again with each
            ' reload.
            ClearHtml()

            AddHeader(GetTicketHeader(tDetail))

            AddSubject(tDetail.Subject)

            ' On later pages, the loader belonging to the previous page number is hidden. For
            ' example, when _pageNo is 3, the loader for page 2 is hidden.
            If _pageNo > 1 Then

                HidePrevMessageLoader(_pageNo - 1)
            End If

            AppendHtml(GetTicketChatMessages(tDetail.Reply))

            AddFollowers(tDetail)

            AddTags(tDetail.Tags)

            AddContactTags(tDetail.ContactTags)


            If tDetail.Reply.Count > 0 Then

                ' The id of the first reply is kept in _firstMessageID, which marks the start of
                ' the messages shown.
                _firstMessageID = tDetail.Reply(0).Id

                ' The "show previous" link is inserted only when at least 4 replies arrived. The
                ' page script is then asked to click it automatically for the current page number,
                ' so 3 or fewer replies show no link.
                If tDetail.Reply.Count >= 4 Then
                    InsertHtml(GetShowPreviousMessageLink())
                    Me.webTicket.Document.InvokeScript("autoclickprevmsg", New String() {_pageNo})
                End If

            End If

            Me.CheckVisitorOnline()

            ' When a chat exists for this ticket, the chat reply tab "C" is selected. The page is
            ' told, as a bit, whether this ticket is both the active detail and the active window.
            If DCLIENT.CheckChatTicketExists(_ticketID) Then
                Dim isCurrentActive As Boolean = False

                If PLUGIN_HOST.IsActivePluginInDetail(_ticketID) AndAlso PLUGIN_HOST.IsActivePluginWindow(Me.Handle) Then
                    isCurrentActive = True
                End If

                Me.webTicket.Document.InvokeScript("selectreplytab", New String() {"C", Func.CBit(isCurrentActive)})
                ' The tab choice is recorded in LastManualSelectTab, as if the user had picked it.
                Me.LastManualSelectTab = "C"
            End If

            SetVisitorHeader(tDetail)

            SetTemplateColor()

            PLUGIN_HOST.ResetMoveTabNotification()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the header markup built by GetTicketHeader to the page's header script.
    ''' </summary>
    Private Sub AddHeader(ByVal msg As String)
        Try
            Me.webTicket.Document.InvokeScript("addheader", New String() {msg})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddSubject(ByVal msg As String)
        Try
            Me.webTicket.Document.InvokeScript("addsubject", New String() {msg})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds markup at the end of the message area. InsertHtml below uses the page's separate
    ''' "inserthtml" script instead.
    ''' </summary>
    Private Sub AppendHtml(ByVal msg As String)
        Try
            Me.webTicket.Document.InvokeScript("appendmsg", New String() {msg})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub InsertHtml(ByVal msg As String)
        Try
            Me.webTicket.Document.InvokeScript("inserthtml", New String() {msg})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub TestHTML()
        Console.WriteLine(Me.webTicket.Document.Body.InnerHtml)

    End Sub

    Private Sub ClearHtml()
        Try
            Me.webTicket.Document.InvokeScript("clearmsg")
            _unreadMessageIds.Clear()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles keyboard shortcuts that use Ctrl inside the browser control. Setting keyCode to 0
    ''' cancels the browser's own handling of the key, which is done only when the shortcut is taken
    ''' over here.
    ''' </summary>
    Private Sub WebBrowser_keydown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            If pEvtObj.ctrlKey Then
                Select Case pEvtObj.keyCode
                    Case Keys.Tab
                        ' Ctrl+Tab switches host tabs only when the reply box is not focused. When
                        ' it is focused, the key is left to the browser. The script's result is
                        ' compared with False as an Object.
                        If Me.webTicket.Document.InvokeScript("isfocusreplybox") = False Then
                            PLUGIN_HOST.MoveToNextTab()

                            pEvtObj.keyCode = 0
                        End If

                    Case Keys.F
                        ' Ctrl+F is always taken over: the browser's own find is cancelled and the
                        ' page's search box is toggled instead.
                        pEvtObj.keyCode = 0
                        Me.webTicket.Document.InvokeScript("togglesearchbox", New String() {1})

                    Case Keys.V
                        ' Ctrl+V is handled by PasteMessage only while the reply box has focus.
                        ' Anywhere else the normal paste goes ahead.
                        If Me.webTicket.Document.InvokeScript("isfocusreplybox") = True Then
                            PasteMessage()
                            pEvtObj.keyCode = 0
                        End If

                End Select

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reapplies the template colours, the style sheet and the background colour after a theme
    ''' change, with form layout suspended.
    ''' </summary>
    Private Sub OnThemeChange()
        Me.SuspendLayout()

        Try
            SetTemplateColor()

            AppendStyleSheet()

            Call SetBGColor()


        Catch ex As Exception
            Func.LogData(ex)
        End Try

        ' ResumeLayout sits outside the Try, so layout resumes even when one of the theme steps
        ' fails and is logged.
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Detects a click that follows a double-click. If it comes within 600 ms at exactly the same
    ''' client point, the clicked element's whole text is selected, which gives triple-click
    ''' selection.
    ''' </summary>
    Private Function WebTicket_mouseclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            If _isDoubleClicked Then

                Dim dif As TimeSpan = Now - _doubleClickTime

                ' The position must match exactly. For example, a double-click at (40,12) followed
                ' by a click at (41,12) does not select the element's text.
                If dif.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then
                    SelectElemntText(pEvtObj.srcElement)

                End If
            End If
            ' The flag is cleared on every click, so only the first click after a double-click is
            ' checked.
            _isDoubleClicked = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Records the time and point of a double-click for WebTicket_mouseclick, then expands the
    ''' current selection to the word under the pointer.
    ''' </summary>
    Private Function WebTicket_mousedoubleclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            ' When the browser control is already disposed, the message handler is removed and
            ' nothing else is touched.
            If Me.webTicket.IsDisposed Then
                RemoveMessageHandler()
                Return Nothing
            End If

            _isDoubleClicked = True
            _doubleClickTime = Now

            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)

            ' A text range is taken from the document's current selection through the MSHTML
            ' interfaces.
            Dim elementRange As mshtml.IHTMLTxtRange = CType(CType(Me.webTicket.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)


            If Not elementRange.text Is Nothing Then
                ' The range is moved to the clicked point and widened to a whole word before it is
                ' selected.
                elementRange.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
                elementRange.expand("word")
                elementRange.[select]()
            End If

            ' Selection-change handling runs after the word is selected, so it sees the new
            ' selection.
            webticketselectionchange()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies the background colour using the current template's dark-theme flag and its active
    ''' and inactive popup colours, with an empty last argument.
    ''' </summary>
    Public Overloads Sub SetBGColor()
        Call MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

#End Region

#Region " Event Handles"

    ''' <summary>
    ''' Tears down the ticket window in order. The message handler is removed first, then the ticket
    ''' is dropped from the desk collection by Key, listeners are told it closed, and any open HTML
    ''' view form is closed.
    ''' </summary>
    Private Sub TicketDetail_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveMessageHandler()

            CollectionHelper.DeleteDesk(Key)
            EventHandlers.RaiseClosedTicket(Key)
            CloseViewHtmlForm()

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

#End Region

#Region " More Functions - HTML "

    ''' <summary>
    ''' Builds the header markup: the tab-switch control, the sender's name and email, the ticket
    ''' code, the follower, department, sub-department, product and tag pickers, an optional close
    ''' icon, an optional merge icon, the assignee picker and the status picker. If an exception
    ''' occurs, it is logged and the markup built so far is returned.
    ''' </summary>
    Private Function GetTicketHeader(ByVal tDetail As ServerTicketDetail) As String
        Dim sb As New StringBuilder()
        ' The images are resolved before the Try, so a failure here is not caught by this
        ' function's handler.
        Dim headerImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.desk33, "desk33.png", True)

        ' Each host image call takes a pair of resources, one for the light theme and one for the
        ' dark theme. The hover image uses a single red resource.
        Dim switchTabNotificationImage As String = PLUGIN_HOST.GetEmbedImageToSourcePath("double_arrow_18b", "double_arrow_18w", "double_arrow_18b.png", "double_arrow_18w.png")

        Dim closeImage As String = PLUGIN_HOST.GetEmbedImageToSourcePath("close_18_light", "close_18_dark", "close_18_light.png", "close_18_dark.png")
        Dim closeImageHover As String = PLUGIN_HOST.GetEmbedImageToSourcePath("close_18_red", "close_18_red.png")


        Try
            With sb

                .Append(Func.GetMoveTabHtml(switchTabNotificationImage, ChangeLanguageForText("Switch Tab")))

                .AppendFormat("<div class='header-image pull-left'><img src='{0}'></div>", headerImage)

                .Append("<div class='pull-left ticket-header-name'>")
                .Append("<div>")
                .Append("<span draggable='false' class='avatar avatar_28'></span>")
                .Append("<i draggable='false'  class='ustatus offline'></i>")
                ' The sender's name and email are HTML-encoded before insertion. The email is
                ' wrapped in escaped angle brackets so it shows as <address>.
                .AppendFormat("<span id='fname' class='header-name'>{0}</span>", System.Net.WebUtility.HtmlEncode(tDetail.From.Name))
                .AppendFormat("<span class='header-email'>&lt;{0}&gt;</span>", System.Net.WebUtility.HtmlEncode(tDetail.From.Email))
                .Append("</div>")
                .Append("<div class='ticket-header-id pull-left'>")
                ' Clicking the ticket code passes its innerHTML to the host's CopyTicketCode
                ' through window.external.
                .AppendFormat("<span id='ticketcode' class='pull-left' onclick='window.external.CopyTicketCode(this.innerHTML)' title='{1}' style='cursor:default;'>{0}</span>", tDetail.TicketCode, ChangeLanguageForText("Click here to copy"))

                .Append(GetFollowersHTML(tDetail))

                .Append(GetDepartmentHTML(tDetail))

                .Append(GetSubDepartmentHTML(tDetail.DepartmentId, tDetail.DepartmentParentId))

                .Append(GetProductHTML(tDetail))


                .Append(GetTagsHTML(tDetail))


                .Append("</div>")
                .Append("</div>")

                .Append("<div class='header-icons pull-right'>")

                .Append("<ul>")

                ' The close icon is added only in the host's default view, and swaps to the red
                ' image on hover.
                If PLUGIN_HOST.GetDefaultView Then
                    .AppendFormat("<li onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='window.external.CloseMe()'>", closeImageHover, closeImage)
                    .AppendFormat("<img title='{1}' src='{0}'>", closeImage, ChangeLanguageForText("Close"))
                    .Append("</li>")
                End If


                .Append("</ul>")

                .Append("</div>")

                .Append("<div class='pull-right ticket-header-status'>")

                ' The merge icon is shown only when the ticket has other tickets counted against
                ' it.
                If (tDetail.OtherTicketCount > 0) Then
                    .Append(GetMergeIcon(tDetail))
                End If

                .Append(GetAssigneeDropdown(tDetail))

                .Append("<div class='dropdown pull-left'>")
                ' The status button's CSS class and label both come from the current status code.
                .AppendFormat("<button class='btn btn-xs dropdown-toggle dropdown-status {0}' type='button' onclick='javascript: showackusers(""status"", 23);'>", HtmlHelper.GetTicketTypeClass(tDetail.Status))
                .Append(ChangeLanguageForText(HtmlHelper.ConvertTicketTypeToDescription(tDetail.Status)))
                .Append("<span class='caret'></span>")
                .Append("</button>")

                .Append("<div class='popover-container right'>")
                .Append("<div class='popover left' id='au_status' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                ' Each status entry passes its translated label, its one-letter code and its
                ' button class to updatestatusandsubmit. The codes are O Open, P Progress, H
                ' Pending, C Closed, S Spam and T Trash.
                .AppendFormat("<li class='popover-item'><a href='javascript:updatestatusandsubmit(""{0}"", ""{1}"",""btn-open"");'>{0}</a></li>", ChangeLanguageForText("Open"), "O")
                .AppendFormat("<li class='popover-item'><a href='javascript:updatestatusandsubmit(""{0}"", ""{1}"",""btn-progress"");'>{0}</a></li>", ChangeLanguageForText("Progress"), "P")
                .AppendFormat("<li class='popover-item'><a href='javascript:updatestatusandsubmit(""{0}"", ""{1}"",""btn-pending"");'>{0}</a></li>", ChangeLanguageForText("Pending"), "H")
                .AppendFormat("<li class='popover-item'><a href='javascript:updatestatusandsubmit(""{0}"", ""{1}"",""btn-closed"");'>{0}</a></li>", ChangeLanguageForText("Closed"), "C")
                .AppendFormat("<li class='popover-item'><a href='javascript:updatestatusandsubmit(""{0}"", ""{1}"",""btn-spam"");'>{0}</a></li>", ChangeLanguageForText("Spam"), "S")
                .AppendFormat("<li class='popover-item'><a href='javascript:updatestatusandsubmit(""{0}"", ""{1}"",""btn-trash"");'>{0}</a></li>", ChangeLanguageForText("Trash"), "T")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                .Append("</div>")

            End With
        Catch ex As Exception
            Func.LogData(ex)

        End Try

        Return sb.ToString()

    End Function


    ''' <summary>
    ''' Builds the assignee picker. The toggle shows the assignee's photo tag, and the popover body
    ''' comes from StringHelper.
    ''' </summary>
    Private Function GetAssigneeDropdown(ByVal tDetail As ServerTicketDetail) As String
        Dim sb As New StringBuilder()

        Dim assigneeName As String = String.Empty

        Try
            With sb
                .Append("<div class='dropdown pull-left assignee'>")

                If Not String.IsNullOrEmpty(tDetail.Assignee) Then

                    ' The photo tag is looked up only for a non-empty assignee id.
                    assigneeName = ModCommon.GetUserPhotoImageTag(OperatorCollections.GetOperator(tDetail.Assignee))
                End If

                ' An empty assignee, or an empty photo tag, is shown as "-".
                If String.IsNullOrEmpty(assigneeName) Then
                    assigneeName = "-"

                End If

                .AppendFormat("<div class='dropdown-toggle assignee-name' onclick='javascript: showackusers(""assignee"", 0);'>{0}</div>", assigneeName)

                .Append("<div class='popover-container right'>")
                .Append(StringHelper.GetAssigneeDropdown(tDetail.Assignee))
                .Append("</div>")

                .Append("</div>")

            End With
        Catch ex As Exception
            Func.LogData(ex)

        End Try

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Builds the top-level department picker. The toggle shows the name looked up for the parent
    ''' department id. The list offers "All" with id "-1", followed by each department whose
    ''' Parent_Id is "" or "0".
    ''' </summary>
    Private Function GetDepartmentHTML(ByVal tDetail As ServerTicketDetail) As String
        Dim sb As New StringBuilder()
        Dim dep_image_pat As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.department, "department.png", True)
        Dim dep_image_sel_pat As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.department_blue, "department_blue.png", True)


        Dim departmentname As String = DepartmentCollections.GetDepartmentName(tDetail.DepartmentParentId)

        Try
            ' When the ticket's department is a sub-department, the shown name is taken instead
            ' from the parent department object.
            If DepartmentCollections.CheckSubDepartment(tDetail.DepartmentId) Then

                departmentname = DepartmentCollections.GetDepartment(tDetail.DepartmentParentId).DepartmentName

            End If

            With sb
                .Append("<div id='my-department' class='my-deartment pull-left'>")
                ' The hover swaps the icon to its blue form, and mouseout restores the plain icon.
                .AppendFormat("<div class='dropdown-toggle my-deartment-name' onclick='javascript: showackusers(""department"", 0);'><img  draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,""{2}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' src=""{0}"" /><span class='department-name'>{1}</span></div>", dep_image_pat, departmentname, dep_image_sel_pat)

                .Append("<div class='popover-container left'>")
                .Append("<div class='popover' id='au_department' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                .Append("<li class='popover-item'><a href='javascript:changedepartment(""-1"",""All"");'>All</a></li>")
                For Each department As DeskDepartment In DepartmentCollections.GetDepartments

                    If department.Parent_Id.Equals("") OrElse department.Parent_Id.Equals("0") Then
                        .AppendFormat("<li class='popover-item'><a href='javascript:changedepartment(""{0}"",""{1}"");'>{1}</a></li>", department.ID, department.DepartmentName)
                    End If


                Next

                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")


            End With

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the sub-department picker for the parent's children. When there are no children, Exit
    ''' Function returns Nothing, and appending that to the header adds no markup.
    ''' </summary>
    Private Function GetSubDepartmentHTML(ByVal departmentid As String, ByVal departmentparentid As String) As String


        Dim sb As New StringBuilder()
        Dim subdep_image_pat As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.subdepartment, "subdepartment2.png", True)
        Dim subdep_image_sel_pat As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.subdepartment_blue, "subdepartment_blue3.png", True)


        Dim departmentname As String = DepartmentCollections.GetDepartmentName(departmentid)
        Dim subdepartmentlist As New List(Of DeskDepartment)
        Dim newDepartmentId As String = ""

        Try
            ' Children are loaded only when a parent id is given. For example, department "12"
            ' under parent "3" lists the children of "3", with "12" as the current entry.
            If Not departmentparentid.Equals("") Then
                subdepartmentlist = DepartmentCollections.GetSubDepartments(departmentparentid)
                newDepartmentId = departmentid
            End If

            ' An empty department id means no sub-department is chosen. The toggle reads "All",
            ' and the current id becomes "-1", which matches none of the children.
            If departmentid.Equals("") Then
                departmentname = "All"
                newDepartmentId = "-1"
            End If

            If subdepartmentlist.Count <= 0 Then
                Exit Function
            End If

            With sb
                .Append("<div id='sub-department' class='sub-department pull-left'>")
                .AppendFormat("<div class='dropdown-toggle mysub-department-name' onclick='javascript: showackusers(""subdepartment"", 0);'><img  draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,""{2}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' src=""{0}"" /><span class='sub-department-name'>{1}</span></div>", subdep_image_pat, departmentname, subdep_image_sel_pat)
                .Append("<div class='popover-container left'>")
                .Append("<div class='popover' id='au_subdepartment' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")

                ' The current sub-department is listed first, but only when one is set.
                If Not departmentid.Equals("") Then
                    .AppendFormat("<li class='popover-item'><a href='javascript:changesubdepartment(""{0}"",""{1}"");'>{1}</a></li>", newDepartmentId, departmentname)
                End If

                For Each subdepartment As DeskDepartment In subdepartmentlist

                    ' Children other than the current one are listed after it. With current "12",
                    ' the list is 12 first, then each sibling except 12.
                    If Not newDepartmentId = subdepartment.ID Then
                        .AppendFormat("<li class='popover-item'><a href='javascript:changesubdepartment(""{0}"",""{1}"");'>{1}</a></li>", subdepartment.ID, subdepartment.DepartmentName)
                    End If

                Next

                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

            End With

        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return sb.ToString
    End Function


    ''' <summary>
    ''' Builds the product picker. The toggle shows the product's name, and the popover lists every
    ''' product with its id and name for changeproduct.
    ''' </summary>
    Private Function GetProductHTML(ByVal tDetail As ServerTicketDetail) As String

        Dim sb As New StringBuilder()
        Dim prod_image_pat As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.products_12, "products_12.png", True)
        Dim prod_image_pat_sel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.products_12_sel, "products_12_sel.png", True)

        Dim prodName As String = String.Empty

        Try
            ' The product name is looked up only for a non-empty product id.
            If Not String.IsNullOrEmpty(tDetail.ProductId) Then
                prodName = ProductCollections.GetProductName(tDetail.ProductId)
            End If


            ' An empty id, or a name that could not be found, shows the translated "None".
            If String.IsNullOrEmpty(prodName) Then
                prodName = ChangeLanguageForText("None")
            End If

            With sb
                .Append("<div class='my-product pull-left'>")
                .AppendFormat("<div class='dropdown-toggle my-product-name' onclick='javascript: showackusers(""product"", 0);'><img draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,""{2}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{0}"");' src=""{0}"" /><span class='product-name'>{1}</span></div>", prod_image_pat, prodName, prod_image_pat_sel)

                .Append("<div class='popover-container left'>")
                .Append("<div class='popover' id='au_product' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")

                For Each product As DeskProduct In ProductCollections.GetProducts()
                    .AppendFormat("<li class='popover-item'><a href='javascript:changeproduct(""{0}"",""{1}"");'>{1}</a></li>", product.ID, product.Name)
                Next

                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

            End With

        Catch ex As Exception
            Func.LogData(ex)

        End Try

        Return sb.ToString()
    End Function
#End Region

End Class
