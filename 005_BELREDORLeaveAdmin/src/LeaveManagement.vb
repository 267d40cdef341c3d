' Runs a leave administration screen as a plugin form whose whole interface is HTML inside the
' webLeave browser control, with tabs for pending leaves, approvers, leave types and reports, plus
' a hidden calendar view. On load the form writes the page, injects styles and script, subscribes
' to host events and asks the server for leave settings. The reply arrives on the MessageReceived
' event, is marshalled to the UI thread and is dispatched by its leavemode attribute. Settings
' fill _leaveSettings and the merged type lists, which many later methods read, so they must
' arrive before approvers, types, cards or reports can be drawn. Page script calls back through
' the LeaveScriptHelper set as ObjectForScripting, while the form pushes HTML fragments into the
' page by function name with InvokeScript.
Imports System.ComponentModel
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.User

''' <summary>
''' The form derives from the plugin host's frmBorder and keeps all leave data in memory. Most
''' methods catch their own exceptions and pass them to LogData, so a failure in one step is logged
''' and the calling sequence carries on with whatever state was already set.
''' </summary>
Public Class LeaveManagement
    Inherits BELREDOR.Plugin.frmBorder

    ''' <summary>
    ''' Created together with the form and given this form. BrowserControlDocumentWrite installs it
    ''' as the page's window.external object, so calls in the markup such as window.external.CloseMe
    ''' or OpenLeave go to it.
    ''' </summary>
    Private _leaveScript As LeaveScriptHelper = New LeaveScriptHelper(Me)
    ''' <summary>
    ''' Nothing until a SETTINGS message is processed. LoadApprovers, LoadLeaveTypes,
    ''' GetLeaveOnHtml, the calendar loaders and the approver editor all dereference it, so they
    ''' only work after ProcessLeaveSettings has run.
    ''' </summary>
    Private _leaveSettings As BELREDOR.Plugin.LeaveSettings
    ''' <summary>
    ''' Holds the local leave types plus every remote server's types, with each copy tagged by its
    ''' RemoteServerID (0 for local). Card and event lookups match on Id and RemoteServerID
    ''' together; report lookups match on name only.
    ''' </summary>
    Private _allServersLeaveTypes As List(Of BELREDOR.Plugin.LeaveTypeArgs)
    ''' <summary>
    ''' Holds the local types followed by remote types whose name the list did not yet hold. Only
    ''' LoadReportLeaveTypes reads it, to fill the report type filter.
    ''' </summary>
    Private _mergeLeaveTypes As List(Of BELREDOR.Plugin.LeaveTypeArgs)
    ''' <summary>
    ''' The approver open in the editor, or 0 for a new one. EditApprover sets it first,
    ''' RequestDeniedUser sends it with each user lookup, and AddDeniedUser ignores replies whose Id
    ''' no longer equals it.
    ''' </summary>
    Private _approverID As Long
    ''' <summary>
    ''' The report kind: LoadLeaveSummaryReport sets SR and LoadLeaveDetailsReport sets DR.
    ''' AdvancedSearch and ExportReport only test for DR, so any other value is treated as the
    ''' summary, including Nothing before the first report.
    ''' </summary>
    Private _reportType As String
    ''' <summary>
    ''' The report range stays at Date.MinValue until AdvancedSearch assigns it. It is also used to
    ''' build the export file name.
    ''' </summary>
    Private _startDate As Date
    Private _endDate As Date
    ''' <summary>
    ''' Holds a leave type name, not an Id. GetLeaveType and GetLeaveTypesWithRemoteServerID resolve
    ''' it by name against _allServersLeaveTypes.
    ''' </summary>
    Private _leaveType As String
    Private _leaveDuration As Long
    ''' <summary>
    ''' Starts at -1, the value of the blank status option in the report markup. Both report loaders
    ''' overwrite it with Approved before each request.
    ''' </summary>
    Private _leaveStatus As Int16 = -1
    ''' <summary>
    ''' The user IDs that restrict the report, empty at start. AdvancedSearch replaces the whole
    ''' list rather than adding to it.
    ''' </summary>
    Private _followerList As List(Of Long) = New List(Of Long)
    ''' <summary>
    ''' Rows of the last summary or detail result, kept for CSV export. Both lists are Nothing until
    ''' their first report message arrives, and that is the only case in which ExportReport refuses.
    ''' </summary>
    Private _exportSummaryReportList As List(Of ExportSummaryReport)
    Private _exportDetailReportList As List(Of ExportDetailReport)
    ''' <summary>
    ''' Maps a report name to its photo source, so a name repeated over many rows is looked up once.
    ''' It is reset to Nothing before each report is built.
    ''' </summary>
    Private _reportPhotoCache As Dictionary(Of String, String)

    Public ReadOnly Property ApproverID As Long
        Get
            Return _approverID
        End Get
    End Property

    Public ReadOnly Property StartDate As Date
        Get
            Return _startDate
        End Get
    End Property

    ''' <summary>
    ''' SetBackgroundColor runs right after InitializeComponent, before Load, so the border form has
    ''' the theme colors before it is shown.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SetBackgroundColor()
    End Sub

    Public ReadOnly Property LeaveSettings As BELREDOR.Plugin.LeaveSettings
        Get
            Return _leaveSettings
        End Get
    End Property

    ''' <summary>
    ''' Order matters here. The page must exist before styles and script are injected. The handlers
    ''' must be attached before RequestLeaveSettings so its reply can reach OnThreadMessageReceived.
    ''' documentinit can only run once AssignStyleSheet has added the script that defines it.
    ''' </summary>
    Private Sub LeaveManagement_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            BrowserControlDocumentWrite()

            AssignStyleSheet()
            AddHandlers()

            LeaveActions.RequestLeaveSettings()

            Init()

            HideMoreMenu()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page once: the body markup from GetHtml is wrapped in html and body tags,
    ''' assigned as DocumentText and also written into the document. If GetHtml failed and returned
    ''' Nothing, String.Format substitutes an empty string and the body is empty. ObjectForScripting
    ''' is set only when none is present yet.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webLeave.Document Is Nothing Then
                Dim txtHtml As String = String.Format("<html><body>{0}</body></html>", Me.GetHtml)
                webLeave.DocumentText = txtHtml
                webLeave.Document.Write(txtHtml)
            End If
            If webLeave.ObjectForScripting Is Nothing Then
                webLeave.ObjectForScripting = _leaveScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the theme overrides. SetBodyClassName refreshes the body classes, then a new sheet is
    ''' created at index styleSheets.length, after every existing sheet, so its rules win over equal
    ''' selectors in the base sheet. The sheet is filled only in dark theme and stays empty in light
    ''' theme. Each call, including each theme change, adds one more sheet.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try
            If wBrowser.IsDisposed Then Exit Sub
            If wBrowser.Document Is Nothing Then Exit Sub

            SetBodyClassName()

            Dim myDocument As mshtml.IHTMLDocument2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim styleSheet As mshtml.IHTMLStyleSheet2 = myDocument.createStyleSheet("", myDocument.styleSheets.length)

            If Template.IS_DARK_THEME Then
                styleSheet.cssText = HtmlHelper.GetLeaveDarkThemeCss() & vbCrLf & HtmlHelper.GetRomeDarkThemeCss()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the body class list from three flags and passes it to the page. Dark theme in a child
    ''' window for a manager gives "dark-theme child manager". A light top-level window for a
    ''' non-manager gives an empty string, and light theme in a child window gives " child" with a
    ''' leading space.
    ''' </summary>
    Private Sub SetBodyClassName()
        Try
            Dim classname As String = String.Empty
            If Template.IS_DARK_THEME Then classname = "dark-theme"
            If Not Me.TopLevel Then classname &= " child"
            If PLUGIN_HOST.IsAmManagerForAll Then classname &= " manager"

            webLeave.Document.InvokeScript("setbodyclassname", New String() {classname})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Injects the base CSS as sheet 0 so the theme sheets added later come after it, then appends
    ''' the page's JavaScript as a script element in head. This must come before every InvokeScript
    ''' call, since the functions called by name are defined by this script. AppendStyleSheet comes
    ''' last because it calls setbodyclassname.
    ''' </summary>
    Private Sub AssignStyleSheet()
        Try
            Dim myDocument As mshtml.IHTMLDocument2 = CType(webLeave.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim styleSheet As mshtml.IHTMLStyleSheet2 = myDocument.createStyleSheet("", 0)
            styleSheet.cssText = HtmlHelper.GetStyles()

            'add js
            Dim headElement As HtmlElement = webLeave.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = webLeave.Document.CreateElement("script")
            Dim elem As mshtml.IHTMLScriptElement = CType(scriptElement.DomElement, mshtml.IHTMLScriptElement)
            elem.text = HtmlHelper.GetJS()
            headElement.AppendChild(scriptElement)

            AppendStyleSheet(webLeave)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the page's documentinit once, after AssignStyleSheet has added the script.
    ''' </summary>
    Private Sub Init()
        Try
            webLeave.Document.InvokeScript("documentinit")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the five event subscriptions made in AddHandlers, so events raised by the host
    ''' after closing no longer call into this form or its disposed browser.
    ''' </summary>
    Private Sub LeaveManagement_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current user's pending leave tasks from the local database OTDB and renders one
    ''' card per task with GetLeaveApproveHtml, all appended to the page in a single call. With no
    ''' tasks the page only checks whether any cards remain. It needs _allServersLeaveTypes and
    ''' _leaveSettings, which is why ProcessLeaveSettings calls it after
    ''' MergeRemoteServerLeaveTypes.
    ''' </summary>
    Private Sub LoadLeaves()
        Try
            Dim leaveTasks As List(Of OTProjectTaskArgs) = New OTProjectTask().GetLeavePendingList(OTDB, UserServices.GetCurrentUserID, UserServices.GetCurrentUserDisplayName)
            Dim sb = New StringBuilder()
            If leaveTasks IsNot Nothing AndAlso leaveTasks.Count > 0 Then
                For Each leaveArg In leaveTasks
                    ' A card for an unknown local user comes back empty, and a failed card comes
                    ' back as Nothing; either way Append adds nothing.
                    sb.Append(Me.GetLeaveApproveHtml(leaveArg))
                Next
                webLeave.Document.InvokeScript("appendleavepending", New String() {sb.ToString()})
            Else
                webLeave.Document.InvokeScript("checkleavesavailable")
            End If
            ' Heights are recalculated after either branch because the card list may have changed
            ' size.
            webLeave.Document.InvokeScript("rearrangeheight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetBackgroundColor()
        Try
            MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SizeChanged can fire while the control is still being created or after it is disposed, when
    ''' there is no document to call into; the guard skips those cases.
    ''' </summary>
    Private Sub webLeave_SizeChanged(sender As Object, e As EventArgs) Handles webLeave.SizeChanged
        Try
            If Not webLeave.Created OrElse webLeave.Document Is Nothing OrElse webLeave.IsDisposed Then Exit Sub
            webLeave.Document.InvokeScript("rearrangeheight")
            webLeave.Document.InvokeScript("setreporttableheight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The more-menu is hidden only for users who are not manager for all; managers keep it.
    ''' </summary>
    Private Sub HideMoreMenu()
        Try
            If Not PLUGIN_HOST.IsAmManagerForAll Then
                webLeave.Document.InvokeScript("hidemoremenu")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Produces the whole body markup as one string. Each visible label goes through
    ''' ChangeLanguageForText, while the surrounding markup, element ids and script calls are fixed.
    ''' The ids and function names used here are the ones the InvokeScript calls in this class rely
    ''' on. On an exception it logs and returns Nothing.
    ''' </summary>
    Private Function GetHtml() As String
        Try
            ' Spinner image sources: loadSrcPath is used for the report wait-load image and
            ' littleLoad for the small loaders next to the Save buttons.
            Dim loadSrcPath As String = PLUGIN_HOST.GetEmbedImageToSourcePath("load_40", "load_40_2", "load_40.gif", "load_40_2.gif")
            Dim littleLoad As String = PLUGIN_HOST.GetEmbedImageToSourcePath("load_20", "load_20_2", "load_20.gif", "load_20_2.gif")

            'more menu
            Dim moreMenuPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_16, "more_menu_16.png")
            Dim moreMenuPathBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_b_16, "more_menu_b_16.png")

            'report
            Dim zoomin As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_in, "zoom_in.png")
            Dim zoominBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_in_b, "zoom_in_b.png")
            Dim zoomout As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_out, "zoom_out.png")
            Dim zoomoutBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_out_b, "zoom_out_b.png")
            Dim exportCSV As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.export_csv, "export_csv.png")
            Dim exportCSVBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.export_csv_b, "export_csv_b.png")

            Dim arrow2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow2, "arrow2.png")
            Dim sortup = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_up_16, "sort_up_16.png")
            Dim sortdown = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_down_16, "sort_down_16.png")
            Dim sortupBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_up_blue_16, "sort_up_blue_16.png")
            Dim sortdownBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_down_blue_16, "sort_down_blue_16.png")

            ' The XElement serves only as an accumulator. Markup goes in as XCData and labels go
            ' in as plain strings. html.Value returns the concatenated text of all those nodes
            ' without XML escaping, so the result is the raw HTML in the order added, and the html
            ' element itself never appears in it.
            Dim html As New XElement("html")
            html.Add(New XCData("
<div id='more-menu' class=""more-menu"" style='display:none;'>
  <img class=""more-img"" src="""))
            html.Add(moreMenuPath)
            ' The menu icon opens the popover whose id is au_leavemenu, matching the first
            ' argument. Each entry calls selectmenu with the id of a detail-view div defined
            ' further down.
            html.Add(New XCData(""" onclick='javascript: showackusers(""leavemenu"", 17);' onmouseover=""changemoremenu(this)"" onmouseout=""changemoremenu(this)"" />
  <div class=""popover-container right"">
    <div class=""popover"" id=""au_leavemenu"" style=""display: none;"">
      <div class=""popover-content"">
        <ul class=""popover-list"">
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_approve');"">"))
            html.Add(ChangeLanguageForText("Leaves to approve"))
            html.Add(New XCData("</a></li>
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_approvers');"">"))
            html.Add(ChangeLanguageForText("Approvers"))
            ' The Calendar entry is rendered but hidden with display:none, and the tab strip below
            ' has no calendar tab.
            html.Add(New XCData("</a></li>
          <li class=""popover-item"" style='display:none;'><a href=""javascript:selectmenu('leave_calendar');"">"))
            html.Add(ChangeLanguageForText("Calendar"))
            html.Add(New XCData("</a></li>
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_types');"">"))
            html.Add(ChangeLanguageForText("Leave Types"))
            html.Add(New XCData("</a></li>
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_report');"">"))
            html.Add(ChangeLanguageForText("Report"))
            ' Opens the main container. The back button calls CloseMe on the scripting object, and
            ' its title label is concatenated inline into the markup string rather than added as a
            ' separate node.
            html.Add(New XCData("</a></li>
        </ul>
      </div>
    </div>
  </div>
</div>
<div class=""content-container"">
  <div class=""back-form"" onclick=""window.external.CloseMe();"" title=""" & ChangeLanguageForText("Back to Calendar") & """><s></s></div>
  <div id='tab-container' class=""tab-container"">
    <ul id=""ul-tab"">
      <li id=""li_leave_approve"" class=""active"" onclick=""selectmenu('leave_approve');"">"))
            html.Add(ChangeLanguageForText("Leaves to approve"))
            html.Add(New XCData("<span id=""pending-count"" class=""tab-count"">0</span></li>
      <li id=""li_leave_approvers"" onclick=""selectmenu('leave_approvers');"">"))
            html.Add(ChangeLanguageForText("Approvers"))
            html.Add(New XCData("</li>
      <li id=""li_leave_types"" onclick=""selectmenu('leave_types');"">"))
            html.Add(ChangeLanguageForText("Leave Types"))
            html.Add(New XCData("</li>
      <li id=""li_leave_report"" onclick=""selectmenu('leave_report');"">"))
            html.Add(ChangeLanguageForText("Report"))
            html.Add(New XCData("</li>
    </ul>
  </div>
  <div id=""leave_approve"" class=""detail-view active"">
    <div class=""content-header""><span class=""htitle"">"))
            html.Add(ChangeLanguageForText("Leaves to approve"))
            ' Add Leave calls OpenLeave on the scripting object with 0, 0, 1; each detail report
            ' row calls the same method with its leave ID.
            html.Add(New XCData("</span><span class=""mgmt-btn accent h-action"" id=""add_leave"" onclick=""window.external.OpenLeave(0,0,1);"">"))
            html.Add(ChangeLanguageForText("Add Leave"))
            html.Add(New XCData("</span></div>
    <div id='pending-leaves' class=""container-fluid"">
      <div id=""not-found"">"))
            html.Add(ChangeLanguageForText("There is no leave to display"))
            html.Add(New XCData("!</div>
    </div>
  </div>
  <div id=""leave_approvers"" class=""detail-view"">
    <div id=""approver-list"">
      <div class=""content-header""><span class=""htitle"">"))
            html.Add(ChangeLanguageForText("Approvers"))
            ' Add passes 0 to showapproverdetails, the same approver ID that EditApprover treats
            ' as a new approver.
            html.Add(New XCData("</span><span id=""approver-add"" class=""mgmt-btn accent h-action"" onclick=""showapproverdetails(0);"">"))
            html.Add(ChangeLanguageForText("Add"))
            html.Add(New XCData("</span></div>
      <div class=""no-approval"">
        <input type=""checkbox"" id=""chknoapproval"" onchange=""noapprovalchange(this)"" />
        <label for=""chknoapproval"">"))
            html.Add(ChangeLanguageForText("Self Declaration. No need for Approval"))
            html.Add(New XCData("</label>
      </div>
      <div id=""cover-approver"" class=""cover-approver""></div>
      <div id=""approver-rows"" class=""approver-rows""></div>
    </div>
    <div id=""approver-details"" style=""display:none;"">
      <div id='approver-details-header' class=""content-header"" header1='"))
            ' The approver-details header holds both titles as attributes, header1 for adding and
            ' header2 for editing, so the script can switch the title without calling back into
            ' the form.
            html.Add(ChangeLanguageForText("Add Approver"))
            html.Add(New XCData("' header2='"))
            html.Add(ChangeLanguageForText("Edit Approver"))
            html.Add(New XCData("'></div>
      <div class=""input-row b-border ap-row"">
        <span class=""ap-ico ico-approver""></span>
        <label class=""caption"">"))
            html.Add(ChangeLanguageForText("Approver"))
            html.Add(New XCData("</label>
        <div class=""ap-val"">
        <ul class=""search-user approver"" id=""ui-approver"" style=""display: block;"" onclick=""document.getElementById('asearch').focus();"">
          <li class=""noborder b-border"" style=""display: inline-block;"">
            <input tabindex=""5"" class=""form-control text-input search-input"" id=""asearch"" onkeydown=""javascript: selectapprover(this, event);"" onkeyup=""javascript: searchapprover(this, event);"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">
            <input disabled='disabled' class='form-control text-input search-suggestion' id='asuggestion' type='text'>
            <div id='approver-search-list' class='follower-search-list'></div>
          </li>
        </ul>
        </div>
      </div>
      <div class=""input-row b-border ap-row"">
        <span class=""ap-ico ico-applicants""></span>
        <label class=""caption"">"))
            html.Add(ChangeLanguageForText("Applicants"))
            ' The applicants and notify pickers share the same search functions and differ only by
            ' id suffix: empty for applicants, -notifyuser for notify users, and -report for the
            ' report filter. AddUsersToList and AddDeniedUser pass the same suffixes to
            ' addfollowertolist to target the matching list.
            html.Add(New XCData("</label>
        <div class=""ap-val"">
        <ul class=""search-user followers"" id=""ui-users"" style=""display: block;"" onclick=""document.getElementById('fsearch').focus();"">
          <li class=""noborder b-border"" style=""display: inline-block;"">
            <input tabindex=""5"" class=""form-control text-input search-input"" id=""fsearch"" onkeydown=""javascript: selectfollower(this, event, '');"" onkeyup=""javascript: searchfollowers(this, event, '');"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">
            <input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion' type='text'>
            <div id='follower-search-list' class='follower-search-list'></div>
          </li>
        </ul>
        </div>
      </div>
      <div class=""input-row b-border ap-row"">
        <span class=""ap-ico ico-notify""></span>
        <label class=""caption"">"))
            html.Add(ChangeLanguageForText("Notify Users"))
            html.Add(New XCData("</label>
        <div class=""ap-val"">
        <ul class=""search-user followers"" id=""ui-users-notifyuser"" style=""display: block;"" onclick=""document.getElementById('fsearch-notifyuser').focus();"">
          <li class=""noborder b-border"" style=""display: inline-block;"">
            <input tabindex=""5"" class=""form-control text-input search-input"" id=""fsearch-notifyuser"" onkeydown=""javascript: selectfollower(this, event, '-notifyuser');"" onkeyup=""javascript: searchfollowers(this, event, '-notifyuser');"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">
            <input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion-notifyuser' type='text'>
            <div id='follower-search-list-notifyuser' class='follower-search-list'></div>
          </li>
        </ul>
        </div>
      </div>
      <div class=""buttons p-top-10 ap-foot"">
        <input class=""btn btn-xs btn-success pull-right"" id=""saveapprover"" onclick=""javascript: saveapprover(this);"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Save"))
            html.Add(New XCData(""">
        <input class=""btn btn-xs btn-secondary pull-right"" id=""cancelapprover"" onclick=""javascript: showapproverlist();"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Cancel"))
            html.Add(New XCData(""">
        <img class=""load"" src="""))
            html.Add(littleLoad)
            html.Add(New XCData(""">
        <span class='alert' id='status'></span>
      </div>
    </div>
  </div>
  <div id=""leave_calendar"" class=""detail-view"">
    <div id=""calendar-display-view"" class=""calendar-display-view"">
      <div class=""content-header"">"))
            html.Add(ChangeLanguageForText("Calendar"))
            ' office-start-time and non-working-days are empty here; the updatedisplaycalendar
            ' call in LoadCalendarSettings fills them, and adddisplayholiday fills the rows of
            ' holidays-display-table.
            html.Add(New XCData("</div>
      <div class=""input-row"">
        <label class=""caption calendar-caption"">"))
            html.Add(ChangeLanguageForText("Office Start Time On"))
            html.Add(New XCData("</label>
        <label id='office-start-time' class=""caption caption-bold caption-w""></label>
      </div>
      <div class=""input-row"">
        <label class=""caption calendar-caption"">"))
            html.Add(ChangeLanguageForText("Non Working Days"))
            html.Add(New XCData("</label>
        <label id='non-working-days' class=""caption caption-bold caption-w""></label>
      </div>
      <div class=""input-row p-top-20"">
        <label class=""caption caption-bold p-bottom-10"">"))
            html.Add(ChangeLanguageForText("Holidays"))
            html.Add(New XCData("</label><br />
        <table id=""holidays-display-table"" cellspacing=""0"" cellpadding=""10"">
          <tbody>
          </tbody>
        </table>
      </div>
      <div class=""input-row edit-row"" onclick=""javascript: editcalendar(this);"">Edit</div>
    </div>
    <div id=""calendar-detail-view"" class=""calendar-detail-view"" style=""display:none;"">
      <div class=""content-header"">"))
            html.Add(ChangeLanguageForText("Edit Calendar"))
            ' The edit view mirrors the display view. LoadEditCalendarSettings fills
            ' txtcalendartime, the non-working-day chips and the holidays-table rows.
            html.Add(New XCData("</div>
      <div class=""input-row"">
        <label class=""caption"">"))
            html.Add(ChangeLanguageForText("Office Start Time On"))
            html.Add(New XCData("</label>
        <input class=""text-input"" id=""txtcalendartime"" type=""text"">
      </div>
      <div class=""non-working-days-container input-row"">
        <label class=""caption"">"))
            html.Add(ChangeLanguageForText("Non Working Days"))
            html.Add(New XCData("</label>
        <div class=""non-working-days-box"">
          <ul id='ul-non-working-days' class=""non-working-days"" onclick='javascript: showackusers(""nonworkingday"", 25); selectnonworkingdays();'>
            <li class=""noborder"">
              <input class=""add-non-working-day"" id=""addnonworkingday"" onkeyup=""javascript: onnonworkingdaykeyup(this, event);"" onkeypress=""onnonworkingdaykeypress(this, event)"" onkeydown=""onnonworkingdaykeydown(this, event)"" type=""text"">
            </li>
          </ul>
          <div class=""popover-container"">
            <div class=""popover"" id=""au_nonworkingday"" style=""display: none;"">
              <div class=""popover-content"">
                <ul class=""popover-list"">
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Sunday"", 1);'>"))
            ' Each day entry passes the English day name as data, while only the visible label
            ' goes through ChangeLanguageForText. The second argument is 1 from this menu and 0
            ' when LoadEditCalendarSettings re-adds saved days.
            html.Add(ChangeLanguageForText("Sunday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Monday"", 1);'>"))
            html.Add(ChangeLanguageForText("Monday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Tuesday"", 1);'>"))
            html.Add(ChangeLanguageForText("Tuesday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Wednesday"", 1);'>"))
            html.Add(ChangeLanguageForText("Wednesday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Thursday"", 1);'>"))
            html.Add(ChangeLanguageForText("Thursday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Friday"", 1);'>"))
            html.Add(ChangeLanguageForText("Friday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Saturday"", 1);'>"))
            html.Add(ChangeLanguageForText("Saturday"))
            html.Add(New XCData("</a></li>
                </ul>
              </div>
            </div>
          </div>
        </div>
    </div>
    <div class=""input-row p-top-20 w-100"">
      <label class=""caption caption-bold p-bottom-10"">"))
            html.Add(ChangeLanguageForText("Holidays"))
            html.Add(New XCData("</label><br />
      <div class=""holidays p-top-10 w-100"" id=""holidays"">
        <div class=""holidays-container"">
          <table id=""holidays-table"" cellspacing=""0"" cellpadding=""5"" class=""w-100"">
            <tbody>
            </tbody>
          </table>
        </div>
      </div>
      </div>
      <div class=""input-row buttons"">
        <input class=""btn btn-xs btn-success pull-right"" id=""savecalendar"" onclick=""javascript: savecalendarsettings(this);"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Save"))
            html.Add(New XCData(""">
        <input class=""btn btn-xs btn-secondary pull-right"" id=""cancelcalendar"" onclick=""javascript: showdisplaycalendar();"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Cancel"))
            html.Add(New XCData(""">
        <img class=""load"" src="""))
            html.Add(littleLoad)
            html.Add(New XCData(""">
      </div>
    </div>
  </div>
  <div id=""leave_types"" class=""detail-view"">
    <div class=""display-type"" id=""display-type"">
      <div class=""content-header""><span class=""htitle"">"))
            html.Add(ChangeLanguageForText("Leave Types"))
            html.Add(New XCData("</span><span class=""mgmt-btn ghost h-action"" onclick=""javascript: editleavetype(this);"">"))
            html.Add(ChangeLanguageForText("Edit"))
            ' dtype-container receives the cards built by GetLeaveTypeDisplayHtml through
            ' assigndisplayleavetype. leave-type-rows receives the edit rows from
            ' AddLeaveTypeEditHtml through addleavetyperow.
            html.Add(New XCData("</span></div>
      <div class=""dtype-container""></div>
    </div>
    <div class=""edit-type"" id=""edit-type"" onscroll=""oneditscroll();"" style=""display:none;"">
      <div class=""content-header"">"))
            html.Add(ChangeLanguageForText("Edit Leave Types"))
            html.Add(New XCData("</div>
      <div class=""edit-type-container"">
        <div id=""leave-type-rows"" class=""lt-rows""></div>
        <div class=""lt-add"" onclick=""javascript: addleavetypenewrow();""><span class=""plus"">+</span>"))
            html.Add(ChangeLanguageForText("Add"))
            html.Add(New XCData("</div>
      </div>
      <div class=""buttons lt-foot"">
        <input class=""btn btn-xs btn-success pull-right"" id=""saveleavetype"" onclick=""javascript: saveleavetype(this);"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Save"))
            html.Add(New XCData(""">
        <input class=""btn btn-xs btn-secondary pull-right"" id=""canceleavetype"" style=""display: none;"" onclick=""javascript: canceleavetype(this);"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Cancel"))
            html.Add(New XCData(""">
        <img class=""load"" src="""))
            html.Add(littleLoad)
            html.Add(New XCData(""">
      </div>
    </div>
    <div class=""bottom"" id=""color-picker-ddl"">
      <div class=""arrow-right""></div>
      <ul>
        <li id=""F44336""><span class=""scolor"" style=""background-color: rgb(244, 67, 54);"" onclick=""selectcolor(this);""></span></li>
        <li id=""E91E63""><span class=""scolor"" style=""background-color: rgb(233, 30, 99);"" onclick=""selectcolor(this);""></span></li>
        <li id=""9C27B0""><span class=""scolor"" style=""background-color: rgb(156, 39, 176);"" onclick=""selectcolor(this);""></span></li>
        <li id=""673AB7""><span class=""scolor"" style=""background-color: rgb(103, 58, 183);"" onclick=""selectcolor(this);""></span></li>
        <li id=""3F51B5""><span class=""scolor"" style=""background-color: rgb(63, 81, 181);"" onclick=""selectcolor(this);""></span></li>
        <li id=""2196F3""><span class=""scolor"" style=""background-color: rgb(33, 150, 243);"" onclick=""selectcolor(this);""></span></li>
        <li id=""039BE5""><span class=""scolor"" style=""background-color: rgb(3, 155, 229);"" onclick=""selectcolor(this);""></span></li>
        <li id=""006064""><span class=""scolor"" style=""background-color: rgb(0, 96, 100);"" onclick=""selectcolor(this);""></span></li>
        <li id=""1B5E20""><span class=""scolor"" style=""background-color: rgb(27, 94, 32);"" onclick=""selectcolor(this);""></span></li>
        <li id=""827717""><span class=""scolor"" style=""background-color: rgb(130, 119, 23);"" onclick=""selectcolor(this);""></span></li>
        <li id=""3E2723""><span class=""scolor"" style=""background-color: rgb(62, 39, 35);"" onclick=""selectcolor(this);""></span></li>
        <li id=""616161""><span class=""scolor"" style=""background-color: rgb(97, 97, 97);"" onclick=""selectcolor(this);""></span></li>
        <li id=""795548""><span class=""scolor"" style=""background-color: rgb(121, 85, 72);"" onclick=""selectcolor(this);""></span></li>
        <li id=""263238""><span class=""scolor"" style=""background-color: rgb(38, 50, 56);"" onclick=""selectcolor(this);""></span></li>
        <li id=""546E7A""><span class=""scolor"" style=""background-color: rgb(84, 110, 122);"" onclick=""selectcolor(this);""></span></li>
        <li id=""ff7f50""><span class=""scolor"" style=""background-color: rgb(255, 127, 80);"" onclick=""selectcolor(this);""></span></li>
        <li id=""dc143c""><span class=""scolor"" style=""background-color: rgb(220, 20, 60);"" onclick=""selectcolor(this);""></span></li>
        <li id=""b8860b""><span class=""scolor"" style=""background-color: rgb(184, 134, 11);"" onclick=""selectcolor(this);""></span></li>
        <li id=""556b2f""><span class=""scolor"" style=""background-color: rgb(85, 107, 47);"" onclick=""selectcolor(this);""></span></li>
        <li id=""2f4f4f""><span class=""scolor"" style=""background-color: rgb(47, 79, 79);"" onclick=""selectcolor(this);""></span></li>
        <li id=""cd5c5c""><span class=""scolor"" style=""background-color: rgb(205, 92, 92);"" onclick=""selectcolor(this);""></span></li>
        <li id=""581845""><span class=""scolor"" style=""background-color: rgb(88, 24, 69);"" onclick=""selectcolor(this);""></span></li>
        <li id=""900C3F""><span class=""scolor"" style=""background-color: rgb(144, 12, 63);"" onclick=""selectcolor(this);""></span></li>
        <li id=""C70039""><span class=""scolor"" style=""background-color: rgb(199, 0, 57);"" onclick=""selectcolor(this);""></span></li>
        <li id=""6DC8A4""><span class=""scolor"" style=""background-color: rgb(109, 200, 164);"" onclick=""selectcolor(this);""></span></li>
        <li id=""AFB33E""><span class=""scolor"" style=""background-color: rgb(175, 179, 62);"" onclick=""selectcolor(this);""></span></li>
        <li id=""de6800""><span class=""scolor"" style=""background-color: rgb(222, 104, 0);"" onclick=""selectcolor(this);""></span></li>
      </ul>
    </div>
  </div>
  <div class=""detail-view"" id=""leave_report"" style=""display: none;"">
      <div class=""content-header"">"))
            html.Add(ChangeLanguageForText("Report"))
            ' In the report toolbar, the CSV icon calls ExportReport on the scripting object, and
            ' the zoom icon, titled Detail/Summary, calls showreportzoom.
            html.Add(New XCData("</div>
      <div class=""advanced-search"">
        <div class=""input-row"">
          <span class=""rep-tools"">
            <img id=""export-report"" class=""export-report"" onmouseover=""changereportexport(this)"" onmouseout=""changereportexport(this)"" onclick=""window.external.ExportReport();"" src="""))
            html.Add(exportCSV)
            html.Add(New XCData(""" title="""))
            html.Add(ChangeLanguageForText("Export CSV"))
            html.Add(New XCData(""">
            <img id=""report-zoom"" class=""report-zoom"" onmouseover=""changereportzoomicon(this)"" onmouseout=""changereportzoomicon(this)"" onclick=""showreportzoom(this);"" src="""))
            html.Add(zoomin)
            html.Add(New XCData(""" title="""))
            html.Add(ChangeLanguageForText("Detail/Summary"))
            html.Add(New XCData(""">
          </span>
          <div class=""leadvancedate"" onclick='javascript: showackusers(""leadvancedate"", 32);'><span id='spndtcaption'>This Week</span><span class=""select-chev""></span></div>
          <div class=""ledisplayaddate""><span id=""spndisplaydate"">May 10, 2022 - May 10, 2022</span><span class=""dt-up"" onclick='doupdate();' title=""Next""></span><span class=""dt-down"" onclick='dodowndate();' title=""Previous""></span></div>"))
            ' Each preset passes a two-letter code to changedate beside its label. The custom
            ' range passes CU to applycustomdate together with the two date inputs. The codes are
            ' concatenated into the markup as literals.
            html.Add(New XCData("
          <div class=""popover-container"">
            <div class=""popover"" id=""au_leadvancedate"" style=""display: none;"">
              <div class=""popover-content"">
                <ul class=""popover-list"">
                  <li class=""popover-item""><a href=""javascript:changedate('" & "TO" & "');"">"))
            html.Add(ChangeLanguageForText("Today"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "YE" & "');"">"))
            html.Add(ChangeLanguageForText("Yesterday"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "TW" & "');"">"))
            html.Add(ChangeLanguageForText("This Week"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "LW" & "');"">"))
            html.Add(ChangeLanguageForText("Last Week"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "TM" & "');"">"))
            html.Add(ChangeLanguageForText("This Month"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "LM" & "');"">"))
            html.Add(ChangeLanguageForText("Last Month"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "TQ" & "');"">"))
            html.Add(ChangeLanguageForText("This Quarter"))
            html.Add(New XCData("</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" & "LQ" & "');"">"))
            html.Add(ChangeLanguageForText("Last Quarter"))
            html.Add(New XCData("</a></li>

                  <li class=""popover-item custom"">"))
            html.Add(ChangeLanguageForText("Custom"))
            html.Add(New XCData(" <input tabindex=""1"" class=""form-control text-input start-date"" id=""txtstartdate"" type=""text"" data-rome-id=""0"">
                    <input tabindex=""2"" class=""form-control text-input end-date"" id=""txtenddate"" type=""text"" data-rome-id=""1"">
                    <input class=""btn btn-success pull-right"" id=""btnsearch"" onclick=""javascript: applycustomdate('" & "CU" & "');"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Apply"))
            html.Add(New XCData(""">
                  </li>
                </ul>
              </div>
            </div>
          </div>

          <span class=""select-wrap"" id=""cboleavetype-wrap"" onclick=""toggleSelectCombo(event, 'cboleavetype')"">
            <span class=""fcap"">"))
            html.Add(ChangeLanguageForText("Type:"))
            ' Each filter is a hidden select driven by a custom label and drop-down.
            ' LoadReportLeaveTypes fills the options of cboleavetype and cboduration, and any
            ' change runs advancedsearch.
            html.Add(New XCData("</span>
            <span class=""select-label"" id=""cboleavetype-label""></span>
            <span class=""select-chev""></span>
            <select tabindex=""3"" class=""hidden-select"" id=""cboleavetype"" onchange=""advancedsearch();""></select>
          </span>
          <div class=""select-drop"" id=""cboleavetype-drop""></div>
          <span class=""select-wrap"" id=""cboduration-wrap"" onclick=""toggleSelectCombo(event, 'cboduration')"">
            <span class=""fcap"">"))
            html.Add(ChangeLanguageForText("Duration:"))
            html.Add(New XCData("</span>
            <span class=""select-label"" id=""cboduration-label""></span>
            <span class=""select-chev""></span>
            <select tabindex=""4"" class=""hidden-select"" id=""cboduration"" onchange=""advancedsearch();""></select>
          </span>
          <div class=""select-drop"" id=""cboduration-drop""></div>
          <span style='display:none;' class=""ad-caption"">"))
            html.Add(ChangeLanguageForText("Status:"))
            ' The status filter is rendered but hidden. Its blank option is -1, the same start
            ' value as _leaveStatus. The other options are LeaveStatus values converted with CInt
            ' and added as text nodes.
            html.Add(New XCData("</span>
          <select style='display:none;' tabindex=""4"" class=""form-control lstatus"" id=""cboleavestatus"">
            <option value=""-1""></option>
            <option value="""))
            html.Add(CInt(LeaveStatus.Pending))
            html.Add(New XCData(""">"))
            html.Add(ChangeLanguageForText("Pending"))
            html.Add(New XCData("</option>
            <option value="""))
            html.Add(CInt(LeaveStatus.Approved))
            html.Add(New XCData(""">"))
            html.Add(ChangeLanguageForText("Approved"))
            html.Add(New XCData("</option>
            <option value="""))
            html.Add(CInt(LeaveStatus.DENIED))
            html.Add(New XCData(""">"))
            html.Add(ChangeLanguageForText("Declined"))
            html.Add(New XCData("</option>
            <option value="""))
            html.Add(CInt(LeaveStatus.CANCEL_REQUEST))
            html.Add(New XCData(""">"))
            html.Add(ChangeLanguageForText("Cancelled"))
            html.Add(New XCData("</option>
          </select>
          <div class=""next-row-search"">
            <span class=""fcap"">"))
            html.Add(ChangeLanguageForText("Users/Departments"))
            html.Add(New XCData("</span>
            <ul class=""search-user followers lfollowers"" id=""ui-users-report"" onclick=""document.getElementById('fsearch-report').focus();"">
              <li class=""noborder"">
                 <input tabindex=""5"" class=""form-control text-input search-input"" id=""fsearch-report"" onkeydown=""javascript: selectfollower(this, event, '-report');"" onkeyup=""javascript: searchfollowers(this, event, '-report');"" type=""text""><input disabled=""disabled"" class=""form-control text-input search-suggestion"" id=""fsuggestion-report"" type=""text"">
                 <div id='follower-search-list-report' class='follower-search-list'></div>
              </li>
            </ul>
            <input class=""btn btn-xs btn-success pull-right"" id=""btnsearch"" onclick=""javascript: advancedsearch();"" type=""button"" value="""))
            html.Add(ChangeLanguageForText("Search"))
            html.Add(New XCData(""">
          </div>
        </div>
      </div>
      <img id=""wait-load"" class=""wait-load"" src="""))
            html.Add(loadSrcPath)
            ' wait-load is the spinner switched by togglewaitload, and leave_report_container
            ' receives the table passed to loadreporttable.
            html.Add(New XCData(""">
      <div class=""report-box"">
        <div id='leave_report_container'></div>
      </div>
   </div>
</div>
               "))
            ' Value is used, not ToString, so the result carries no XML wrapper and no escaping.
            Return html.Value
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one pending-leave card. Remote leaves (RemoteServerID above 0) take the name from the
    ''' task and a photo found by that name. Local leaves resolve CreatedBy to a user and return an
    ''' empty string when that user is unknown, which LoadNewLeaves skips. On an exception the
    ''' function returns Nothing.
    ''' </summary>
    Private Function GetLeaveApproveHtml(leaveArg As OTProjectTaskArgs) As String
        Try
            Dim fullName As String, photoPath As String

            If leaveArg.RemoteServerID > 0 Then
                fullName = leaveArg.CreatedByName
                photoPath = UserServices.GetUserPhotoPath(Nothing, fullName)
            Else
                Dim user As UserInfo = UserServices.GetUser(leaveArg.CreatedBy)
                If (user Is Nothing) Then Return String.Empty
                fullName = user.Name
                photoPath = UserServices.GetUserPhotoPath(user, "")
            End If

            'declare
            Dim sbhtml As New StringBuilder
            ' Ids are matched together with RemoteServerID, so equal Ids from two servers pick
            ' different types. With no match, the colored accent bar and the type chip are left
            ' out.
            Dim leaveType = _allServersLeaveTypes.Where(Function(le) le.Id = leaveArg.TaskStatusID AndAlso le.RemoteServerID = leaveArg.RemoteServerID).FirstOrDefault()
            Dim hasReason = Not String.IsNullOrEmpty(leaveArg.Description)
            Dim commentsIconPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_b_18, "plus_b_18.png")
            Dim workingDays As String = String.Empty
            ' GetLeaveOnHtml returns the date markup and fills workingDays through its ByRef
            ' parameter. That text becomes the days part of the middle row and is shown after a
            ' dot separator only when it is not empty.
            Dim leaveOnDate As String = Me.GetLeaveOnHtml(leaveArg, workingDays)
            Dim timeOffHtml As String = String.Empty

            Select Case leaveArg.Duration
                Case LeaveDuration.Leave
            End Select
            timeOffHtml = workingDays

            With sbhtml
                ' The card id, la_ followed by ServerTaskID, matches the task IDs given to
                ' checkandaddleavepending and deleteleavependings.
                .AppendFormat("<div id='la_{0}' class='lreq'>", leaveArg.ServerTaskID)

                'line
                If leaveType IsNot Nothing Then
                    .AppendFormat("<span class='lreq-accent' style='background-color:{0}'></span>", HttpHtmlEncode(leaveType.Color))
                End If

                'top
                .Append("<div class='lreq-top'>")
                .AppendFormat("<span class='lreq-when'>{0}</span>", ToSystemDateTimeFormat(leaveArg.CreatedDate))
                .AppendFormat("<img class='lreq-photo' src='{0}' />", HttpHtmlEncode(photoPath))
                .AppendFormat("<span class='lreq-name'>{0}</span>", HttpHtmlEncode(fullName))
                If leaveType IsNot Nothing Then
                    .AppendFormat("<span class='lreq-chip'><i style='background-color:{0}'></i>{1}</span>", HttpHtmlEncode(leaveType.Color), HttpHtmlEncode(leaveType.Name))
                End If
                .Append("</div>")

                'mid
                .Append("<div class='lreq-mid'>")
                ' leaveOnDate is markup produced by LeaveActions and is inserted without encoding.
                .AppendFormat("<span class='lreq-date'>{0}</span>", leaveOnDate)
                If Not String.IsNullOrEmpty(timeOffHtml) Then
                    .Append("<span class='lreq-sep'>&#183;</span>")
                    .AppendFormat("<span class='lreq-days'>{0}</span>", timeOffHtml)
                End If
                .Append("</div>")

                ' The reason and the notify message each get their own block, shown only when not
                ' empty; both are HTML-encoded.
                If hasReason Then
                    .AppendFormat("<div class='lreq-reason'>{0}</div>", HttpHtmlEncode(leaveArg.Description))
                End If

                If Not String.IsNullOrEmpty(leaveArg.NotifyMessage) Then
                    .AppendFormat("<div class='lreq-reason'>{0}</div>", HttpHtmlEncode(leaveArg.NotifyMessage))
                End If

                'footer
                .Append("<div class='lreq-foot'>")
                .Append("<span class='comments-arrow' onclick='showapprovercomments(this);'>")
                .AppendFormat("<img src='{0}' /> {1}", commentsIconPath, ChangeLanguageForText("Comments"))
                .Append("</span>")
                .Append("<span class='lreq-btns'>")
                ' Decline and Accept call updateleavestatus with the task ID, the LeaveStatus
                ' value and the RemoteServerID. Decline sends DENIED and Accept sends Approved.
                .AppendFormat("<span class='mgmt-btn no decline noselect' onclick='updateleavestatus({0}, {1}, {2})'><i class='mico'></i>{3}</span>", leaveArg.ServerTaskID, CInt(LeaveStatus.DENIED), leaveArg.RemoteServerID, ChangeLanguageForText("Decline"))
                .AppendFormat("<span class='mgmt-btn ok accept noselect' onclick='updateleavestatus({0}, {1}, {2})'><i class='mico'></i>{3}</span>", leaveArg.ServerTaskID, CInt(LeaveStatus.Approved), leaveArg.RemoteServerID, ChangeLanguageForText("Accept"))
                .Append("</span>")
                .Append("<div class='approver-comments-box'>")
                .Append(ChangeLanguageForText("Comments"))
                ' The comments box is a contenteditable div with an empty pre inside, opened from
                ' the Comments link through showapprovercomments.
                .Append("<div tabindex='1' class='approver-comments' id='txtreason' contenteditable='true' onkeydown='oncotenteditabledivkeydown(this, event);'>")
                .Append("<pre></pre></div>")
                .Append("</div>")

                .Append("</div>")

                .Append("</div>")
            End With

            'get the html
            Return sbhtml.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the four cells of an editable holiday row and passes them to addholidayrow. The first
    ''' is a date box: its input holds the rome date format and its span shows the text from
    ''' ConvertDateToDisplay, which takes isEveryYear into account. Then come the encoded name, the
    ''' every-year checkbox (checked when isEveryYear is True) and a trash icon that removes the
    ''' row.
    ''' </summary>
    Private Function AddHoliDayRow(name As String, dt As Date, isEveryYear As Boolean) As String
        Try
            Dim trashIconPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
            Dim trashIconRedPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")
            Dim holidayDate As String = String.Format("<div class='holiday-date-box'><span>{1}</span><input class='holiday-date' type='text' onchange='javascript:onholidaydatechange(this);' value='{0}' /></div>", TaskActions.DisplayRomeDateOnlyFormat(dt), ConvertDateToDisplay(dt, isEveryYear))
            Dim holidayName As String = String.Format("<input class='holiday-name' type='text' onkeyup='onkeyupholidayevent(this);' placeholder='Name...' value='{0}' />", HttpHtmlEncode(name))
            Dim holidayisEveryYear As String = String.Format("<label><input type='checkbox' class='holiday-year' {0} onchange='onholidaycheckboxchange(this);' /><span class='noselect'>Every Year</span></label>", IIf(isEveryYear, "checked='checked'", ""))
            Dim trashIcon As String = String.Format("<img class='cursor-p' src='{0}' onclick='removeholidayrow(this);' onmouseover='changetrashicon(this)' onmouseout='changetrashicon(this)' />", trashIconPath)
            webLeave.Document.InvokeScript("addholidayrow", New String() {holidayDate, holidayName, holidayisEveryYear, trashIcon})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds a blank row dated now that does not repeat each year. LoadEditCalendarSettings calls it
    ''' after the saved holidays so there is always a free row for a new one.
    ''' </summary>
    Public Function AddEmptyHoliDayRow() As String
        Try
            Me.AddHoliDayRow(String.Empty, Now, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a display card identified by dltype_ plus the type ID, with the name and color
    ''' encoded. The result is assigned to the function name, so on an exception the function
    ''' returns Nothing.
    ''' </summary>
    Private Function GetLeaveTypeDisplayHtml(typeID As Long, name As String, color As String) As String
        Try
            GetLeaveTypeDisplayHtml = String.Format("<div id='dltype_{2}' class='lt-card'><span class='lt-swatch' style='background-color: {1};'></span><span class='lt-name'>{0}</span></div>", HttpHtmlEncode(name), HttpHtmlEncode(color), typeID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends one editable leave-type row to addleavetyperow. System types (isDefault True) get a
    ''' lock icon with a tooltip instead of the trash button, so the page offers no remove action
    ''' for them. leaveTypeID is placed in a String array and so is passed as text; it is 0 for a
    ''' row added through AddEmptyLeaveTypeEditHtml.
    ''' </summary>
    Private Sub AddLeaveTypeEditHtml(leaveTypeID As Long, leaveTypeName As String, leaveTypeColor As String, Optional isDefault As Boolean = False)
        Try
            Dim removeIconPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
            Dim removeIconPathRed = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")
            Dim noRemoveIconPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.info_14, "info_14.png")

            Dim removeHtml As String
            If isDefault Then
                removeHtml = String.Format("<span class='lt-del lock' title=""System defined items can't be delete""><img src='{0}' /></span>", noRemoveIconPath)
            Else
                removeHtml = String.Format("<span class='lt-del' onclick='removeleavetyperow(this);' onmouseover='changetrashicon(this)' onmouseout='changetrashicon(this)'><img class='cursor-p' src='{0}' /></span>", removeIconPath)
            End If
            Dim nameHtml As String = String.Format("<div class='lt-field'><input class='ltype-name' type='text' value='{0}' placeholder='Enter Name...' onkeyup='onleavetypekeyupevent(this);' onfocus='onleavetypefocus(this);' onblur='onleavetypeblur(this);' /></div>", HttpHtmlEncode(leaveTypeName))
            Dim colorHtml As String = String.Format("<span class='lt-rail' style='background-color: {0}'></span><span class='lt-cbtn' onclick='showcolorpicker(this, event)'><span class='color-picker' style='background-color: {0}'></span><span class='cv'></span></span>", HttpHtmlEncode(leaveTypeColor))
            Dim delHtml = removeHtml

            webLeave.Document.InvokeScript("addleavetyperow", New String() {leaveTypeID, nameHtml, colorHtml, delHtml})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AddEmptyLeaveTypeEditHtml()
        Try
            ' A new row starts with ID 0, an empty name and a random color from Plugin.Func.
            AddLeaveTypeEditHtml(0, "", Plugin.Func.GetRandomColor, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to LeaveActions with the app temp path and _leaveSettings.Calendar, so settings
    ''' must be loaded; the callee fills totalWorkingDays. On an exception the function returns
    ''' Nothing.
    ''' </summary>
    Private Function GetLeaveOnHtml(leaveArg As OTProjectTaskArgs, ByRef totalWorkingDays As String) As String
        Try
            Return BELREDOR.Plugin.LeaveActions.GetLeaveOnHtml(APP_TEMP_PATH, leaveArg, _leaveSettings.Calendar, totalWorkingDays, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Subscribes to theme, message and task events raised elsewhere. RemoveHandlers names the same
    ''' handlers on this instance, which is what lets FormClosed detach them.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler LeaveEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
            AddHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
            AddHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
            AddHandler TaskEventHandlers.AfterAddEvent, AddressOf OnAfterAddEvent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler LeaveEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
            RemoveHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
            RemoveHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
            RemoveHandler TaskEventHandlers.AfterAddEvent, AddressOf OnAfterAddEvent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-applies the theme: it appends a fresh theme sheet, recomputes the body classes and then
    ''' recolors the border form.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet(webLeave)
            SetBackgroundColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the message onto the form's thread with BeginInvoke, so the browser is only touched
    ''' from there. BeginInvoke needs a window handle, so nothing is queued until the form has been
    ''' created.
    ''' </summary>
    Private Sub OnThreadMessageReceived(ByVal msg As Packet.protocol.client.Message)
        Try
            If Not Me.Created Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(msg)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches server replies. cmd stays 0 when the attribute is missing, so such messages match
    ''' no case and are ignored. LEAVE messages are dispatched by their leavemode. Leave type and
    ''' approver changes are also forwarded to the plugin named Meeting, and status changes are only
    ''' forwarded.
    ''' </summary>
    Public Sub OnMessageReceived(ByVal msg As Packet.protocol.client.Message)
        Try
            Dim cmd As BELREDOR.Common.Commands.CAD
            If msg.HasAttribute("cmd") Then cmd = CInt(msg.GetAttribute("cmd"))
            Select Case cmd
                Case Common.Commands.CAD.LEAVE
                    Dim leaveMode As String = msg.GetAttribute("leavemode")
                    Select Case leaveMode
                        Case "SETTINGS"
                            ProcessLeaveSettings(msg)
                        Case "ADDCALENDARSETTINGS"
                            ProcessCalendarSettings(msg)
                        Case "ADDLEAVETYPES"
                            ProcessLeaveType(msg)
                            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
                        Case "ADDAPPROVER"
                            ProcessApprover(msg)
                            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
                        Case "UPDATESTATUS", "UPDATESTATUSCOMMENTS"
                            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
                        Case "SUMMARYREPORT"
                            ProcessLeaveSummaryReportFromServer(msg)
                        Case "DETAILREPORT"
                            ProcessLeaveDetailsReportFromServer(msg)
                    End Select
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Handling incoming message"

    ''' <summary>
    ''' Stores the sync date, then caches the settings body in the local database. An empty body
    ''' falls back to the calendar_settings value cached by an earlier sync, and if no settings
    ''' result the method stops before drawing. The merge comes first because the cards from
    ''' LoadLeaves and the report filter read the merged type lists. LoadReportLeaveTypes(True)
    ''' fills both the type filter and the duration filter.
    ''' </summary>
    Private Sub ProcessLeaveSettings(msg As Packet.protocol.client.Message)
        Try
            Dim syncDate As String = msg.GetAttribute("syncdate")

            Dim otSettings As OTSettings = New OTSettings
            ' The sync date is saved on every SETTINGS message, even when the body is empty.
            otSettings.AddSetting(OTDB, "leave_sync_date", syncDate)

            Dim settings As String = msg.Body
            If String.IsNullOrEmpty(settings) Then
                settings = otSettings.GetSettingValue(OTDB, "calendar_settings")
            Else
                otSettings.AddSetting(OTDB, "calendar_settings", settings)
            End If

            _leaveSettings = ToClassObject(Of BELREDOR.Plugin.LeaveSettings)(settings)
            If _leaveSettings Is Nothing Then Exit Sub

            'get leave of app
            Me.MergeRemoteServerLeaveTypes()
            Me.LoadApprovers()
            Me.LoadLeaveTypes()
            Me.LoadLeaves()
            Me.LoadReportLeaveTypes(True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds both type lists from scratch, starting with the local types. Each remote setting's
    ''' Type ends in the server ID: calendar_user_settings_12 gives 12. When the remainder is not a
    ''' number, TryParse sets remoteServerID to 0. Empty values, values that do not convert, and
    ''' settings without types are skipped.
    ''' </summary>
    Private Sub MergeRemoteServerLeaveTypes()
        Try
            Dim remoteServerID As Long
            Dim calendarUserSettings As List(Of OTSettingArgs) = New OTSettings().GetRemoteServerSettingValues(OTDB, "calendar_user_settings")
            _allServersLeaveTypes = New List(Of BELREDOR.Plugin.LeaveTypeArgs)
            _mergeLeaveTypes = New List(Of BELREDOR.Plugin.LeaveTypeArgs)

            _allServersLeaveTypes.AddRange(_leaveSettings.LeaveTypes)
            _mergeLeaveTypes.AddRange(_leaveSettings.LeaveTypes)

            For Each sett In calendarUserSettings
                If String.IsNullOrEmpty(sett.Value) Then Continue For
                Long.TryParse(sett.Type.Replace("calendar_user_settings_", ""), remoteServerID)
                Dim userSetting As BELREDOR.Plugin.UserLeaveSettings = ToClassObject(Of BELREDOR.Plugin.UserLeaveSettings)(sett.Value)
                If userSetting Is Nothing Then Continue For
                If userSetting.LeaveTypes Is Nothing Then Continue For

                ' Remote types are copied into new objects so each copy carries its server ID
                ' without changing the deserialized settings.
                Dim leTypes = userSetting.LeaveTypes.Select(Function(lt) New BELREDOR.Plugin.LeaveTypeArgs() With {
                                                            .Id = lt.Id,
                                                            .Name = lt.Name,
                                                            .Color = lt.Color,
                                                            .IsDefault = lt.IsDefault,
                                                            .RemoteServerID = remoteServerID
                                                            }).ToList
                _allServersLeaveTypes.AddRange(leTypes)
                ' Only names the merged list lacks are added: with a local Sick and a remote Sick
                ' and Study, only Study joins. ToList runs the filter fully before AddRange, so
                ' names are compared against the list as it stood before this server's batch.
                _mergeLeaveTypes.AddRange(leTypes.Where(Function(lt)
                                                            Return Not _mergeLeaveTypes.Select(Function(localLT) localLT.Name).Contains(lt.Name)
                                                        End Function).ToList)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows only this server's own types, not remote ones. When there are none, the call is
    ''' skipped and the page keeps what it showed before.
    ''' </summary>
    Private Sub LoadLeaveTypes()
        Try
            Dim sb As New StringBuilder()
            For Each leaveType In _leaveSettings.LeaveTypes
                sb.Append(Me.GetLeaveTypeDisplayHtml(leaveType.Id, leaveType.Name, leaveType.Color))
            Next
            If sb.Length > 0 Then
                webLeave.Document.InvokeScript("assigndisplayleavetype", New String() {sb.ToString()})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the edit rows and re-adds each local type with its IsDefault flag, so system types
    ''' come back locked.
    ''' </summary>
    Public Sub LoadEditLeaveTypes()
        Try
            webLeave.Document.InvokeScript("clearleavetyperows")
            For Each leaveType In _leaveSettings.LeaveTypes
                Me.AddLeaveTypeEditHtml(leaveType.Id, leaveType.Name, leaveType.Color, leaveType.IsDefault)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the display view with the office start time and the non-working days joined by a comma
    ''' and space; Saturday and Sunday give "Saturday, Sunday". Holidays are cleared first, then
    ''' re-added with date text from ConvertDateToDisplay, which takes IsEveryYear into account.
    ''' </summary>
    Private Sub LoadCalendarSettings()
        Try
            webLeave.Document.InvokeScript("updatedisplaycalendar", New String() {_leaveSettings.Calendar.OfficeStartTime, String.Join(", ", _leaveSettings.Calendar.NonWorkingDays)})

            'holidays
            webLeave.Document.InvokeScript("cleardisplayholiday")
            If _leaveSettings.Calendar.Holidays.Count > 0 Then
                'update
                For Each holiday In _leaveSettings.Calendar.Holidays
                    webLeave.Document.InvokeScript("adddisplayholiday", New String() {holiday.Name, ConvertDateToDisplay(CDate(holiday.HolidayDate), holiday.IsEveryYear)})
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one row per approver in settings order; AddApprover skips approvers whose user is
    ''' unknown locally.
    ''' </summary>
    Private Sub LoadApprovers()
        Try
            For Each approver In _leaveSettings.Approvers
                Me.AddApprover(approver)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one approver row: the approver's photo and name, an Applicants section and, only
    ''' when it has entries, a Notify Users section. IsDefault is forced to False on the passed
    ''' object, which in LoadApprovers is the settings entry itself, before its bit value goes to
    ''' adddisplayapprover.
    ''' </summary>
    Private Sub AddApprover(approver As BELREDOR.Plugin.LeaveApproverArgs)
        Try
            Dim user = UserServices.GetUser(approver.UserID)
            If user Is Nothing Then Exit Sub

            Dim approverPhotoPath As String = UserServices.GetUserPhotoPath(user, "")
            Dim approverTags As String = String.Format("<img src='{0}' />{1}", HttpHtmlEncode(approverPhotoPath), HttpHtmlEncode(user.Name))

            'get followers
            Dim sbFollowers As New StringBuilder
            sbFollowers.AppendFormat("<span class='acap'>{0}</span>", ChangeLanguageForText("Applicants"))
            sbFollowers.Append(Me.GetApproverUserTags(approver.Users))

            Dim tmp As String = Me.GetApproverUserTags(approver.NotifyUsers)
            If Not String.IsNullOrEmpty(tmp) Then
                sbFollowers.AppendFormat("<span class='acap acap-2'>{0}</span>", ChangeLanguageForText("Notify Users"))
                sbFollowers.Append(tmp)
            End If

            'add
            approver.IsDefault = False
            webLeave.Document.InvokeScript("adddisplayapprover", New String() {approver.ApproverID, approverTags, sbFollowers.ToString, CBit(approver.IsDefault)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a stored user list into tags. "-1" means all users. Otherwise entries are
    ''' comma-separated value||marker pairs: marker D makes the value a department name, and any
    ''' other marker makes it a user ID. "Sales||D,42||U" gives a Sales folder tag and then user
    ''' 42's tag if that user is known. Entries without || are skipped. A non-numeric user ID
    ''' throws, is logged, and the function returns Nothing.
    ''' </summary>
    Private Function GetApproverUserTags(users As String) As String
        Try
            Dim allUserPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.alluser_18, "alluser_18.png")
            Dim departPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_18, "folder_18.png")

            Dim sb As New StringBuilder
            If users = "-1" Then
                sb.AppendFormat("<span class='utag'><img class='approver-img border-radius-0' src='{0}' />{1}</span>", allUserPath, ChangeLanguageForText("All Users"))
            ElseIf Not String.IsNullOrEmpty(users) Then
                Dim u As UserInfo
                Dim items() As String
                For Each strUser As String In Split(users, ",")
                    items = Split(strUser, "||")
                    If items.Length >= 2 Then
                        Select Case items(1)
                            Case "D"
                                sb.AppendFormat("<span class='utag'><img class='approver-img border-radius-0' src='{1}' />{0}</span>", HttpHtmlEncode(items(0)), departPath)
                            Case Else
                                ' Unknown user IDs are skipped here without a request, unlike in
                                ' AddUsersToList.
                                u = UserServices.GetUser(CLng(items(0)))
                                If u IsNot Nothing Then
                                    sb.AppendFormat("<span class='utag'><img class='approver-img' src='{1}' />{0}</span>", HttpHtmlEncode(u.Name), HttpHtmlEncode(UserServices.GetUserPhotoPath(u, "")))
                                End If
                        End Select
                    End If
                Next
            End If

            'return
            Return sb.ToString

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Fills the edit view from settings. It sets the start time, re-adds the non-working day chips
    ''' with 0 as the second argument, and adds the saved holiday rows plus one blank row, which
    ''' then gets the focus.
    ''' </summary>
    Public Sub LoadEditCalendarSettings()
        Try
            webLeave.Document.InvokeScript("editcalendarstarttime", New String() {_leaveSettings.Calendar.OfficeStartTime})
            'add non working day
            webLeave.Document.InvokeScript("clearnonworkingday")
            For Each nonworkingDay In _leaveSettings.Calendar.NonWorkingDays
                webLeave.Document.InvokeScript("addnonworkingdayhtml", New String() {nonworkingDay, 0})
            Next

            'add holiday
            webLeave.Document.InvokeScript("clearholidayrows")
            If _leaveSettings.Calendar.Holidays.Count > 0 Then
                For Each holiday In _leaveSettings.Calendar.Holidays
                    Me.AddHoliDayRow(holiday.Name, holiday.HolidayDate, holiday.IsEveryYear)
                Next
            End If
            Me.AddEmptyHoliDayRow()

            'focus last row
            webLeave.Document.InvokeScript("focusholiydayslastrow")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the approver editor. _approverID is set first because the deferred user lookups
    ''' compare against it. ID 0 starts a new approver with ALL Users as the only applicant. For an
    ''' existing approver whose user is missing from the local cache, the user is requested and the
    ''' field is first filled with an empty name and ID 0, for AddDeniedUser to complete later. An
    ''' unknown approverID leaves approver Nothing, and the resulting exception is logged.
    ''' </summary>
    Public Sub EditApprover(approverID As Long)
        Try
            Dim allUserIconPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.all_user, "all_user.png")

            _approverID = approverID

            'start display
            webLeave.Document.InvokeScript("clearapproverfollowers")
            If approverID = 0 Then
                ' -1 with the empty suffix puts ALL Users into the applicants list, the same entry
                ' AddUsersToList shows for a stored "-1".
                webLeave.Document.InvokeScript("addfollowertolist", New String() {"ALL Users", -1, allUserIconPath, String.Empty, String.Empty})
                Exit Sub
            End If
            'editing approver
            Dim approver = _leaveSettings.Approvers.Where(Function(a) a.ApproverID = approverID).FirstOrDefault

            Dim userName As String = String.Empty
            Dim photoPath As String = String.Empty
            Dim user = UserServices.GetUser(approver.UserID)
            Dim userID As Long
            If user IsNot Nothing Then
                userID = user.UserId
                userName = user.Name
                photoPath = UserServices.GetUserPhotoPath(user, "")
            Else
                RequestDeniedUser(New Long() {approver.UserID})
            End If

            webLeave.Document.InvokeScript("addapprovertolist", New String() {userName, userID, photoPath, "", approverID})

            'add users and notify users
            Me.AddUsersToList(approver.Users, String.Empty)
            Me.AddUsersToList(approver.NotifyUsers, "-notifyuser")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills one picker, chosen by suffix: empty for applicants, -notifyuser for notify users. "-1"
    ''' shows ALL Users. Otherwise departments are matched by name against the group list, and users
    ''' against all known users, and IDs with no known user are requested. "Sales||D,42||U,77||U"
    ''' with only user 42 known shows Sales and user 42, then requests 77.
    ''' </summary>
    Private Sub AddUsersToList(users As String, suffix As String)
        Try
            If String.IsNullOrEmpty(users) Then Exit Sub
            Dim allUserIconPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.all_user, "all_user.png")

            If users = "-1" Then 'all user
                webLeave.Document.InvokeScript("addfollowertolist", New String() {"ALL Users", -1, allUserIconPath, String.Empty, suffix})
            Else
                Dim followers As New List(Of Long)
                Dim departments As New List(Of String)
                Me.ConvertApprovingUsers(users, departments, followers)

                If departments IsNot Nothing AndAlso departments.Count > 0 Then
                    Dim groups = BELREDOR.User.UserServices.GetGroupList()
                    Dim departmentIconPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_18, "folder_18.png")
                    ' Departments missing from the group list are not shown, and unlike users they
                    ' are not requested.
                    groups = groups.Where(Function(g) departments.Contains(g.Groupname)).ToList()
                    For Each group In groups
                        webLeave.Document.InvokeScript("addfollowertolist", New String() {group.Groupname, group.Groupname, departmentIconPath, "D", suffix})
                    Next
                End If

                If followers IsNot Nothing AndAlso followers.Count > 0 Then
                    Dim followerUsers() As UserInfo = UserServices.GetAllUsers().Where(Function(u) followers.Contains(u.UserId)).Select(Function(u) u).ToArray()
                    If followerUsers IsNot Nothing AndAlso followerUsers.Count > 0 Then
                        For Each user As UserInfo In followerUsers
                            webLeave.Document.InvokeScript("addfollowertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, ""), String.Empty, suffix})
                        Next
                    End If

                    'check for denied
                    Dim notFoundU() As Long = followers.Where(Function(f) (From u In followerUsers Select u.UserId).ToList().Contains(f) = False).ToArray
                    If notFoundU IsNot Nothing AndAlso notFoundU.Count > 0 Then
                        Me.RequestDeniedUser(notFoundU)
                    End If

                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits a stored list into the two lists the caller owns: D entries go to departments, and
    ''' all others go to approvingUsers as numbers. An entry without || fails at items(1); the
    ''' exception is logged, and the lists keep what was added before that entry.
    ''' </summary>
    Private Sub ConvertApprovingUsers(users As String, departments As List(Of String), approvingUsers As List(Of Long))
        Try
            If String.IsNullOrEmpty(users) Then Exit Sub

            Dim strUsers() As String = Split(users, ",")
            Dim items() As String

            'check department
            If strUsers.Count > 0 Then
                For Each u1 In strUsers
                    items = Split(u1, "||")
                    Select Case items(1)
                        Case "D" 'group
                            departments.Add(items.First)

                        Case Else 'user
                            approvingUsers.Add(CLng(items(0)))

                    End Select
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a saved leave type list. It ends edit mode on the page, replaces the local types
    ''' with the array in the body, rebuilds both merged lists, and redraws the type cards and the
    ''' report type filter. False leaves the duration filter as it is.
    ''' </summary>
    Private Sub ProcessLeaveType(msg As Packet.protocol.client.Message)
        Try
            'cancel the update function
            webLeave.Document.InvokeScript("canceleavetype")

            _leaveSettings.LeaveTypes = ToClassObject(Of BELREDOR.Plugin.LeaveTypeArgs())(msg.Body).ToList()
            MergeRemoteServerLeaveTypes()

            'load leave type
            Me.LoadLeaveTypes()
            Me.LoadReportLeaveTypes(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces only the calendar part of the settings; nothing on the page is redrawn here.
    ''' </summary>
    Private Sub ProcessCalendarSettings(msg As Packet.protocol.client.Message)
        Try
            _leaveSettings.Calendar = ToClassObject(Of BELREDOR.Plugin.CalendarSettings)(msg.Body)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a saved approver and returns the page to the approver list. A reply with UserID 0
    ''' and no Users deletes the matching approver from settings and returns before anything is
    ''' drawn. For an existing approver only Users and NotifyUsers are copied into the stored entry;
    ''' a new approver is added. In both cases the row is drawn from the received object.
    ''' </summary>
    Private Sub ProcessApprover(msg As Packet.protocol.client.Message)
        Try
            webLeave.Document.InvokeScript("showapproverlist")
            Dim result = ToClassObject(Of BELREDOR.Plugin.LeaveApproverArgs)(msg.Body)
            Dim currApprover = _leaveSettings.Approvers.Where(Function(a) a.ApproverID = result.ApproverID).FirstOrDefault

            If currApprover IsNot Nothing Then
                'delete
                If result.UserID = 0 AndAlso String.IsNullOrEmpty(result.Users) Then
                    _leaveSettings.Approvers.Remove(currApprover)
                    Exit Sub
                End If

                currApprover.Users = result.Users
                currApprover.NotifyUsers = result.NotifyUsers
            Else
                _leaveSettings.Approvers.Add(result)
            End If

            AddApprover(result)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only lists that contain at least one leave task (Source le) are passed on. The whole list is
    ''' queued to the UI thread and filtered there.
    ''' </summary>
    Private Sub OnReloadTasks(ByVal oTasks As List(Of OTProjectTaskArgs), noNeedSorting As Boolean, remoteServerID As Long)
        Try
            If oTasks.Where(Function(t) t.Source = "le").Count() = 0 Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub() Me.LoadNewLeaves(oTasks)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a card only for a pending leave assigned to the current user, matched by ID or by
    ''' display name. The delete test needs both the ID and the name to differ, or a status other
    ''' than Pending. A pending leave with another assignee ID but the current display name
    ''' therefore stays. The rest are removed in one call, then the page checks whether any cards
    ''' remain.
    ''' </summary>
    Private Sub LoadNewLeaves(leaveList As List(Of OTProjectTaskArgs))
        Try
            Dim deleteLeaves As New List(Of Long)
            Dim currentUserID As Long = UserServices.GetCurrentUserID
            Dim currentUserDisplayName As String = UserServices.GetCurrentUserDisplayName
            For Each leaveArg In leaveList
                If leaveArg.Source = "le" Then
                    If (leaveArg.AssigneeID <> currentUserID AndAlso leaveArg.AssigneeName <> currentUserDisplayName) OrElse leaveArg.PercentageComplete <> LeaveStatus.Pending Then
                        'delete this leave
                        deleteLeaves.Add(leaveArg.ServerTaskID)
                        Continue For
                    End If

                    'check htmlID on top
                    Dim leaveHtml = Me.GetLeaveApproveHtml(leaveArg)
                    If Not String.IsNullOrEmpty(leaveHtml) Then
                        webLeave.Document.InvokeScript("checkandaddleavepending", New String() {leaveArg.ServerTaskID, leaveHtml})
                    End If
                End If
            Next

            If deleteLeaves.Count > 0 Then
                Me.DeleteLeaves(deleteLeaves.ToArray())
            End If

            webLeave.Document.InvokeScript("checkleavesavailable")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes cards by task ID, with the IDs joined by commas: 5 and 9 give "5,9". An empty array
    ''' sends nothing.
    ''' </summary>
    Private Sub DeleteLeaves(taskIDs() As Long)
        Try
            If taskIDs.Count = 0 Then Exit Sub
            webLeave.Document.InvokeScript("deleteleavependings", New String() {String.Join(",", taskIDs)})
            webLeave.Document.InvokeScript("checkleavesavailable")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only deletions of leave tasks are handled, and they are queued to the UI thread before the
    ''' page is touched.
    ''' </summary>
    Private Sub OnDeletedTasks(ByVal taskIDs() As Long, source As String, remoteServerID As Long)
        Try
            If source <> "le" Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub() Me.DeleteLeaves(taskIDs)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts to a saved leave that already has a server ID. On the UI thread, ConvertEventDetalis
    ''' fills the type, date, days, time-off and approver texts, which go to updateeventdetails
    ''' together with the task ID.
    ''' </summary>
    Private Sub OnAfterAddEvent(pTaskArg As OTProjectTaskArgs)
        Try
            If pTaskArg.Source <> "le" OrElse pTaskArg.ServerTaskID = 0 Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim leaveOn As String = String.Empty, totalWorkingDays As String = String.Empty, totPermission As String = String.Empty
                                                 Dim approverName As String = String.Empty, leaveTypeName As String = String.Empty
                                                 Me.ConvertEventDetalis(pTaskArg, leaveTypeName, leaveOn, totalWorkingDays, totPermission, approverName)
                                                 webLeave.Document.InvokeScript("updateeventdetails", New String() {pTaskArg.ServerTaskID, leaveTypeName, leaveOn, totalWorkingDays, totPermission, approverName})
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for status changes: the status ID is turned into its label by
    ''' GetLeaveStatusDesc and sent to updateeventstatus with the event ID.
    ''' </summary>
    Private Sub OnUpdateEventStatus(source As String, eventID As Long, statusID As Long)
        Try
            If source <> "le" OrElse eventID = 0 Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim stateDesc = Me.GetLeaveStatusDesc(statusID)
                                                 webLeave.Document.InvokeScript("updateeventstatus", New String() {eventID, stateDesc})
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the report filters with value^label pairs separated by semicolons and led by an empty
    ''' pair. Merged types 3 Sick and 5 Annual give "^;3^Sick;5^Annual;", and the trailing semicolon
    ''' is cut to "^;3^Sick;5^Annual". The length test always passes because of the leading pair;
    ''' with no types the string becomes "^".
    ''' </summary>
    Private Sub LoadReportLeaveTypes(Optional needDuration As Boolean = True)
        Try
            Dim sb As New StringBuilder
            sb.Append("^;")
            For Each leType In _mergeLeaveTypes
                sb.AppendFormat("{0}^{1};", leType.Id, leType.Name)
            Next
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                webLeave.Document.InvokeScript("loadreportselectbox", New String() {"cboleavetype", sb.ToString})
            End If

            'load duration
            If needDuration Then
                sb.Clear()
                sb.Append("^;")
                ' The duration list holds only Leave and Time Off and is built without a trailing
                ' semicolon, so nothing is cut.
                sb.AppendFormat("{1}^{0};", ChangeLanguageForText("Leave"), CInt(LeaveDuration.Leave))
                sb.AppendFormat("{1}^{0}", ChangeLanguageForText("Time Off"), CInt(LeaveDuration.PERMISSION))
                webLeave.Document.InvokeScript("loadreportselectbox", New String() {"cboduration", sb.ToString})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists each type with the selected name across servers as Id_RemoteServerID, joined by
    ''' commas. Sick with local Id 3 and Id 7 on server 12 gives "3_0,7_12"; an unmatched name gives
    ''' an empty string.
    ''' </summary>
    Private Function GetLeaveTypesWithRemoteServerID() As String
        Try
            Dim concat = ","
            Return String.Join(concat, (From lt In _allServersLeaveTypes
                                        Where lt.Name = _leaveType
                                        Select String.Format("{0}_{1}", lt.Id, lt.RemoteServerID)).ToArray)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The Long result is returned as text through implicit conversion and sent as the report's
    ''' type argument.
    ''' </summary>
    Private Function GetLeaveType() As String
        Try
            ' Only the local type (RemoteServerID 0) with the selected name counts. A name that only
            ' another server has gives -1, which no leave on this server has; a name no server has ("All")
            ' gives 0, which the server takes as no type filter.
            Return (From lt In _allServersLeaveTypes
                    Where lt.Name = _leaveType AndAlso lt.RemoteServerID = 0
                    Select lt.Id).DefaultIfEmpty(If(_allServersLeaveTypes.Any(Function(l) l.Name = _leaveType), -1, 0)).First()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Starts a summary request and returns at once. The table is emptied and the spinner shown;
    ''' the result arrives later as a SUMMARYREPORT message, which
    ''' ProcessLeaveSummaryReportFromServer draws before hiding the spinner. The status sent is
    ''' always Approved, whatever AdvancedSearch stored. The ?. calls skip the page when there is no
    ''' document.
    ''' </summary>
    Public Sub LoadLeaveSummaryReport()
        Try
            _reportType = "SR"
            _leaveStatus = LeaveStatus.Approved
            webLeave.Document?.InvokeScript("loadreporttable", New String() {""})
            webLeave.Document?.InvokeScript("togglewaitload", New String() {"1"})
            Dim leaveType As String = Me.GetLeaveType()
            LeaveActions.GetLeaveSummaryReport("SUMMARYREPORT", _startDate, _endDate, leaveType, _leaveDuration, _leaveStatus, _followerList)
            ' DoEvents lets pending window messages run before the method returns.
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the summary table. The photo cache is reset, the received rows are kept for export,
    ''' and GetSummaryHtmlRow builds one table row per entry. An empty or missing list clears the
    ''' table instead, and the spinner is hidden at the end.
    ''' </summary>
    Public Sub ProcessLeaveSummaryReportFromServer(msg As Packet.protocol.client.Message)
        Try
            'clear cache
            ClearReportRowCache()

            Dim summaryDetails = ToClassObject(Of LeaveSummaryDetails)(msg.Body)

            ' Assigned before the empty check, so an empty result replaces earlier export rows,
            ' and a missing list sets the field to Nothing, which makes ExportReport report no
            ' data.
            _exportSummaryReportList = summaryDetails.LeaveReports
            If summaryDetails.LeaveReports IsNot Nothing AndAlso summaryDetails.LeaveReports.Count > 0 Then
                'html for report

                Dim sb = New StringBuilder()
                With sb
                    .Append("<table class='event-table leave-summary' cellspacing='0' cellpadding='10'>")
                    .Append("<thead>")
                    .Append("<tr>")
                    .AppendFormat("<td>{0}</td>", ChangeLanguageForText("Name"))
                    .AppendFormat("<td>{0}</td>", ChangeLanguageForText("Type"))
                    .AppendFormat("<td class='align-right'>{0}</td>", ChangeLanguageForText("Days"))
                    .AppendFormat("<td class='align-right'>{0}</td>", ChangeLanguageForText("Time Off"))
                    .Append("</tr>")
                    .Append("</thead>")
                    .Append("<tbody>")
                    For Each summaryReport In summaryDetails.LeaveReports
                        .Append(Me.GetSummaryHtmlRow(summaryReport))
                    Next
                    .Append("</tbody>")
                    .Append("</table>")
                End With

                webLeave.Document.InvokeScript("loadreporttable", New String() {sb.ToString})
            Else
                webLeave.Document.InvokeScript("loadreporttable", New String() {""})
            End If

            webLeave.Document.InvokeScript("togglewaitload", New String() {"0"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping the whole dictionary lets GetReportNameHtml create a new one lazily, so photos are
    ''' resolved afresh for each report.
    ''' </summary>
    Private Sub ClearReportRowCache()
        _reportPhotoCache = Nothing
    End Sub

    ''' <summary>
    ''' Returns an avatar plus the encoded name and caches the photo source per name; a name on 20
    ''' rows costs one lookup. Names with no matching user still get a photo path found by name. An
    ''' empty name gives an empty cell, and an exception falls back to the encoded name alone.
    ''' </summary>
    Private Function GetReportNameHtml(name As String) As String
        Try
            If String.IsNullOrEmpty(name) Then Return String.Empty

            If _reportPhotoCache Is Nothing Then
                _reportPhotoCache = New Dictionary(Of String, String)
            End If

            Dim photoPath As String = Nothing
            If Not _reportPhotoCache.TryGetValue(name, photoPath) Then
                Dim user = UserServices.GetUserByName(name)
                If user Is Nothing Then
                    photoPath = UserServices.GetUserPhotoPath(Nothing, name)
                Else
                    photoPath = UserServices.GetUserPhotoPath(user, "")
                End If
                _reportPhotoCache.Add(name, photoPath)
            End If
            Return String.Format("<img class='rep-ava' src='{0}' />{1}", HttpHtmlEncode(photoPath), HttpHtmlEncode(name))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return HttpHtmlEncode(name)
    End Function

    ''' <summary>
    ''' Renders a type chip colored from the first type with that name on any server; with no match
    ''' or no color the chip shows the name only. Matching by name is what lets report rows, whose
    ''' Type is a name, find a color.
    ''' </summary>
    Private Function GetReportTypeHtml(typeName As String) As String
        Try
            If String.IsNullOrEmpty(typeName) Then Return String.Empty

            'find color from all servers
            Dim leaveType As BELREDOR.Plugin.LeaveTypeArgs = Nothing
            If _allServersLeaveTypes IsNot Nothing Then
                leaveType = _allServersLeaveTypes.Where(Function(lt) lt.Name = typeName).FirstOrDefault
            End If
            If leaveType Is Nothing OrElse String.IsNullOrEmpty(leaveType.Color) Then
                Return String.Format("<span class='lreq-chip rep-chip'>{0}</span>", HttpHtmlEncode(typeName))
            End If
            Return String.Format("<span class='lreq-chip rep-chip'><i style='background-color:{0}'></i>{1}</span>", HttpHtmlEncode(leaveType.Color), HttpHtmlEncode(typeName))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return HttpHtmlEncode(typeName)
    End Function

    ''' <summary>
    ''' Empty values become an em-dash placeholder; other values are encoded.
    ''' </summary>
    Private Function GetReportValueHtml(value As String) As String
        If String.IsNullOrEmpty(value) Then Return "<span class='rep-dash'>&#8212;</span>"
        Return HttpHtmlEncode(value)
    End Function

    ''' <summary>
    ''' Builds one summary row from a server entry. The name cell is bold only when a name is
    ''' present, and the days and time-off cells fall back to the dash.
    ''' </summary>
    Private Function GetSummaryHtmlRow(summaryReport As ExportSummaryReport) As String
        Try
            Dim sb As New StringBuilder
            With sb
                .Append("<tr>")
                .AppendFormat("<td class='{1}'>{0}</td>", Me.GetReportNameHtml(summaryReport.Name), IIf(Not String.IsNullOrEmpty(summaryReport.Name), "caption-bold", ""))
                .AppendFormat("<td>{0}</td>", Me.GetReportTypeHtml(summaryReport.Type))
                .AppendFormat("<td class='align-right'>{0}</td>", Me.GetReportValueHtml(summaryReport.Days))
                .AppendFormat("<td class='align-right'>{0}</td>", Me.GetReportValueHtml(summaryReport.TimeOff))
                .Append("</tr>")
            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a row from raw totals and records it for export, so _exportSummaryReportList must
    ''' exist. Days keep one decimal with ".0" removed: 2.5 stays "2.5" and 3 becomes "3". Time off
    ''' shows whole hours and two-digit minutes: 26 hours 5 minutes gives "26:05", and zero time
    ''' gives an empty cell.
    ''' </summary>
    Private Function GetSummaryHtmlRow(displayName As String, leaveTypeName As String, sumDays As Decimal, sumPermission As TimeSpan) As String
        Try
            Dim permission As String = String.Empty
            Dim days As String = sumDays.ToString("0.0").Replace(".0", "")
            If sumPermission.TotalHours > 0 OrElse sumPermission.Minutes > 0 Then
                permission = String.Format("{0}:{1}", Math.Floor(sumPermission.TotalHours), sumPermission.ToString("mm"))
            End If

            Dim sb As New StringBuilder
            With sb
                .Append("<tr>")
                .AppendFormat("<td class='{1}'>{0}</td>", HttpHtmlEncode(displayName), IIf(Not String.IsNullOrEmpty(displayName), "caption-bold", ""))
                .AppendFormat("<td>{0}</td>", HttpHtmlEncode(leaveTypeName))
                .AppendFormat("<td class='align-right'>{0}</td>", days)
                .AppendFormat("<td class='align-right'>{0}</td>", permission)
                .Append("</tr>")
            End With

            _exportSummaryReportList.Add(New ExportSummaryReport With {.Name = displayName, .Type = leaveTypeName, .Days = days, .TimeOff = permission})

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Works the same as the summary request but sets DR and sends DETAILREPORT; the reply goes to
    ''' ProcessLeaveDetailsReportFromServer. The type sent is the local Id from GetLeaveType.
    ''' </summary>
    Public Sub LoadLeaveDetailsReport()
        Try
            Application.DoEvents()
            _reportType = "DR"
            _leaveStatus = LeaveStatus.Approved
            webLeave.Document?.InvokeScript("loadreporttable", New String() {""})
            webLeave.Document?.InvokeScript("togglewaitload", New String() {"1"})
            Dim leaveTypes = Me.GetLeaveType()
            LeaveActions.GetLeaveSummaryReport("DETAILREPORT", _startDate, _endDate, leaveTypes, _leaveDuration, _leaveStatus, _followerList)
            Application.DoEvents()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the detail table the same way as the summary, with one row per leave. Each row's id is
    ''' le_ plus the leave ID, and clicking the row opens that leave through OpenLeave. Name, type,
    ''' days and time off use the shared report helpers; the other text cells are only encoded.
    ''' </summary>
    Public Sub ProcessLeaveDetailsReportFromServer(msg As Packet.protocol.client.Message)
        Try
            'clear cache
            ClearReportRowCache()

            Dim detailsDetails = ToClassObject(Of LeaveSummaryDetails)(msg.Body)
            ' Kept even when empty or Nothing, and it replaces the previous export rows.
            _exportDetailReportList = detailsDetails.LeaveDetailReports
            Application.DoEvents()

            If detailsDetails.LeaveDetailReports IsNot Nothing AndAlso detailsDetails.LeaveDetailReports.Count > 0 Then
                'html for report
                Dim sb = New StringBuilder()
                With sb
                    .Append("<table class='event-table' cellspacing='0' cellpadding='10'>")
                    .Append("<thead>")
                    .Append("<tr>")
                    .AppendFormat("<td>{0}</td>", ChangeLanguageForText("Name"))
                    .AppendFormat("<td>{0}</td>", ChangeLanguageForText("Type"))
                    .AppendFormat("<td>{0}</td>", ChangeLanguageForText("Date"))
                    .AppendFormat("<td class='nowrap'>{0}</td>", ChangeLanguageForText("Submitted On"))
                    .AppendFormat("<td class='align-right'>{0}</td>", ChangeLanguageForText("Days"))
                    .AppendFormat("<td class='align-right nowrap'>{0}</td>", ChangeLanguageForText("Time Off"))
                    .AppendFormat("<td>{0}</td>", ChangeLanguageForText("Reason"))
                    .AppendFormat("<td class='nowrap'>{0}</td>", ChangeLanguageForText("Approved By"))
                    .Append("</tr>")
                    .Append("</thead>")
                    .Append("<tbody>")
                    For Each detailReport In detailsDetails.LeaveDetailReports
                        .AppendFormat("<tr id='le_{0}' onclick=""window.external.OpenLeave({0},0,'')"">", detailReport.ID)
                        .AppendFormat("<td class='caption-bold'>{0}</td>", GetReportNameHtml(detailReport.Name))
                        .AppendFormat("<td>{0}</td>", GetReportTypeHtml(detailReport.Type))
                        .AppendFormat("<td>{0}</td>", HttpHtmlEncode(detailReport.Date))
                        .AppendFormat("<td>{0}</td>", HttpHtmlEncode(detailReport.SubmittedOn))
                        .AppendFormat("<td class='align-right'>{0}</td>", GetReportValueHtml(detailReport.Days))
                        .AppendFormat("<td class='align-right'>{0}</td>", GetReportValueHtml(detailReport.TimeOff))
                        .AppendFormat("<td>{0}</td>", HttpHtmlEncode(detailReport.Reason))
                        .AppendFormat("<td>{0}</td>", HttpHtmlEncode(detailReport.ApprovedBy))
                        .Append("</tr>")
                    Next
                    .Append("</tbody>")
                    .Append("</table>")
                End With

                'load table here
                webLeave.Document.InvokeScript("loadreporttable", New String() {sb.ToString})
            Else
                webLeave.Document.InvokeScript("loadreporttable", New String() {""})
            End If

            webLeave.Document.InvokeScript("togglewaitload", New String() {"0"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the ByRef texts for one event; any value it cannot resolve is left as the caller
    ''' passed it. For a time-off (PERMISSION) leave, the figure from GetLeaveOnHtmlForReport moves
    ''' to totPermission and the days text is emptied. The approver name is ModifiedByName for
    ''' remote leaves and the local user behind ModifiedBy otherwise.
    ''' </summary>
    Private Sub ConvertEventDetalis(detailArg As OTProjectTaskArgs, ByRef leaveTypeName As String, ByRef eventOn As String, ByRef totalWorkingDays As String, ByRef totPermission As String, ByRef approverName As String, Optional reportStartDate As Date = #1/1/1900#, Optional reportEndDate As Date = #1/1/1900#)
        Try
            'get leavetype
            Dim leaveType = _allServersLeaveTypes.Where(Function(l) l.Id = detailArg.TaskStatusID AndAlso l.RemoteServerID = detailArg.RemoteServerID).FirstOrDefault

            eventOn = BELREDOR.Plugin.LeaveActions.GetLeaveOnHtmlForReport(APP_TEMP_PATH, detailArg, _leaveSettings.Calendar, totalWorkingDays, reportStartDate, reportEndDate)

            Select Case detailArg.Duration
                Case LeaveDuration.PERMISSION
                    totPermission = totalWorkingDays
                    totalWorkingDays = String.Empty
            End Select

            If leaveType IsNot Nothing Then
                leaveTypeName = leaveType.Name
            End If

            If detailArg.RemoteServerID > 0 Then
                approverName = detailArg.ModifiedByName
            Else
                Dim approver = UserServices.GetUser(detailArg.ModifiedBy)
                If approver IsNot Nothing Then
                    approverName = approver.Name
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a status ID to its label. Any value other than Approved, DENIED or CANCEL_REQUEST,
    ''' including unknown ones, reads Pending.
    ''' </summary>
    Private Function GetLeaveStatusDesc(statusID As Long) As String
        Try
            Select Case statusID
                Case LeaveStatus.Approved
                    Return ChangeLanguageForText("Approved")
                Case LeaveStatus.DENIED
                    Return ChangeLanguageForText("Declined")
                Case LeaveStatus.CANCEL_REQUEST
                    Return ChangeLanguageForText("Cancelled")
                Case Else
                    Return ChangeLanguageForText("Pending")
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Requests each user once, so {7, 7, 9} makes two requests. _approverID travels with each
    ''' request, and AddDeniedUser, the callback, drops replies for an approver no longer open.
    ''' </summary>
    Private Sub RequestDeniedUser(userIDs() As Long)
        Try
            'request
            userIDs = userIDs.Distinct().ToArray()
            For Each userID In userIDs
                PLUGIN_HOST.RequestDeniedUser(userID, New Plugin.PluginArgDelegate(AddressOf AddDeniedUser), _approverID)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one user reply on the UI thread and skips a disposed form, where BeginInvoke would
    ''' fail. It proceeds only when the reply's Id parses to the current _approverID and the user is
    ''' now known locally. The user then fills the approver field if they are the approver. They are
    ''' also added to the applicants and notify lists wherever the stored lists name them by ID;
    ''' department entries are ignored.
    ''' </summary>
    Private Sub AddDeniedUser(m As Packet.protocol.client.Message)
        Try
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim approverID As Long
                                                 Long.TryParse(m.Id, approverID)
                                                 If _approverID <> approverID Then Exit Sub
                                                 'user id
                                                 Dim userID As Long = CLng(m.From.User)
                                                 Dim user = UserServices.GetUser(userID)
                                                 If user Is Nothing Then Exit Sub
                                                 'get approver
                                                 Dim approver = _leaveSettings.Approvers.Where(Function(a) a.ApproverID = approverID).FirstOrDefault

                                                 If approver IsNot Nothing Then 'add to list
                                                     'approver
                                                     If approver.UserID = userID Then
                                                         webLeave.Document.InvokeScript("clearapprover")
                                                         webLeave.Document.InvokeScript("addapprovertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, "")})
                                                     End If

                                                     'users
                                                     Dim followers As New List(Of Long)
                                                     Dim departments As New List(Of String)
                                                     Me.ConvertApprovingUsers(approver.Users, departments, followers)
                                                     If followers IsNot Nothing AndAlso followers.Count > 0 AndAlso followers.Where(Function(u) u > 0 AndAlso u = userID).Count > 0 Then
                                                         'add it here
                                                         webLeave.Document.InvokeScript("addfollowertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, ""), String.Empty, String.Empty})
                                                     End If

                                                     'notify
                                                     departments = New List(Of String)
                                                     followers = New List(Of Long)
                                                     Me.ConvertApprovingUsers(approver.NotifyUsers, departments, followers)
                                                     If followers IsNot Nothing AndAlso followers.Count > 0 AndAlso followers.Where(Function(u) u > 0 AndAlso u = userID).Count > 0 Then
                                                         'add it here
                                                         webLeave.Document.InvokeScript("addfollowertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, ""), String.Empty, "-notifyuser"})
                                                     End If
                                                 End If
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores all filters and reruns the current report kind: detail when _reportType is DR,
    ''' summary otherwise. Both loaders replace the stored status with Approved.
    ''' </summary>
    Public Sub AdvancedSearch(sDate As Date, eDate As Date, leType As String, duration As Long, leStatus As Int16, followers As List(Of Long))
        Try
            _startDate = sDate
            _endDate = eDate
            _leaveType = leType
            _leaveDuration = duration
            _leaveStatus = leStatus
            _followerList = followers

            If _reportType = "DR" Then
                LoadLeaveDetailsReport()
            Else
                LoadLeaveSummaryReport()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches to the detail report filtered to one user but sends no request, and a later
    ''' AdvancedSearch replaces _followerList with its own argument. A non-numeric uID throws after
    ''' _reportType is set and leaves the list empty.
    ''' </summary>
    Public Sub ShowDetailReportByUser(uID As String)
        Try
            _reportType = "DR"
            _followerList = New List(Of Long)
            _followerList.Add(CLng(uID))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the rows of the current report kind. The file name ends in _start_end with each date
    ''' as ddMMMyyyy in the invariant culture, so month abbreviations do not follow the user's
    ''' language. Only a list that is Nothing counts as no data; an empty list still opens the save
    ''' dialog.
    ''' </summary>
    Public Sub ExportReport()
        Try
            Dim additionTitle As String = String.Format("_{0}_{1}", Me._startDate.ToString("ddMMMyyyy", Globalization.CultureInfo.InvariantCulture), Me._endDate.ToString("ddMMMyyyy", Globalization.CultureInfo.InvariantCulture))
            If Me._reportType = "DR" Then
                If _exportDetailReportList Is Nothing Then
                    MessageBox.Show(ChangeLanguageForText("There is no data to export"))
                    Exit Sub
                End If
                SaveReportFile(String.Format("DetailReport{0}.csv", additionTitle), _exportDetailReportList.ToArray())
            Else
                If _exportSummaryReportList Is Nothing Then
                    MessageBox.Show(ChangeLanguageForText("There is no data to export"))
                    Exit Sub
                End If
                SaveReportFile(String.Format("SummaryReport{0}.csv", additionTitle), _exportSummaryReportList.ToArray())
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a .csv path and, on OK, writes the CSV built from the rows as UTF-8, overwriting
    ''' any existing file. It returns True after writing and False when cancelled; on an exception
    ''' it logs and returns the Boolean default, False.
    ''' </summary>
    Private Function SaveReportFile(fileName As String, reports() As Object) As Boolean
        Try
            Using saveFileDialog As New SaveFileDialog()
                saveFileDialog.AddExtension = True
                saveFileDialog.CheckPathExists = True
                saveFileDialog.ValidateNames = True
                saveFileDialog.ShowHelp = True
                saveFileDialog.DefaultExt = "csv"
                saveFileDialog.FileName = fileName
                saveFileDialog.Filter = "CSV files(*.csv)|*.csv"
                If saveFileDialog.ShowDialog() = DialogResult.OK Then
                    'save here
                    Dim csv As New CSVImportExport
                    Using sw As New System.IO.StreamWriter(saveFileDialog.FileName, False, System.Text.Encoding.UTF8)
                        sw.Write(csv.CsvFromDatatable(reports))
                    End Using
                    Return True
                End If
            End Using
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Closing raises FormClosed, which detaches the event handlers.
    ''' </summary>
    Public Sub CloseMe()
        Try
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current body markup of the page to the console.
    ''' </summary>
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webLeave.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
