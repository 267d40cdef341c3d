' Builds the meeting and reminder detail view inside the webMeeting browser control and reacts to
' its key, mouse and resize events. Markup is assembled in StringBuilders and handed to page
' script functions through InvokeScript, so the page must already hold those functions;
' BrowserControlDocumentWrite and AssignStyleSheet supply the document, script and styles.
' EditValues and EditNewTaskValues set the instance fields (_serverMeetingID, _reminderType, Key
' and the defaults) that SetHeaderTitle and the load routines read later. Most methods catch
' exceptions and pass them to LogData, so a failure can leave the view partly updated instead of
' stopping the caller.
Imports BELREDOR.Common.HtmlCode
Imports DDay.iCal
Imports OM.Packet.ProjectTaskClients
Imports System.Runtime.InteropServices
Imports BELREDOR.Common.Tabs
Imports OM.Packet.Reminder.ReminderClients.Reminder
Imports BELREDOR.Common
Imports BELREDOR.Common.CalendarJS.JSCalendarControl
Imports System.Windows.Forms.HtmlElement
Imports BELREDOR.Leave.Admin
Imports System.Windows.Forms.HtmlDocument
Imports System.Threading
Imports System.Text
Imports BELREDOR.User
Imports OM.Packet.User
Imports OM.Packet.ProjectTaskClients.ProjectTask
Imports mshtml

Partial Public Class AddMeeting
    Inherits BELREDOR.Plugin.Details

#Region "Set toggleediteventicon"
    ''' <summary>
    ''' Converts the flag with CBit and sends it as the only argument of the page's
    ''' toggleediteventicon function; ShowReminderEventDisplay calls this as its last step, passing
    ''' its edit-permission flag.
    ''' </summary>
    Private Sub ToggleEditEventIcon(ByVal val As Boolean)
        Try
            webMeeting.Document.InvokeScript("toggleediteventicon", New String() {CBit(val)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Show Event display HTML"
    ''' <summary>
    ''' Replaces the page content with a read-only summary of a reminder. The title row appears only
    ''' when the title is non-empty, the date row always, the repeat, user, details and comment rows
    ''' only when they have content, and a Close button ends the table. Title and details are
    ''' HTML-encoded here, but followersHtml is inserted as given, so callers must pass ready-made
    ''' markup.
    ''' </summary>
    Private Sub ShowReminderEventDisplay(ByVal dtoReminder As BELREDOR.OMDB.DTO.Reminder,
                                         Optional ByVal followersHtml As String = "",
                                         Optional ByVal haveEditPermission As Boolean = True)
        Try
            Dim strBuilder As New System.Text.StringBuilder
            Dim eventTitle As String, eventDate As String, typeDetailCaption As String
            Dim strComment As String = String.Empty
            Dim eventDetail As String = String.Empty
            ' Embeds the edit icon image, with the resource and file name picked through
            ' ModRemind, before the display is built.
            HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("edit2", "edit1"),
                                    ModRemind.GetTemplateValue("edit2.png", "edit1.png"), True)
            ' Switches the page into display mode before any markup is sent, so
            ' seteventdisplayhtml below fills a view that is already visible.
            webMeeting.Document.InvokeScript("toggleeventdisplay", New String() {1}) 'Show Event display
            ' "Details" is the default caption of the details row; only types 2 and 3 replace it
            ' below.
            typeDetailCaption = ModRemind.ChangeLanguageForText("Details")
            eventTitle = System.Net.WebUtility.HtmlEncode(dtoReminder.Title)
            eventDate = ReminderActions.GetTimeFirstDateFormat(dtoReminder.ReminderTime)

            ' Type is compared as text. Only "2" and "3" change the details caption (Application
            ' or Website), and only "4", "5" and "6" set strComment, which adds a full-width note
            ' row at the end of the table; any other value leaves both defaults in place.
            Select Case dtoReminder.Type
                Case "0", "1"
                    ' Title
                    ModRemind.ChangeLanguageForText("Reminder")
                    ModRemind.ChangeLanguageForText("Title")
                Case "2"
                    ModRemind.ChangeLanguageForText("Run Application")
                    ModRemind.ChangeLanguageForText("Application")
                    typeDetailCaption = ModRemind.ChangeLanguageForText("Application")
                Case "3"
                    ModRemind.ChangeLanguageForText("Open Website")
                    ModRemind.ChangeLanguageForText("Website")
                    typeDetailCaption = ModRemind.ChangeLanguageForText("Website")
                Case "4"
                    ModRemind.ChangeLanguageForText("Log off Computer")
                    strComment = ModRemind.ChangeLanguageForText("This Option automatically log off your computer after remind you 10 seconds by the time you specified")
                Case "5"
                    ModRemind.ChangeLanguageForText("Shut down Computer")
                    strComment = ModRemind.ChangeLanguageForText("This Option automatically shut down your computer after remind you 10 seconds by the time you specified")
                Case "6"
                    ModRemind.ChangeLanguageForText("Reboot Computer")
                    strComment = ModRemind.ChangeLanguageForText("This Option automatically reboot your computer after remind you 10 seconds by the time you specified")
            End Select

            ' An empty or missing Details value gives an empty string here, which skips the
            ' details row below.
            eventDetail = System.Net.WebUtility.HtmlEncode(dtoReminder.Details)

            With strBuilder
                ' A fixed outer div and a two-column table hold every row; each row pairs a
                ' translated caption with a bold value label.
                .Append("<div id='calendar-display-view' class='calendar-display-view'>")
                .Append("<table cellspacing='0' cellpadding='10'>")
                'Set title
                If Not String.IsNullOrEmpty(eventTitle) Then
                    .Append("<tr>")
                    .Append("<td width='160px'>")
                    .AppendFormat("<label class='d-caption'>{0}</label>", ModRemind.ChangeLanguageForText("Title"))
                    .Append("</td>")
                    .Append("<td class='d-caption-bold'>")
                    .AppendFormat("<label class='d-caption d-caption-bold d-caption-img nopadding'>{0}</label>", eventTitle)
                    .Append("</td>")
                    .Append("</tr>")
                End If
                'Set date
                .Append("<tr>")
                .Append("<td>")
                ' The date row is written unconditionally, using the time-first format produced by
                ' ReminderActions.
                .AppendFormat("<label class='d-caption'>{0}</label>", ModRemind.ChangeLanguageForText("Date"))
                .Append("</td>")
                .Append("<td class='d-caption-bold'>")
                .AppendFormat("<label class='d-caption d-caption-bold'>{0}</label>", eventDate)
                .Append("</td>")
                .Append("</tr>")

                'Check if repeat
                If Not String.IsNullOrEmpty(dtoReminder.Repeat) Then
                    ' A repeat row needs Repeat to be exactly "1". Repeat_option goes through Val,
                    ' so "3" gives 3 and shows "Every Year", while empty or non-numeric text gives
                    ' 0 and shows "Every Day"; values above 4 match no case, repeatText stays
                    ' empty and no row is added.
                    If dtoReminder.Repeat.Equals("1") Then
                        Dim repeatOption As Short = Val(dtoReminder.Repeat_option)
                        If repeatOption > -1 Then
                            Dim repeatText As String = String.Empty
                            Select Case repeatOption
                                Case 0 : repeatText = ModRemind.ChangeLanguageForText("Every Day")
                                Case 1 : repeatText = ModRemind.ChangeLanguageForText("Every Week")
                                Case 2 : repeatText = ModRemind.ChangeLanguageForText("Every Month")
                                Case 3 : repeatText = ModRemind.ChangeLanguageForText("Every Year")
                                Case 4 : repeatText = ModRemind.ChangeLanguageForText("Every Working Day")
                            End Select
                            If Not String.IsNullOrEmpty(repeatText) Then
                                .Append("<tr>")
                                .Append("<td>")
                                .AppendFormat("<label class='d-caption'>{0}</label>", ModRemind.ChangeLanguageForText("Repeat"))
                                .Append("</td>")
                                .Append("<td class='d-caption-bold'>")
                                .AppendFormat("<label class='d-caption d-caption-bold'>{0}</label>", repeatText)
                                .Append("</td>")
                                .Append("</tr>")
                            End If
                        End If
                    End If
                End If

                ' Remind user if set
                If Not String.IsNullOrEmpty(followersHtml) Then
                    .Append("<tr>")
                    .Append("<td>")
                    .AppendFormat("<label class='d-caption'>{0}</label>", ModRemind.ChangeLanguageForText("User"))
                    .Append("</td>")
                    .Append("<td class='d-caption-bold'>")
                    ' followersHtml is appended without encoding, unlike the title and details
                    ' above.
                    .AppendFormat("<label id='event-followers' class='d-caption d-caption-bold extra-line-height2'>{0}</label>", followersHtml)
                    .Append("</td>")
                    .Append("</tr>")
                End If

                ' Details
                If Not String.IsNullOrEmpty(eventDetail) Then
                    .Append("<tr>")
                    .Append("<td>")
                    .AppendFormat("<label class='d-caption'>{0}</label>", typeDetailCaption)
                    .Append("</td>")
                    .Append("<td class='d-caption-bold'>")
                    .AppendFormat("<label class='d-caption d-caption-bold extra-line-height'>{0}</label>", eventDetail)
                    .Append("</td>")
                    .Append("</tr>")
                End If

                ' strComment is set only for types 4 to 6, so for those types the table ends with
                ' a row explaining the automatic log off, shut down or reboot.
                If Not String.IsNullOrEmpty(strComment) Then
                    .Append("<tr>")
                    .Append("<td colspan='2' class='d-caption d-combine'>")
                    .AppendFormat("<label class='caption'>{0}</label>", strComment)
                    .Append("</td>")
                    .Append("</tr>")
                End If
                .Append("</table>")

                .Append("<div class='input-row button-row column-100'>")
                ' The button's onclick calls window.external.CloseMe, which the browser routes to
                ' the ObjectForScripting assigned in BrowserControlDocumentWrite.
                .AppendFormat("<button tabindex='16' title='Close Alt + C' class='btn btn-xs btn-secondary pull-right' id='b-cancel' onclick='javascript: window.external.CloseMe();'>{0}</button>", ModRemind.ChangeLanguageForText("Close"))
                .Append("</div>")
                .Append("</div>")

            End With

            ' Header title and tab image are refreshed before the new display markup is pushed to
            ' the page.
            SetHeaderTitle()
            webMeeting.Document.InvokeScript("seteventdisplayhtml", New String() {strBuilder.ToString})

            ToggleEditEventIcon(haveEditPermission)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Picks the header title from _serverMeetingID and _reminderType, then pushes the title and
    ''' header image to the page and the same image and title to the host tab. An ID above zero
    ''' means an existing item named by its type; zero means a new event or task.
    ''' </summary>
    Private Sub SetHeaderTitle()
        Try
            Dim activeTitle As String = String.Empty
            Dim typeName As String
            Dim imgTitle As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_meeting, "tab_meeting.png", True)
            Dim isTitleImage As Boolean
            If _serverMeetingID > 0 Then
                Select Case _reminderType
                    Case 10
                        Dim myUserID As Long = UserServices.GetCurrentUserID
                        ' For type 10 the suffix starts as "Request" and becomes "Notification"
                        ' only when self-approval is allowed, PercentageComplete is not 3 and the
                        ' current user created the item. Duration 1 gives "Time Off" and 2 gives
                        ' "Leave", so a self-approved leave by its creator is titled "Leave
                        ' Notification" before translation.
                        Dim timeOffText As String = "Request"
                        If ReminderActions.CheckSelfApproval(ULeaveSettings, _eventArg) Then
                            If _eventArg.PercentageComplete <> 3 AndAlso _eventArg.CreatedBy = myUserID Then
                                timeOffText = "Notification"
                            End If
                        End If
                        Select Case _eventArg.Duration
                            Case 1 : typeName = "Time Off"
                            Case 2 : typeName = "Leave"
                        End Select
                        activeTitle = ModRemind.ChangeLanguageForText(String.Format("{0} {1}", typeName, timeOffText))
                    Case 7
                        activeTitle = ModRemind.ChangeLanguageForText("Meeting")
                    Case 8, 9
                        activeTitle = ModRemind.ChangeLanguageForText("Task")
                    Case 11
                        ' Type 11 looks up a calendar name by _eventArg.DuplicateGroupChatKey; a
                        ' name of "Work" becomes "Work - Other Calendar", and an empty name leaves
                        ' only the translated "Other Calendar".
                        Dim calNameExtend As String = OtherCalendars.GetCalendarName(_eventArg.DuplicateGroupChatKey)

                        If Not String.IsNullOrEmpty(calNameExtend) Then
                            calNameExtend = String.Format("{0} - {1}", calNameExtend, ModRemind.ChangeLanguageForText("Other Calendar"))
                        Else
                            calNameExtend = ModRemind.ChangeLanguageForText("Other Calendar")
                        End If

                        activeTitle = calNameExtend
                    ' Types 0 to 6 are named here; a type outside 0 to 11 leaves activeTitle
                    ' empty, so the setheadertitle call below is skipped.
                    Case Else
                        Select Case _reminderType
                            Case 0, 1 : activeTitle = ModRemind.ChangeLanguageForText("Reminder")
                            Case 2 : activeTitle = ModRemind.ChangeLanguageForText("Run Application")
                            Case 3 : activeTitle = ModRemind.ChangeLanguageForText("Open Website")
                            Case 4 : activeTitle = ModRemind.ChangeLanguageForText("Log off Computer")
                            Case 5 : activeTitle = ModRemind.ChangeLanguageForText("Shut down Computer")
                            Case 6 : activeTitle = ModRemind.ChangeLanguageForText("Reboot Computer")
                        End Select
                End Select

            Else
                ' The English key is chosen first and translated afterwards, so both "New Event"
                ' and "New Task" go through ChangeLanguageForText.
                activeTitle = "New Event"
                If _reminderType = 8 OrElse _reminderType = 9 Then
                    activeTitle = "New Task"
                End If

                activeTitle = ModRemind.ChangeLanguageForText(activeTitle)
            End If
            ' isTitleImage stays True unless a task of type 8 or 9 was opened from another plugin;
            ' then the header uses the tab_n_task image and the flag becomes False.
            isTitleImage = True
            If IsFromOtherPlugin Then
                If _reminderType = 8 OrElse _reminderType = 9 Then
                    imgTitle = HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_n_task, "tab_n_task.png", True)
                    isTitleImage = False
                End If
            End If
            If Not String.IsNullOrEmpty(activeTitle) Then
                webMeeting.Document.InvokeScript("setheadertitle", New String() {activeTitle})
            End If
            webMeeting.Document.InvokeScript("setheaderimg", New String() {imgTitle})

            ' The host tab is located by Key, which EditValues sets, so it must be assigned before
            ' this runs.
            PHost.ChangeTabImage(Key, imgTitle)
            PHost.ChangeTabTitle(Key, Text, Key, Me)

            SetTabImage()

            ' The action row is toggled only for new items, shown or hidden according to
            ' isTitleImage.
            If _serverMeetingID = 0 Then
                webMeeting.Document.InvokeScript("toggleactionrow", New String() {CBit(isTitleImage)})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the current body markup of the browser to the console.
    ''' </summary>
    Private Sub PrintTask()
        Console.WriteLine(webMeeting.Document.Body.InnerHtml)
    End Sub

#Region "Get HTML for Outlook Calendar Reminder Option"
    ''' <summary>
    ''' Builds the lead-time select for an Outlook calendar item. A non-deleted reminder found by
    ''' taskKey sets the preselected option from the whole minutes between its time and startTime.
    ''' For a 10:00 start and a 9:45 reminder the difference is 15, so the 15-minute option is
    ''' selected. A difference matching none of 5, 15, 30, 60 or 240, or no reminder, selects
    ''' nothing, leaving the first, empty option shown. On an exception it logs and returns Nothing.
    ''' </summary>
    Private Function GetOCReminderOptionHtml(ByVal taskKey As String, ByVal taskName As String, ByVal startTime As System.DateTime) As String
        Try
            Dim strBuilder As New System.Text.StringBuilder

            Dim selectedOption As String = String.Empty
            Dim ocReminder As BELREDOR.OMDB.DTO.Reminder = OMDB.GetReminderByArg1(taskKey)
            Dim resultLength As Integer
            If Not ocReminder Is Nothing Then
                If Not ocReminder.IsDeleted Then
                    ' DateDiff counts whole elapsed minutes from the reminder time to the start
                    ' time, so a reminder after the start gives a negative value that matches no
                    ' option.
                    resultLength = DateDiff(DateInterval.Minute, ocReminder.ReminderTime, startTime)
                    selectedOption = " selected='selected'"
                End If
            End If

            With strBuilder
                ' taskkey, taskname and stime ride on the select as attributes so the page's
                ' ocremindervaluechanged handler can read them; key and name are HTML-encoded
                ' first.
                .AppendFormat("<select id='cboocreminder' tabindex='5' taskkey='{0}' taskname='{1}' stime='{2}' class='form-control lstatus' onchange='ocremindervaluechanged(this);'>", System.Net.WebUtility.HtmlEncode(taskKey), System.Net.WebUtility.HtmlEncode(taskName), ConvertFullDate(startTime))
                .Append("<option value=''></option>")
                .AppendFormat("<option value='5' {1}>5 {0}</option>", ModRemind.ChangeLanguageForText("minutes before"), IIf(resultLength = 5, selectedOption, ""))
                .AppendFormat("<option value='15' {1}>15 {0}</option>", ModRemind.ChangeLanguageForText("minutes before"), IIf(resultLength = 15, selectedOption, ""))
                .AppendFormat("<option value='30' {1}>30 {0}</option>", ModRemind.ChangeLanguageForText("minutes before"), IIf(resultLength = 30, selectedOption, ""))
                .AppendFormat("<option value='60' {1}>1 {0}</option>", ModRemind.ChangeLanguageForText("hour before"), IIf(resultLength = 60, selectedOption, ""))
                .AppendFormat("<option value='240' {1}>4 {0}</option>", ModRemind.ChangeLanguageForText("hour before"), IIf(resultLength = 240, selectedOption, ""))
                .AppendFormat("</select>")
            End With

            Return strBuilder.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the translated "Created by" prefix followed by the encoded name and the date in a
    ''' created-time span; the date uses String.Format's default formatting for the current culture.
    ''' </summary>
    Private Function GetCreatedByHtml(ByVal name As String, ByVal createdDate As DateTime)
        Return String.Format(ModRemind.ChangeLanguageForText("Created by") & " {0}, <span class='created-time'>{1}</span>", System.Net.WebUtility.HtmlEncode(name), createdDate)
    End Function

    ''' <summary>
    ''' Replaces the single assignee shown in the page. For OT tasks or items from a remote server
    ''' only the name is used and the photo is looked up by name, and an empty name does nothing.
    ''' Otherwise an ID of 0 does nothing; a known ID supplies the name and photo, while an unknown
    ''' ID is passed to RequestDeniedUser and the passed ID and name are still added.
    ''' </summary>
    Sub SetAssignee(ByVal assigneeID As Long, Optional ByVal assigneeName As String = "", Optional ByVal source As String = "")
        Try
            Dim strPhotoPath As String = String.Empty
            If IsOTTask(source) OrElse _remoteServerID > 0 Then
                If String.IsNullOrEmpty(assigneeName) Then Exit Sub
                strPhotoPath = UserServices.GetUserPhotoPath(Nothing, assigneeName)
            Else
                If assigneeID = 0 Then Exit Sub
                Dim assignee As UserInfo = UserServices.GetUser(assigneeID)
                If Not assignee Is Nothing Then
                    assigneeID = assignee.UserId
                    assigneeName = assignee.Name
                    strPhotoPath = UserServices.GetUserPhotoPath(assignee, "")
                Else
                    RequestDeniedUser(New Long() {assigneeID}, False)
                End If
            End If
            ' Removing the old entry before adding keeps exactly one assignee in the page list.
            webMeeting.Document.InvokeScript("removeoldassignee")
            webMeeting.Document.InvokeScript("addassigneetolist", New String() {assigneeName, assigneeID, strPhotoPath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Browser write DTO from database"
    ''' <summary>
    ''' Writes the page only when the browser has no document yet, then attaches _meetingScript as
    ''' the scripting object once; repeated calls therefore keep the existing page and object.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webMeeting.Document Is Nothing Then
                ' The body wires key events to onbodykeydown and onbodykeyup, so the page script
                ' must define both.
                Dim docMeeting As String = String.Format("<html><body onkeydown='onbodykeydown(event)' onkeyup='onbodykeyup(event)'>{0}</body></html>", GetMeetingHTML)

                ' The blank page gives a document at once, and the page is written into it (a later
                ' DocumentText load would replace it). With no document the write is skipped, so the
                ' scripting object below is still assigned.
                webMeeting.Navigate("about:blank")
                webMeeting.Document?.Write(docMeeting)

            End If

            ' Assigned only when unset, so any window.external call from the page, such as
            ' CloseMe, reaches _meetingScript.
            If webMeeting.ObjectForScripting Is Nothing Then
                webMeeting.ObjectForScripting = _meetingScript
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Injects the detail styles as a new DOM stylesheet and the detail script as a script element
    ''' in the head, then calls AppendStyleSheet. The document needs a head element, otherwise the
    ''' index fails and the exception is logged.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim stylesheet As IHTMLStyleSheet = wBrowser.Document.DomDocument.createStyleSheet("", 0)

            stylesheet.cssText = HtmlHelper.GetDetailStyles()
            Dim head As System.Windows.Forms.HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)

            Dim s As System.Windows.Forms.HtmlElement = wBrowser.Document.CreateElement("script")
            CType(s.DomElement, IHTMLScriptElement).text = HtmlHelper.GetDetailJS()
            head.AppendChild(s)
            AppendStyleSheet(wBrowser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Any key sets IsEditEvent. Escape closes the form only when CanCloseMe(True) allows it; when
    ''' it refuses, Exit Function returns the default False, while every other path returns True.
    ''' </summary>
    Private Function WebBrowser_keypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            IsEditEvent = True
            Select Case pEvtObj.keyCode
                Case Keys.Escape
                    If Not CanCloseMe(True) Then Exit Function
                    CloseForm(False)
            End Select
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Ctrl+Tab inside the page moves the host to its next tab.
    ''' </summary>
    Private Function WebBrowser_keyup(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            If pEvtObj.ctrlKey = True AndAlso pEvtObj.keyCode = Keys.Tab Then
                PHost.MoveToNextTab()
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Expands the current selection to the whole word under it, reselects it and refocuses the
    ''' active element; exceptions here are ignored without logging.
    ''' </summary>
    Private Function webMeeting_MouseDoubleClick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            Dim mSelection As IHTMLTxtRange = CType(webMeeting.Document.DomDocument, IHTMLDocument2).selection.createRange
            mSelection.expand("word")
            mSelection.select()
            webMeeting.Document.ActiveElement.Focus()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Handles the right button (button 2) only and picks a context menu. On page action 7, an
    ''' assignee-name label inside the "follower" list opens the user-type menu when its searchtype
    ''' is empty, "U" or "M"; otherwise an fpath attribute on the element or its parent opens the
    ''' attachment menu. _activeElement is cleared on every mouse down.
    ''' </summary>
    Private Sub WebBrowser_mousedown(ByVal pEvtObj As IHTMLEventObj)
        Try
            _activeElement = Nothing
            If pEvtObj.button = 2 Then
                Dim hElement As IHTMLElement = pEvtObj.srcElement
                Dim headerElement As IHTMLElement
                ' The page's getactionvalue result goes through Val, so an empty or non-numeric
                ' value becomes 0 and skips the follower case.
                Dim headerID As Double = Val(CStr(webMeeting.Document.InvokeScript("getactionvalue")))
                Select Case headerID
                    Case 7
                        Select Case hElement.className
                            Case "assignee-name"
                                ' The follower entry is two levels above the name label, and the
                                ' list with id "follower" one level above that; the user-type menu
                                ' gets that entry's key as its Tag and is checked for searchtype
                                ' "M".
                                If hElement.parentElement.parentElement.parentElement.id = "follower" Then
                                    headerElement = hElement.parentElement.parentElement
                                    Dim userType As String = String.Empty
                                    If Not headerElement.getAttribute("searchtype", 0) Is Nothing Then
                                        userType = headerElement.getAttribute("searchtype", 0).ToString
                                    End If
                                    If userType = "" OrElse userType = "U" OrElse userType = "M" Then
                                        mnuManagerUser.Checked = userType.Equals("M")
                                        mnuUserType.Tag = headerElement.getAttribute("key", 0).ToString
                                        mnuUserType.Show(webMeeting, New Point(pEvtObj.clientX, pEvtObj.clientY))
                                        Exit Sub
                                    End If
                                End If
                        End Select
                End Select

                Dim strAttachmentPath As String
                strAttachmentPath = hElement.getAttribute("fpath", 0).ToString

                ' When the clicked element has no path, its parent is tried, so a click on a child
                ' of the attachment entry still finds the file.
                If String.IsNullOrEmpty(strAttachmentPath) AndAlso Not hElement.parentElement Is Nothing Then
                    strAttachmentPath = hElement.parentElement.getAttribute("fpath", 0).ToString
                End If

                ' The Tag is cleared first, so no path from an earlier click stays on the
                ' attachment menu.
                mnuAttachment.Tag = String.Empty

                If Not String.IsNullOrEmpty(strAttachmentPath) Then
                    ' All three items are hidden first; a file on disk then shows Open and Open
                    ' Folder, and a missing file shows only Download.
                    mnuAttachmentOpen.Visible = False
                    mnuAttachmentOpenFolder.Visible = False
                    mnuAttachmentDownload.Visible = False
                    mnuAttachment.Tag = strAttachmentPath
                    If System.IO.File.Exists(strAttachmentPath) Then
                        mnuAttachmentOpen.Visible = True
                        mnuAttachmentOpenFolder.Visible = True
                    Else
                        mnuAttachmentDownload.Visible = True
                    End If
                    mnuAttachment.Show(webMeeting, New Point(pEvtObj.clientX, pEvtObj.clientY))

                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes resizes to the page's windowonresize function, but only after the control is created
    ''' and has a document.
    ''' </summary>
    Private Sub webTask_SizeChanged(sender As Object, e As EventArgs) Handles webMeeting.SizeChanged
        Try
            If Not webMeeting.Created Then
                Exit Sub
            Else
                If Not webMeeting.Document Is Nothing Then
                    webMeeting.Document.InvokeScript("windowonresize")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an existing item into this tab. Per-item state is reset first; defaultDate, assignee
    ''' and follower overwrite earlier defaults only when supplied, while pTaskArg and duration
    ''' always do. Types 7 to 10 load through LoadMeeting and fill project users on a pool thread;
    ''' every other type goes through LoadReminder. IsLoaded stays False until loading ends.
    ''' </summary>
    Public Sub EditValues(ByVal meetingID As Long, ByVal source As String, ByVal eventReminderType As Short,
                          Optional ByVal assignee As Long = 0, Optional ByVal follower As Long = 0,
                          Optional ByVal isDirectEdit As Boolean = False, Optional ByVal isFromMonthView As Boolean = False,
                          Optional ByVal defaultDate As String = "", Optional ByVal remoteServerID As Long = 0,
                          Optional ByVal originatedLeave As Boolean = False, Optional ByVal fromOtherPlugin As Boolean = False,
                          Optional ByVal pTaskArg As OTProjectTaskArgs = Nothing, Optional ByVal duration As Long = 0)
        Try
            IsLoaded = False
            ProjectID = 0
            ProjectName = String.Empty
            _parentKey = String.Empty
            _isChatRoom = False
            _isDirectEdit = isDirectEdit
            _isFromMonthView = isFromMonthView
            IsFromOtherPlugin = fromOtherPlugin
            ' The tab is removed from the collection under its old Key before the Key is rebuilt
            ' from the new values, then added back under the new Key; swapping these steps would
            ' leave a stale entry.
            CollectionHelper.DeleteMeeting(Key)
            _serverMeetingID = meetingID
            _reminderType = eventReminderType
            If Not String.IsNullOrEmpty(defaultDate) Then
                _defaultDate = defaultDate
            End If
            If assignee > 0 Then
                _defaultAssignee = assignee
            End If
            If follower > 0 Then
                _defaultFollower = follower
            End If
            _defaultPTaskArg = pTaskArg
            _defaultDuration = duration
            _source = source
            _remoteServerID = remoteServerID
            _isOriginatedLeave = originatedLeave
            ' The key combines the source derived from the type, the meeting ID, the type and the
            ' remote server ID, so the same ID under a different type or server gives a different
            ' tab key.
            Key = BELREDOR.Plugin.TaskActions.MakeTaskKey(ModRemind.ConvertTypeToSource(eventReminderType), CStr(meetingID), CStr(eventReminderType), remoteServerID)
            CollectionHelper.AddMeeting(Key, Me)
            SetName()
            webMeeting.Document.InvokeScript("clearassigneefollowers")
            Select Case eventReminderType
                Case 7, 8, 9, 10
                    LoadMeeting()
                    ' SetProjectUsers runs on a thread-pool thread while the rest of this method
                    ' continues, so it can finish after IsLoaded is set.
                    ThreadPool.QueueUserWorkItem(AddressOf SetProjectUsers)
                Case Else
                    LoadReminder()
            End Select
            ' The tab-selection event carries the server meeting ID, remote server ID and type as
            ' text.
            BELREDOR.Plugin.TaskEventHandlers.RaiseSelectTab(ServerMeetingID, _remoteServerID, CStr(ReminderType))
            IsLoaded = True
            FocusEventName()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a blank new task. Unlike EditValues, assignee and follower are always overwritten,
    ''' even with 0; only defaultDate keeps its earlier value when none is given. The action select,
    ''' assignee list and project header are reset in the page before SetNewTaskValues fills the
    ''' defaults.
    ''' </summary>
    Public Sub EditNewTaskValues(Optional ByVal assignee As Long = 0, Optional ByVal pName As String = "",
                                 Optional ByVal source As String = "", Optional ByVal taskName As String = "",
                                 Optional ByVal description As String = "", Optional ByVal follower As Long = 0,
                                 Optional ByVal parentKey As String = "", Optional ByVal isChatRoom As Boolean = False,
                                 Optional ByVal openParentKey As String = "", Optional ByVal defaultDate As String = "")
        Try
            IsLoaded = False
            _defaultAssignee = assignee
            _defaultTaskName = taskName
            _defaultDescription = description
            _defaultFollower = follower
            _parentKey = parentKey
            _openParentKey = openParentKey
            _isChatRoom = isChatRoom
            If Not String.IsNullOrEmpty(defaultDate) Then
                _defaultDate = defaultDate
            End If
            _source = source
            ProjectName = pName
            ' The action select markup is sent together with "1" as the second argument of
            ' setactionshtml.
            webMeeting.Document.InvokeScript("setactionshtml", New String() {GetActionSelectBoxHtml(), "1"})
            webMeeting.Document.InvokeScript("clearassigneefollowers")
            webMeeting.Document.InvokeScript("setprojectheader", New String() {String.Empty, String.Empty, String.Empty})
            SetProjectHeader("", "")
            SetNewTaskValues()
            IsLoaded = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+S saves through the page's savetask function at most once per elapsed second: DateDiff
    ''' counts whole seconds since the last save. A second press 0.6 seconds later gives 0 and is
    ''' ignored; one 1.2 seconds later gives 1 and saves again.
    ''' </summary>
    Private Sub webTask_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webMeeting.PreviewKeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        If DateDiff(DateInterval.Second, _previewKeyDownTime, Now) <> 0 Then
                            _previewKeyDownTime = Now
                            webMeeting.Document.InvokeScript("savetask", New String() {})
                        End If
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
