' Builds and drives an HTML detail view for meetings, reminders and tasks inside the embedded
' `webMeeting` browser. Content is assembled in Visual Basic with `StringBuilder` and passed to
' page functions through `InvokeScript` (`toggleeventdisplay`, `seteventdisplayhtml`,
' `setheadertitle`, `clearassigneefollowers` and others). `EditValues` and `EditNewTaskValues`
' first reset shared fields such as `_serverMeetingID`, `_reminderType`, `_source`,
' `_remoteServerID` and the `_default*` values, which the loaders, `SetHeaderTitle` and
' `SetAssignee` then read, so those fields must be set before the view is filled. Browser key and
' mouse events are mapped to host tab actions, closing and context menus. `SetProjectUsers` runs
' on the thread pool and returns to the UI thread through `BeginInvoke` before touching the page.
Imports DDay.iCal.Serialization.iCalendar
Imports System.Drawing
Imports System.Collections.Generic
Imports System.IO

Imports System.Text
Imports DDay.iCal
Imports System.Globalization
Imports System.Threading
Imports System.Reflection
Imports BELREDOR.User
Imports BELREDOR.User.UserInfo
Imports BELREDOR.User.UserServices
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports System.Linq
Imports BELREDOR.Leave.Admin
Imports BELREDOR.Plugin
Imports Newtonsoft.Json
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.File
Imports BELREDOR.OMDB

Partial Public Class AddMeeting
    Inherits BELREDOR.Plugin.Details


#Region "************ Is Direct Edit ************"
#End Region

#Region "************ Show Reminder Event Display ************"
    'Show reminder view only
    Private Sub ShowReminderEventDisplay(ByVal dtoReminder As DTO.Reminder, Optional ByVal followersHtml As String = "", Optional ByVal haveEditPermission As Boolean = True)
        ' Renders the read-only view of a plain reminder: a hero band with the kind badge, title,
        ' time and optional explanation, then a metadata card with repeat, followers and details
        ' rows, then a Close button. The finished markup is handed to the page in one call.
        Try
            Dim html = New StringBuilder

            ' The edit icon is embedded as an image file the page can load; the path this call
            ' returns is not kept here.
            Dim editIcon As Image = GetResourceImage("edit2", "edit1")
            HtmlHelper.EmbedImageToSourcePath(editIcon, ModRemind.GetTemplateValue("edit2.png", "edit1.png"), True)

            ' Switches the page into display mode before the display markup is supplied below.
            webMeeting.Document.InvokeScript("toggleeventdisplay", New String() {1})
            Dim kind = String.Empty
            Dim time = String.Empty
            Dim detail = String.Empty
            ' The heading of the details row defaults to "Details" and is replaced for application
            ' and website reminders, so that row is titled "Application" or "Website".
            Dim threadLabel = ModRemind.ChangeLanguageForText("Details")

            Dim title As String = dtoReminder.Title
            time = ReminderActions.GetTimeFirstDateFormat(dtoReminder.ReminderTime)

            Dim [type] As String = dtoReminder.Type


            ' Maps the stored type to a translated kind label. The log off, shut down and reboot
            ' kinds also get a fixed explanatory sentence. A type not listed here leaves `kind`
            ' empty, so the badge span is rendered with no text.
            Select Case [type]
                Case ModRemind.ReminderType.Message, ModRemind.ReminderType.Reminder
                    kind = ModRemind.ChangeLanguageForText("Reminder")
                    Dim titleLabel = ModRemind.ChangeLanguageForText("Title")
                Case ModRemind.ReminderType.RunApp
                    kind = ModRemind.ChangeLanguageForText("Run Application")
                    Dim appLabel = ModRemind.ChangeLanguageForText("Application")
                    threadLabel = ModRemind.ChangeLanguageForText("Application")
                Case ModRemind.ReminderType.RunWebsite
                    kind = ModRemind.ChangeLanguageForText("Open Website")
                    Dim webLabel = ModRemind.ChangeLanguageForText("Website")
                    threadLabel = ModRemind.ChangeLanguageForText("Website")
                Case ModRemind.ReminderType.LogOffComputer
                    kind = ModRemind.ChangeLanguageForText("Log off Computer")
                    detail = ModRemind.ChangeLanguageForText("This Option automatically log off your computer after remind you 10 seconds by the time you specified")
                Case ModRemind.ReminderType.ShutdownComputer
                    kind = ModRemind.ChangeLanguageForText("Shut down Computer")
                    detail = ModRemind.ChangeLanguageForText("This Option automatically shut down your computer after remind you 10 seconds by the time you specified")

                Case ModRemind.ReminderType.RebootComputer
                    kind = ModRemind.ChangeLanguageForText("Reboot Computer")
                    detail = ModRemind.ChangeLanguageForText("This Option automatically reboot your computer after remind you 10 seconds by the time you specified")
            End Select
            Dim reminderDetails As String = dtoReminder.Details
            With html
                .Append("<div id='calendar-display-view' class='calendar-display-view'>")
                ' Hero band: kind/badge + big title + date
                .Append("<div class='ev-hero'>")
                .AppendFormat("<span class='ev-badge ev-kind'>{0}</span>", kind)
                If Not String.IsNullOrEmpty(title) Then
                    ' The title is user text, so `SecurityElement.Escape` turns `<`, `>`, `&`, `"`
                    ' and `'` into XML entities before it goes into the markup.
                    .AppendFormat("<div class='ev-title'>{0}</div>", System.Security.SecurityElement.Escape(title))
                End If
                If Not String.IsNullOrEmpty(time) Then
                    .AppendFormat("<div class='ev-when'>{0}</div>", time)
                End If
                If Not String.IsNullOrEmpty(detail) Then
                    .AppendFormat("<div class='ev-sub'>{0}</div>", detail)
                End If
                .Append("</div>")

                ' Metadata card: repeat / followers / categorized details
                .Append("<div class='ev-meta'>")
                ' A repeat row appears only when `Repeat` is exactly "1". `Repeat_option` is
                ' parsed with `Val`, so empty or non-numeric text becomes 0 and shows "Every Day".
                ' "3" shows "Every Year". Negative values and values above 4 produce no row.
                If Not String.IsNullOrEmpty(dtoReminder.Repeat) AndAlso dtoReminder.Repeat.Equals("1") Then
                    Dim repeatOption As Short = CShort(Val(dtoReminder.Repeat_option))
                    If repeatOption > -1 Then
                        Dim strRepeatOption As String = String.Empty
                        Select Case repeatOption
                            Case 0
                                strRepeatOption = ModRemind.ChangeLanguageForText("Every Day")
                            Case 1
                                strRepeatOption = ModRemind.ChangeLanguageForText("Every Week")
                            Case 2
                                strRepeatOption = ModRemind.ChangeLanguageForText("Every Month")
                            Case 3
                                strRepeatOption = ModRemind.ChangeLanguageForText("Every Year")
                            Case 4
                                strRepeatOption = ModRemind.ChangeLanguageForText("Every Working Day")
                        End Select
                        If Not String.IsNullOrEmpty(strRepeatOption) Then
                            .Append(DisplayRow("ic-rep", ModRemind.ChangeLanguageForText("Repeat"), strRepeatOption, "", ""))
                        End If
                    End If
                End If
                ' `followersHtml` is already markup built by the caller, so it is inserted without
                ' escaping.
                If Not String.IsNullOrEmpty(followersHtml) Then
                    .Append(DisplayRow("ic-users", ModRemind.ChangeLanguageForText("User"), followersHtml, "event-followers", "extra-line-height2"))
                End If
                If Not String.IsNullOrEmpty(reminderDetails) Then
                    ' Details are trimmed and escaped; the `white-space-pre` class keeps their
                    ' line breaks visible in the page.
                    .Append(DisplayRow("ic-list", threadLabel, System.Security.SecurityElement.Escape(reminderDetails.Trim()), "", "extra-line-height white-space-pre"))
                End If
                .Append("</div>")

                ' Close
                .Append("<div class='input-row button-row column-100'>")
                ' The Close button calls `window.external.CloseMe`, which reaches the scripting
                ' object assigned in `BrowserControlDocumentWrite`.
                .AppendFormat("<button tabindex='16' title='Close Alt + C' class='btn btn-xs btn-secondary pull-right' id='b-cancel' onclick='javascript: window.external.CloseMe();'>{0}</button>", ModRemind.ChangeLanguageForText("Close"))
                .Append("</div>")

                .Append("</div>")
            End With
            ' The header is refreshed, then the display markup is injected, then the edit icon is
            ' shown or hidden according to the caller's permission flag.
            SetHeaderTitle()
            webMeeting.Document.InvokeScript("seteventdisplayhtml", New String() {html.ToString()})
            ToggleEditEventIcon(haveEditPermission)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "************ Set Header Title ************"
    ''' <summary>
    ''' Chooses the header text and tab icon from `_serverMeetingID` and `_reminderType`. A saved
    ''' item (id above 0) gets a type-specific label. A new item gets "New Event", or "New Task" for
    ''' task-comment types.
    ''' </summary>
    Private Sub SetHeaderTitle()
        Try
            Dim kind = String.Empty
            Dim icon = HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_meeting, "tab_meeting.png", True)

            If _serverMeetingID > 0 Then
                Select Case _reminderType
                    Case ModRemind.ReminderType.ProjectTask
                        Dim currentUserID = BELREDOR.User.UserServices.GetCurrentUserID
                        Dim editType = "Request"
                        ' A project task is labelled by its `Duration` (1 is "Time Off", 2 is
                        ' "Leave") plus "Request", or "Notification" when the self-approval check
                        ' passes, `PercentageComplete` is not 3 and the current user created it.
                        ' For example, Duration 2 with all three conditions true gives "Leave
                        ' Notification". The combined phrase is what gets translated.
                        If ReminderActions.CheckSelfApproval(ULeaveSettings, _eventArg) AndAlso _eventArg.PercentageComplete <> 3 AndAlso _eventArg.CreatedBy = currentUserID Then
                            editType = "Notification"
                        End If
                        Dim [type] As String
                        Select Case _eventArg.Duration
                            Case 1
                                [type] = "Time Off"
                            Case 2
                                [type] = "Leave"
                            Case Else
                        End Select
                        kind = ModRemind.ChangeLanguageForText(String.Format("{0} {1}", [type], editType))
                    Case ModRemind.ReminderType.Meeting
                        kind = ModRemind.ChangeLanguageForText("Meeting")
                    Case ModRemind.ReminderType.ProjectTaskComment, ModRemind.ReminderType.TaskComment
                        kind = ModRemind.ChangeLanguageForText("Task")
                    Case ModRemind.ReminderType.OtherCalendar
                        ' The calendar name is looked up by `DuplicateGroupChatKey`. A name "Team"
                        ' becomes "Team - " plus the translated "Other Calendar"; an empty name
                        ' leaves just the translated "Other Calendar".
                        Dim calendarName = OtherCalendars.GetCalendarName(_eventArg.DuplicateGroupChatKey)
                        If Not String.IsNullOrEmpty(calendarName) Then
                            calendarName = String.Format("{0} - {1}", calendarName, ModRemind.ChangeLanguageForText("Other Calendar"))
                        Else
                            calendarName = ModRemind.ChangeLanguageForText("Other Calendar")
                        End If
                        kind = calendarName
                    ' Remaining saved types use the same reminder labels as the display view.
                    Case Else
                        Select Case _reminderType
                            Case ModRemind.ReminderType.Message, ModRemind.ReminderType.Reminder
                                kind = ModRemind.ChangeLanguageForText("Reminder")
                            Case ModRemind.ReminderType.RunApp
                                kind = ModRemind.ChangeLanguageForText("Run Application")
                            Case ModRemind.ReminderType.RunWebsite
                                kind = ModRemind.ChangeLanguageForText("Open Website")
                            Case ModRemind.ReminderType.LogOffComputer
                                kind = ModRemind.ChangeLanguageForText("Log off Computer")
                            Case ModRemind.ReminderType.ShutdownComputer
                                kind = ModRemind.ChangeLanguageForText("Shut down Computer")
                            Case ModRemind.ReminderType.RebootComputer
                                kind = ModRemind.ChangeLanguageForText("Reboot Computer")
                        End Select
                End Select
            Else
                ' The English phrase is chosen first and translated once at the end.
                kind = "New Event"
                Select Case _reminderType
                    Case ModRemind.ReminderType.ProjectTaskComment, ModRemind.ReminderType.TaskComment
                        kind = "New Task"
                End Select
                kind = ModRemind.ChangeLanguageForText(kind)
            End If



            Dim isShowEditButton As Boolean = True


            ' When opened from another plugin, task-comment items use the task tab icon and hide
            ' the action row; the flag reaches the page only for new items, as checked below.
            If IsFromOtherPlugin Then
                Select Case _reminderType
                    Case ModRemind.ReminderType.ProjectTaskComment, ModRemind.ReminderType.TaskComment
                        icon = HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_n_task, "tab_n_task.png", True)
                        isShowEditButton = False
                End Select
            End If

            If Not String.IsNullOrEmpty(kind) Then
                webMeeting.Document.InvokeScript("setheadertitle", New String() {kind})
            End If
            webMeeting.Document.InvokeScript("setheaderimg", New String() {icon})

            ' The tab image is loaded from the local file behind the embedded icon's file URI, and
            ' the tab title is taken from the form's current text.
            ModRemind.PHost.ChangeTabImage(Key, Image.FromFile(Func.ConvertFileUriToLocalPath(icon)))
            ModRemind.PHost.ChangeTabTitle(Key, Me.Text(), Key, Me)
            SetTabImage()
            If _serverMeetingID = 0 Then
                webMeeting.Document.InvokeScript("toggleactionrow", New String() {CBit(isShowEditButton)})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


#Region "************ Print Task ************"
    Private Sub PrintTask()
        ' Writes the current page body markup to the console output.
        System.Console.WriteLine(webMeeting.Document.Body.InnerHtml)
    End Sub
#End Region

#Region "************ Get Set Repeat Html ************"
    'Repeat Html For Reminder -> Set Repeat
    Private Function GetOCReminderOptionHtml(ByVal taskKey As String, ByVal taskName As String, startTime As Date) As String
        ' Builds the reminder-offset drop-down for a task and preselects the option matching an
        ' existing reminder found by the task key. Only a reminder whose `IsDeleted` has a value
        ' and is False counts. The offset is the minutes from reminder time to start time: a
        ' reminder at 09:45 with a 10:00 start gives 15, so "15 minutes before" is selected. An
        ' offset such as 20, or no reminder at all, selects nothing and leaves the blank first
        ' option showing.
        Try
            Dim optionHtml = New StringBuilder
            Dim strSelected As String = String.Empty
            Dim dtoReminder = Me.OMDB.GetReminderByArg1(taskKey)
            Dim minuteBefore As Integer
            If dtoReminder IsNot Nothing Then
                If dtoReminder.IsDeleted.HasValue AndAlso Not dtoReminder.IsDeleted Then
                    minuteBefore = DateAndTime.DateDiff(DateInterval.Minute, dtoReminder.ReminderTime, startTime)
                    strSelected = " selected='selected'"
                End If
            End If
            With optionHtml
                ' Task key, name and start time travel as attributes for the page's
                ' `ocremindervaluechanged` handler. Key and name are escaped because they sit
                ' inside single-quoted attributes, and `Escape` turns an apostrophe into `&apos;`.
                .AppendFormat("<select id='cboocreminder' tabindex='5' taskkey='{0}' taskname='{1}' stime='{2}' class='form-control lstatus' onchange='ocremindervaluechanged(this);'>", System.Security.SecurityElement.Escape(taskKey), System.Security.SecurityElement.Escape(taskName), ConvertFullDate(startTime))
                .Append("<option value=''></option>")
                ' Option values are minutes; the hour options use 60 and 240 so they compare
                ' directly with `minuteBefore`.
                .AppendFormat("<option value='5' {1}>5 {0}</option>", ChangeLanguageForText("minutes before"), IIf(minuteBefore = 5, strSelected, ""))
                .AppendFormat("<option value='15' {1}>15 {0}</option>", ChangeLanguageForText("minutes before"), IIf(minuteBefore = 15, strSelected, ""))
                .AppendFormat("<option value='30' {1}>30 {0}</option>", ChangeLanguageForText("minutes before"), IIf(minuteBefore = 30, strSelected, ""))
                .AppendFormat("<option value='60' {1}>1 {0}</option>", ChangeLanguageForText("hour before"), IIf(minuteBefore = 60, strSelected, ""))
                .AppendFormat("<option value='240' {1}>4 {0}</option>", ChangeLanguageForText("hour before"), IIf(minuteBefore = 240, strSelected, ""))
                .AppendFormat("</select>")
            End With
            Return optionHtml.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "************ Get Created By Html ************"
    Private Function GetCreatedByHtml(ByVal name As String, ByVal createdDate As Date)
        ' Returns "Created by" (translated), the escaped name, and the date formatted by `Date`'s
        ' default string conversion for the current culture, inside a `created-time` span.
        Return String.Format(ModRemind.ChangeLanguageForText("Created by") & " {0}, <span class='created-time'>{1}</span>", System.Security.SecurityElement.Escape(name), createdDate)
    End Function
#End Region

#Region "************ Set Assignee ************"
    ''' <summary>
    ''' Shows one assignee in the page. For external-task sources or a remote server, only the name
    ''' is used and the photo is looked up by name; an empty name leaves the page unchanged. For a
    ''' local id, the user record supplies the id, name and photo. If no user is found,
    ''' `RequestDeniedUser` is called and the entry is still added with the given name and no photo.
    ''' An id of 0 on the local path returns without touching the page.
    ''' </summary>
    Public Sub SetAssignee(ByVal assigneeID As Long, Optional assigneeName As String = "", Optional source As String = "")
        Try
            Dim photoPath = ""
            If ModRemind.IsOTTask(source) OrElse _remoteServerID > 0 Then
                If String.IsNullOrEmpty(assigneeName) Then
                    Exit Sub
                End If

                photoPath = BELREDOR.User.UserServices.GetUserPhotoPath(Nothing, assigneeName)
            ElseIf assigneeID <> 0 Then
                Dim foundUser As UserInfo = BELREDOR.User.UserServices.GetUser(assigneeID)
                If foundUser IsNot Nothing Then
                    assigneeID = foundUser.UserId
                    assigneeName = foundUser.Name
                    photoPath = BELREDOR.User.UserServices.GetUserPhotoPath(foundUser, "")
                Else
                    RequestDeniedUser(New Long() {assigneeID}, False)
                End If
            Else
                Exit Sub
            End If

            ' The old assignee is removed first, so only one assignee entry is shown after each
            ' call.
            webMeeting.Document.InvokeScript("removeoldassignee")
            webMeeting.Document.InvokeScript("addassigneetolist", New String() {assigneeName, assigneeID.ToString(), photoPath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "************ Browser Control Document Write************"
    Private Sub BrowserControlDocumentWrite()
        Try
            ' The page is written only when the control has no document yet. Later calls leave the
            ' existing page and its state in place and just ensure the scripting object is set.
            If webMeeting.Document Is Nothing Then
                Dim initialHtml As String = String.Format("<html><body onkeydown='onbodykeydown(event)' onkeyup='onbodykeyup(event)'>{0}</body></html>", GetMeetingHTML())
                ' The blank page gives a document at once, and the page is written into it (a later
                ' DocumentText load would replace it). With no document the write is skipped, so the
                ' scripting object below is still assigned.
                webMeeting.Navigate("about:blank")
                webMeeting.Document?.Write(initialHtml)
            End If
            ' The scripting object is the target of the page's `window.external` calls; it is
            ' assigned once and not replaced.
            If webMeeting.ObjectForScripting Is Nothing Then
                webMeeting.ObjectForScripting = _meetingScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "************ Assign Style Sheet ************"
    ''' <summary>
    ''' Adds the detail CSS to the page through an mshtml style sheet and appends a `script` element
    ''' carrying the detail JavaScript to `head`, then calls `AppendStyleSheet`. The page must
    ''' already have a `head` element; if the indexer finds none it throws, and the error is only
    ''' logged.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim name As String = wBrowser.Name


            ' Create an IHTMLStyleSheet.
            Dim styleSheet As mshtml.IHTMLStyleSheet = CType(DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument), Object).createStyleSheet("", 0)

            styleSheet.cssText = HtmlHelper.GetDetailStyles()


            Dim h As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = DirectCast(s.DomElement, mshtml.IHTMLScriptElement)

            ' The script text is set through `IHTMLScriptElement` before the element is attached,
            ' so it is present when the element enters the document.
            element.text = HtmlHelper.GetDetailJS
            h.AppendChild(s)
            AppendStyleSheet(wBrowser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "************ Web Browser Key Press ************"
    ''' <summary>
    ''' Any key press marks the event as edited. Escape closes the form without the extra action
    ''' only when `CanCloseMe(True)` allows it; otherwise the handler leaves without closing.
    ''' </summary>
    Private Function WebBrowser_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            IsEditEvent = True
            Select Case pEvtObj.keyCode
                Case 27 'Escape button
                    If Not CanCloseMe(True) Then
                        Exit Function
                    End If
                    CloseForm(False)


            End Select
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "************ Web Browser Key Up ************"
    Private Function WebBrowser_keyup(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            ' Ctrl+Tab (key code 9) moves the host to its next tab instead of moving focus within
            ' the page.
            If pEvtObj.ctrlKey Then
                If pEvtObj.keyCode = 9 Then
                    ModRemind.PHost.MoveToNextTab()
                    Return False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "************ Web meeting Mouse Double Click ************"
    ''' <summary>
    ''' On double-click, the current selection is widened to the whole word and reselected, and
    ''' focus goes back to the active element; any error here is ignored.
    ''' </summary>
    Private Function webMeeting_MouseDoubleClick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Dim txtRange As mshtml.IHTMLTxtRange = DirectCast(DirectCast(webMeeting.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            txtRange.expand("word")
            txtRange.select()
            webMeeting.Document.ActiveElement.Focus()
        Catch ex As Exception
        End Try
    End Function
#End Region

#Region "************ Browser Mouse Down ************"
    ''' <summary>
    ''' Right-click handler. `_activeElement` is cleared on every mouse-down, and only button 2 is
    ''' handled further.
    ''' </summary>
    Private Sub WebBrowser_mousedown(ByVal pEvtObj As mshtml.IHTMLEventObj)
        Try
            _activeElement = Nothing
            If pEvtObj.button = 2 Then
                Dim eleSource As mshtml.IHTMLElement = pEvtObj.srcElement
                ' When the page action value is 7 and the click is on an assignee name whose list
                ' sits under the element with id `follower` (three parents up), the user-type menu
                ' opens for entries with no search type, "U" or "M". The menu's check mark
                ' reflects "M" and its `Tag` holds the entry's `key` attribute.
                If Val(CStr(webMeeting.Document.InvokeScript("getactionvalue"))) = 7 Then
                    If eleSource.className = "assignee-name" AndAlso eleSource.parentElement.parentElement.parentElement.id = "follower" Then

                        Dim uLi As mshtml.IHTMLElement = eleSource.parentElement.parentElement
                        Dim searchType = String.Empty
                        If uLi.getAttribute("searchtype", 0) IsNot Nothing Then
                            searchType = uLi.getAttribute("searchtype", 0).ToString
                        End If
                        If searchType = "" OrElse searchType = "U" OrElse searchType = "M" Then
                            mnuManagerUser.Checked = searchType.Equals("M")
                            mnuUserType.Tag = uLi.getAttribute("key", 0).ToString
                            mnuUserType.Show(webMeeting, New Point(pEvtObj.clientX, pEvtObj.clientY))
                            Exit Sub
                        End If
                    End If
                End If


                ' Otherwise an attachment path is read from `fpath` on the element, or on its
                ' parent when the element's own value is empty.
                Dim path = eleSource.getAttribute("fpath", 0).ToString
                If String.IsNullOrEmpty(path) AndAlso eleSource.parentElement IsNot Nothing Then
                    path = eleSource.parentElement.getAttribute("fpath", 0).ToString
                End If
                ' `Tag` is cleared first so menu handlers never act on a path left from an earlier
                ' click.
                mnuAttachment.Tag = String.Empty
                If Not String.IsNullOrEmpty(path) Then
                    mnuAttachmentOpen.Visible = False
                    mnuAttachmentOpenFolder.Visible = False
                    mnuAttachmentDownload.Visible = False
                    mnuAttachment.Tag = path
                    ' A file that exists locally offers Open and Open Folder; a missing one offers
                    ' only Download.
                    If IO.File.Exists(path) Then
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
#End Region

#Region "************ Web Task Size Changed ************"
    Private Sub webTask_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles webMeeting.SizeChanged
        Try
            ' Resizes are passed to the page's `windowonresize` only after the control is created
            ' and has a document; earlier resizes are skipped.
            If webMeeting.Created AndAlso webMeeting.Document IsNot Nothing Then
                webMeeting.Document.InvokeScript("windowonresize")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region



#Region "************ Set New Task Values ************"

    ''' <summary>
    ''' Reloads the form for a saved item. Project, parent and chat state are reset, and the form is
    ''' re-registered under a key built from source, id, type and remote server. Meeting and task
    ''' types load through `LoadMeeting` and fetch project users in the background; other types load
    ''' through `LoadReminder`. `IsLoaded` stays False during the load. Default date, assignee and
    ''' follower change only when a value is given, while the task argument and duration are always
    ''' replaced.
    ''' </summary>
    Public Sub EditValues(ByVal meetingID As Long, ByVal source As String, ByVal reminderType As Short, Optional assignee As Long = 0, Optional ByVal follower As Long = 0, Optional isDirectEdit As Boolean = False, Optional ByVal isFromMonthView As Boolean = False, Optional defaultDate As String = "", Optional remoteServerID As Long = 0, Optional originatedLeave As Boolean = False, Optional isFromOtherPlugin As Boolean = False, Optional pTaskArg As OTProjectTaskArgs = Nothing, Optional duration As Long = 0)


        Try
            IsLoaded = False
            ProjectID = 0
            ProjectName = String.Empty
            _parentKey = String.Empty
            _isChatRoom = False
            _isDirectEdit = isDirectEdit
            _isFromMonthView = isFromMonthView
            IsFromOtherPlugin = isFromOtherPlugin
            ' The entry under the old key is removed before `Key` is recomputed below; doing it
            ' afterwards would leave the old registration behind.
            CollectionHelper.DeleteMeeting(Key)
            _serverMeetingID = meetingID
            _reminderType = reminderType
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
            Key = BELREDOR.Plugin.TaskActions.MakeTaskKey(ConvertTypeToSource(reminderType), meetingID, reminderType, remoteServerID)
            CollectionHelper.AddMeeting(Key, Me)
            SetName()
            webMeeting.Document.InvokeScript("clearassigneefollowers")

            Select Case reminderType
                Case ModRemind.ReminderType.Meeting, ModRemind.ReminderType.ProjectTask, ModRemind.ReminderType.ProjectTaskComment, ModRemind.ReminderType.TaskComment
                    LoadMeeting()
                    ' Project users are synced from a server, so this runs off the UI thread;
                    ' `SetProjectUsers` marshals its page update back with `BeginInvoke`.
                    Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                               SetProjectUsers()
                                                           End Sub)
                Case Else
                    LoadReminder()
            End Select
            ' Tab selection is raised after loading, using the id, remote server and type just
            ' stored.
            BELREDOR.Plugin.TaskEventHandlers.RaiseSelectTab(ServerMeetingID, _remoteServerID, ReminderType)
            IsLoaded = True
            FocusEventName()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "************ Set New Task Values ************"

    ''' <summary>
    ''' Prepares the form for a new task from caller defaults. Unlike `EditValues`, every default is
    ''' overwritten even when empty, except the date, which changes only when given. `Key` and
    ''' `_serverMeetingID` are left as they are. The page gets the action select box, cleared
    ''' assignee and follower lists, and an empty project header before the header and new-task
    ''' values are filled.
    ''' </summary>
    Public Sub EditNewTaskValues(Optional ByVal assignee As Long = 0, Optional ByVal pName As String = "", Optional source As String = "", Optional taskName As String = "", Optional description As String = "", Optional follower As Long = 0, Optional parentKey As String = "", Optional ByVal isChatRoom As Boolean = False, Optional openParentKey As String = "", Optional defaultDate As String = "")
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
            webMeeting.Document.InvokeScript("setactionshtml", New String() {GetActionSelectBoxHtml(), "1"})
            webMeeting.Document.InvokeScript("clearassigneefollowers")
            webMeeting.Document.InvokeScript("setprojectheader", New String() {String.Empty, String.Empty, String.Empty})
            Dim managerUser As String = ""
            Dim managerUid As String = ""
            SetProjectHeader(managerUser, managerUid)
            SetNewTaskValues()
            IsLoaded = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "************ webTask_PreviewKeyDown ************"

    Private Sub webTask_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webMeeting.PreviewKeyDown
        Try
            ' Alt+S asks the page to save the task. A repeat that `DateDiff` measures as 0 seconds
            ' after the last accepted press is ignored, so a held or doubled key does not save
            ' twice.
            If e.Alt = True Then
                Select Case e.KeyCode
                    Case Keys.S
                        If DateAndTime.DateDiff(DateInterval.Second, _previewKeyDownTime, Now) = 0 Then
                            Exit Sub
                        End If
                        _previewKeyDownTime = Now
                        webMeeting.Document.InvokeScript("savetask", New String() {})
                End Select

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "************ Set OT Project Users ************"

    ''' <summary>
    ''' Fills the creator line for external project tasks. It returns early unless this is such a
    ''' task with a nonzero user id. The project's users are synced from the server into
    ''' `_projectUsers`. It stops when there are none, the item is new (id 0), or the form has been
    ''' disposed meanwhile.
    ''' </summary>
    Public Sub SetProjectUsers()
        Try

            If Not IsOTTask() OrElse OT_USER_ID = 0 Then
                Exit Sub
            End If
            Dim otTask = BELREDOR.Plugin.TaskActions.GetOTSyncTask(PHost, PLUGIN_ID, OT_URL, OT_TOKEN, OT_USER_ID)
            If otTask IsNot Nothing Then
                _projectUsers = otTask.SyncProjectUsersWithServer(ProjectID, "")
            End If


            If _projectUsers Is Nothing OrElse _serverMeetingID = 0 OrElse IsDisposed Then
                Exit Sub
            End If


            Dim eventArg = New OTProjectTask().GetProjectTask(OTDB, _serverMeetingID, _source, 0)
            Dim createdBy As Long = eventArg.CreatedBy
            If createdBy = 0 Then
                Exit Sub
            End If
            ' The creator is matched by `user_id`; with no match the name is `Nothing` and the
            ' line is built without a name.
            Dim assigneeName = _projectUsers.Where(Function(u As ProjectUserArg) u.user_id = createdBy).Select(Function(u As ProjectUserArg) u.assignee_name).FirstOrDefault

            Dim createdByHtml As String = CStr(GetCreatedByHtml(assigneeName, eventArg.CreatedDate))
            ' Runs on a thread-pool thread, so the page update is posted to the UI thread with
            ' `BeginInvoke`.
            BeginInvoke(New MethodInvoker(Sub()
                                              webMeeting.Document.InvokeScript("seteventcreatedbyhtml", New String() {assigneeName, createdByHtml})
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


#Region "Set toggleediteventicon"
    ''' <summary>
    ''' Sends the permission flag to the page to show or hide the edit icon.
    ''' </summary>
    Private Sub ToggleEditEventIcon(ByVal val As Boolean)
        Try
            webMeeting.Document.InvokeScript("toggleediteventicon", New String() {CBit(val)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


End Class
