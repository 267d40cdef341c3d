' Admin form for leave management that shows pending leaves to approve, approvers, leave types, a
' calendar view and leave reports, all drawn as HTML in an embedded WebBrowser. On Load it writes
' the page shell, injects the base CSS, the page script and the theme CSS, and subscribes to
' shared events. It then requests the leave settings and calls the page's documentinit function.
' Server replies arrive as messages on other threads and are marshalled to the UI thread with
' BeginInvoke. OnMessageReceived routes each one by its leavemode: settings fill _leaveSettings
' and the merged leave-type lists, then every view is populated. Page script calls back through
' ObjectForScripting (window.external) into the public methods, and report filters are kept in
' fields between a request and the server's reply that fills the table.
Imports mshtml
Imports BELREDOR.Common.Commands
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.Template
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.Plugin.TaskActions
Imports BELREDOR.User
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class LeaveManagement

    ''' <summary>
    ''' Script helper bound to this form; BrowserControlDocumentWrite installs it as
    ''' ObjectForScripting, so the window.external calls in the generated markup (CloseMe,
    ''' ExportReport, OpenLeave and others) are resolved through it.
    ''' </summary>
    Private _leaveScript As New LeaveScriptHelper(Me)
    ''' <summary>
    ''' Built by ProcessLeaveSettings from the SETTINGS message body or, when that body is empty,
    ''' from the cached calendar_settings value. Later messages replace its LeaveTypes and Calendar
    ''' and edit its Approvers list in place. Most loaders below read it directly, so they only
    ''' produce output after a settings message has arrived.
    ''' </summary>
    Private _leaveSettings As LeaveSettings
    ''' <summary>
    ''' Local leave types plus every remote server's types, each copy tagged with its
    ''' RemoteServerID. Lookups match on both Id and RemoteServerID, because the same Id can belong
    ''' to different types on different servers.
    ''' </summary>
    Private _allServersLeaveTypes As List(Of LeaveTypeArgs)
    ''' <summary>
    ''' Local leave types plus only those remote types whose name is not already present; it feeds
    ''' the report type select box.
    ''' </summary>
    Private _mergeLeaveTypes As List(Of LeaveTypeArgs)
    ''' <summary>
    ''' Approver being edited in the approver details view; 0 means a new approver. It is also sent
    ''' with each denied-user request, and AddDeniedUser compares it with the reply's Id so that a
    ''' late reply for a previously edited approver is dropped.
    ''' </summary>
    Private _approverID As Long
    ''' <summary>
    ''' "DR" selects the detail report; any other value, including Nothing before the first report,
    ''' selects the summary report in AdvancedSearch and ExportReport.
    ''' </summary>
    Private _reportType As String
    Private _startDate As Date
    Private _endDate As Date
    Private _leaveType As String
    Private _leaveDuration As Long
    ''' <summary>
    ''' Both report loaders overwrite this with LEAVE_APPROVE right before they send a request, so
    ''' every report request carries that status.
    ''' </summary>
    Private _leaveStatus As Int16 = -1
    ''' <summary>
    ''' User IDs used to filter reports; AdvancedSearch replaces it with the page's selection and
    ''' ShowDetailReportByUser replaces it with a single ID.
    ''' </summary>
    Private _followerList As New List(Of Long)

    ''' <summary>
    ''' Rows of the last summary report received from the server. ExportReport writes them to CSV;
    ''' the field stays Nothing until the first reply.
    ''' </summary>
    Private _exportSummaryReportList As List(Of ExportSummaryReport)
    ''' <summary>
    ''' Rows of the last detail report received from the server. ExportReport uses them when
    ''' _reportType is "DR".
    ''' </summary>
    Private _exportDetailReportList As List(Of ExportDetailReport)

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
    ''' Background colors are applied as soon as the controls exist. The page content itself is only
    ''' built later, in the Load handler.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SetBackgroundColor()
    End Sub

    Public ReadOnly Property LeaveSettings As LeaveSettings
        Get
            Return _leaveSettings
        End Get
    End Property

    Private Sub LeaveManagement_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ' The order matters. The document must exist before style sheets and script can be
        ' injected. Handlers are attached before the settings request, so that MessageReceived is
        ' already subscribed when the reply comes. documentinit and hidemoremenu are functions of
        ' the injected script, so they can only run after AssignStyleSheet.
        Try
            BrowserControlDocumentWrite()
            AssignStyleSheet()
            AddHandlers()
            LeaveActions.RequestLeaveSettings()
            Init()
            HideMoreMenu()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page only once, when the browser has no document yet. Assigning DocumentText
    ''' loads asynchronously, while Document.Write puts the same markup into the current document at
    ''' once. As a result, the script and element lookups that follow in the Load handler can find
    ''' the page.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try

            If webLeave.Document Is Nothing Then
                ' GetHtml returns only the body content; it is wrapped in html and body tags here.
                ' If GetHtml fails it returns Nothing, and the body is then written empty.
                Dim html As String = String.Format("<html><body>{0}</body></html>", GetHtml())
                webLeave.DocumentText = html
                webLeave.Document.Write(html)
            End If

            ' Set only once, so repeated calls keep the same helper instance bound to
            ' window.external.
            If webLeave.ObjectForScripting Is Nothing Then
                webLeave.ObjectForScripting = _leaveScript
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a new style sheet after all existing ones (the index is the current count), so its
    ''' rules come after the base sheet that AssignStyleSheet placed at index 0. It is called on
    ''' load and again on each theme change, and each call adds a sheet. Only the dark theme fills
    ''' it; in the light theme the added sheet has no rules.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As System.Windows.Forms.WebBrowser)
        Try
            If wBrowser.IsDisposed Then Return
            If wBrowser.Document Is Nothing Then Return

            ' Body classes are refreshed first, so the theme, child and manager classes match the
            ' state that the new CSS is written for.
            SetBodyClassName()

            Dim domDoc2 As IHTMLDocument2 = DirectCast(wBrowser.Document.DomDocument, IHTMLDocument2)
            ' Stored as Object, so the cssText assignment below is bound late, at run time.
            Dim styleSheet2 As Object = DirectCast(domDoc2.createStyleSheet("", domDoc2.styleSheets.length), IHTMLStyleSheet2)

            If IS_DARK_THEME Then
                styleSheet2.cssText = HtmlHelper.GetLeaveDarkThemeCss() + vbNewLine + HtmlHelper.GetRomeDarkThemeCss()
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the body class list passed to the page's setbodyclassname. A dark-themed form hosted
    ''' inside another container, with a manager user, gives "dark-theme child manager". A
    ''' light-themed top-level form for a non-manager gives an empty string. A light child form
    ''' gives " child"; the leading space does no harm in a class attribute.
    ''' </summary>
    Private Sub SetBodyClassName()
        Try
            Dim bodyClasses As String = String.Empty

            If IS_DARK_THEME Then
                bodyClasses = "dark-theme"
            End If

            ' A form that is not TopLevel is hosted inside another control, and the page styles it
            ' through the child class.
            If Not Me.TopLevel Then
                bodyClasses += " child"
            End If

            If PLUGIN_HOST.IsAmManagerForAll Then
                bodyClasses += " manager"
            End If

            Me.webLeave.Document.InvokeScript("setbodyclassname", New String() {bodyClasses})

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the base CSS at index 0 so it comes before any theme sheet. It then adds a script
    ''' element whose text is HtmlHelper.GetJS to the head; that script defines the functions that
    ''' every InvokeScript call in this class relies on. Last, it layers the theme sheet on top. It
    ''' must run after the document is written and before any InvokeScript.
    ''' </summary>
    Private Sub AssignStyleSheet()
        Try
            Dim domDoc2 As IHTMLDocument2 = DirectCast(Me.webLeave.Document.DomDocument, IHTMLDocument2)
            Dim styleSheet2 As Object = DirectCast(domDoc2.createStyleSheet("", 0), IHTMLStyleSheet2)
            styleSheet2.cssText = HtmlHelper.GetStyles

            ' The shell markup has no head tag, but the HTML parser creates one, so index 0
            ' exists.
            Dim head As HtmlElement = Me.webLeave.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = Me.webLeave.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = scriptEl.DomElement
            element.text = HtmlHelper.GetJS
            head.AppendChild(scriptEl)

            AppendStyleSheet(webLeave)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the page script's own set-up once the script has been injected.
    ''' </summary>
    Private Sub Init()
        Try
            Me.webLeave.Document.InvokeScript("documentinit")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The events unsubscribed here are shared, not per form. Without this step they would keep
    ''' referencing the closed form and calling into its disposed browser.
    ''' </summary>
    Private Sub LeaveManagement_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the leaves pending for the current user from the local database and renders one
    ''' approval card per leave. A card whose creator cannot be resolved contributes an empty
    ''' string. With no pending leaves, checkleavesavailable lets the page show its not-found
    ''' message. rearrangeheight always runs afterwards, because the content height has changed.
    ''' </summary>
    Private Sub LoadLeaves()
        Try
            Dim otask As New OTProjectTask()
            Dim leaveList As List(Of OTProjectTaskArgs) = otask.GetLeavePendingList(OTDB, BELREDOR.User.UserServices.GetCurrentUserID(), UserServices.GetCurrentUserDisplayName())

            Dim leaveHtml As New StringBuilder

            ' If every card came back empty, appendleavepending is still called, with an empty
            ' string.
            If leaveList IsNot Nothing AndAlso leaveList.Count > 0 Then

                Dim leaveArg As OTProjectTaskArgs
                For Each leaveArg In leaveList
                    leaveHtml.Append(GetLeaveApproveHtml(leaveArg))
                Next

                Me.webLeave.Document.InvokeScript("appendleavepending", New String() {leaveHtml.ToString})
            Else
                Me.webLeave.Document.InvokeScript("checkleavesavailable")
            End If

            Me.webLeave.Document.InvokeScript("rearrangeheight")

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the theme flag and the active and inactive colors to SetBGColor; it is called from
    ''' the constructor and again on every theme change.
    ''' </summary>
    Private Sub SetBackgroundColor()
        Try
            SetBGColor(IS_DARK_THEME, ACTIVE_BG_COLOR, INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub



    ''' <summary>
    ''' SizeChanged can fire before the browser is created or has a document, for example during
    ''' InitializeComponent, which is why it is guarded. After that, both the content and the report
    ''' table are re-measured.
    ''' </summary>
    Private Sub webLeave_SizeChanged(sender As System.Object, e As System.EventArgs) Handles webLeave.SizeChanged
        Try
            If Not webLeave.Created OrElse webLeave.Document Is Nothing OrElse webLeave.IsDisposed Then Return
            webLeave.Document.InvokeScript("rearrangeheight")
            webLeave.Document.InvokeScript("setreporttableheight")

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For users who are not managers for all, the page hides its more-menu; managers keep it and
    ''' also get the "manager" body class.
    ''' </summary>
    Private Sub HideMoreMenu()
        Try
            If Not PLUGIN_HOST.IsAmManagerForAll Then
                webLeave.Document.InvokeScript("hidemoremenu")
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "HTML"

    ''' <summary>
    ''' Builds the markup for all views as one string: the more-menu, the tab strip, and the
    ''' approve, approvers, calendar, leave types and report views. Each image is embedded as a
    ''' source path produced by HtmlHelper, and each visible label passes through
    ''' ChangeLanguageForText.
    ''' </summary>
    Private Function GetHtml() As String
        Try
            ' The loading spinner comes from PLUGIN_HOST, which picks between two image resources;
            ' the same path is reused by every load image in the markup.
            Dim loadImgPath As String = PLUGIN_HOST.GetEmbedImageToSourcePath("load_40", "load_40_2", "load_40.gif", "load_40_2.gif")
            Dim moreMenu16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_16, "more_menu_16.png")
            Dim moreMenuB16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_b_16, "more_menu_b_16.png")
            Dim zoomIn As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_in, "zoom_in.png")
            Dim zoomInB As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_in_b, "zoom_in_b.png")
            Dim zoomOut As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_out, "zoom_out.png")
            Dim zoomOutB As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.zoom_out_b, "zoom_out_b.png")
            Dim exportCsv As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.export_csv, "export_csv.png")
            Dim exportCsvB As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.export_csv_b, "export_csv_b.png")
            Dim arrowBack As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back3.png")
            Dim arrowBackB As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3_blue, "arrow_back3_blue.png")
            Dim arrow2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow2, "arrow2.png")
            Dim sortUp16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_up_16, "sort_up_16.png")
            Dim sortDown16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_down_16, "sort_down_16.png")
            Dim sortUpB16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_up_blue_16, "sort_up_blue_16.png")
            Dim sortDownB16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.sort_down_blue_16, "sort_down_blue_16.png")

            ' An XElement holding an XCData node is used as a container for raw markup; reading
            ' html.Value returns the CDATA text exactly as written, with no entity escaping.
            Dim html As New XElement("html")

            ' The view ids (leave_approve, leave_approvers, leave_calendar, leave_types,
            ' leave_report) are the names passed to selectmenu, and each tab is li_ plus that
            ' name. The calendar has a hidden menu item and no tab. Inputs such as asearch,
            ' fsearch, fsearch-notifyuser and fsearch-report pair with the suffixes ("",
            ' "-notifyuser", "-report") that the follower script functions and AddUsersToList use.
            ' Report date choices pass ADBType names to changedate. Renaming any id requires the
            ' page script to change with it.
            html.Add(New XCData(vbLf + "<div id='more-menu' class=""more-menu"" style='display:none;'>
  <img class=""more-img"" src=""" + moreMenu16 + """ onclick='javascript: showackusers(""leavemenu"", 17);' onmouseover=""changemoremenu(this)"" onmouseout=""changemoremenu(this)"" />
  <div class=""popover-container right"">
    <div class=""popover"" id=""au_leavemenu"" style=""display: none;"">
      <div class=""popover-content"">
        <ul class=""popover-list"">
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_approve');"">" + ChangeLanguageForText("Leaves to approve") + "</a></li>
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_approvers');"">" + ChangeLanguageForText("Approvers") + "</a></li>
          <li class=""popover-item"" style='display:none;'><a href=""javascript:selectmenu('leave_calendar');"">" + ChangeLanguageForText("Calendar") + "</a></li>
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_types');"">" + ChangeLanguageForText("Leave Types") + "</a></li>
          <li class=""popover-item""><a href=""javascript:selectmenu('leave_report');"">" + ChangeLanguageForText("Report") + "</a></li>
        </ul>
      </div>
    </div>
  </div>
</div>
<div class=""content-container"">
  <div class=""back-form""><img src=""" + arrowBack + """ onmouseover=""changebackarrow(this);"" onmouseout=""changebackarrow(this);"" onclick=""window.external.CloseMe();"" title=""" + ChangeLanguageForText("Back to Calendar") + """ /></div>
  <div id='tab-container' class=""tab-container"">
    <ul id=""ul-tab"">
      <li id=""li_leave_approve"" class=""active"" onclick=""selectmenu('leave_approve');"">" + ChangeLanguageForText("Leaves to approve") + "</li>
      <li id=""li_leave_approvers"" onclick=""selectmenu('leave_approvers');"">" + ChangeLanguageForText("Approvers") + "</li>
      <li id=""li_leave_types"" onclick=""selectmenu('leave_types');"">" + ChangeLanguageForText("Leave Types") + "</li>
      <li id=""li_leave_report"" onclick=""selectmenu('leave_report');"">" + ChangeLanguageForText("Report") + "</li>
    </ul>
  </div>
  <div id=""leave_approve"" class=""detail-view active"">
    <div class=""content-header"">" + ChangeLanguageForText("Leaves to approve") + "<span class=""add-leave edit-row"" id=""add_leave"" onclick=""window.external.OpenLeave(0,0,1);"">" + ChangeLanguageForText("Add Leave") + "</span></div>
    <div id='pending-leaves' class=""container-fluid"">
      <div id=""not-found"">" + ChangeLanguageForText("There is no leave to display") + "!</div>
    </div>
  </div>
  <div id=""leave_approvers"" class=""detail-view"">
    <div id=""approver-list"">
      <div class=""content-header"">" + ChangeLanguageForText("Approvers") + "</div>
      <div class=""no-approval"">
        <input type=""checkbox"" id=""chknoapproval"" onchange=""noapprovalchange(this)"" />
        <label for=""chknoapproval"">" + ChangeLanguageForText("Self Declaration. No need for Approval") + "</label>
      </div>
      <div id=""cover-approver"" class=""cover-approver""></div>
      <span id=""approver-add"" class=""approver-add edit-row"" onclick=""showapproverdetails(0);"">" + ChangeLanguageForText("Add") + "</span>
      <table id=""approvers-table"" class=""event-table"" cellspacing=""0"" cellpadding=""10"">
        <thead>
          <tr>
            <td width=""300"">" + ChangeLanguageForText("Approver") + "</td>
            <td>" + ChangeLanguageForText("Applicants") + "</td>
            <td width=""20""></td>
          </tr>
        </thead>
        <tbody>
        </tbody>
      </table>
    </div>
    <div id=""approver-details"" style=""display:none;"">
      <div id='approver-details-header' class=""content-header"" header1='" + ChangeLanguageForText("Add Approver") + "' header2='" + ChangeLanguageForText("Edit Approver") + "'></div>
      <div class=""input-row b-border"">
        <label class=""caption"">" + ChangeLanguageForText("Approver") + "</label>
        <ul class=""search-user approver"" id=""ui-approver"" style=""display: block;"" onclick=""document.getElementById('asearch').focus();"">
          <li class=""noborder b-border"" style=""display: inline-block;"">
            <input tabindex=""5"" class=""form-control text-input search-input"" id=""asearch"" onkeydown=""javascript: selectapprover(this, event);"" onkeyup=""javascript: searchapprover(this, event);"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">
            <input disabled='disabled' class='form-control text-input search-suggestion' id='asuggestion' type='text'>
            <div id='approver-search-list' class='follower-search-list'></div>
          </li>
        </ul>
      </div>
      <div class=""input-row b-border"">
        <label class=""caption"">" + ChangeLanguageForText("Applicants") + "</label><br />
        <ul class=""search-user followers"" id=""ui-users"" style=""display: block;"" onclick=""document.getElementById('fsearch').focus();"">
          <li class=""noborder b-border"" style=""display: inline-block;"">
            <input tabindex=""5"" class=""form-control text-input search-input"" id=""fsearch"" onkeydown=""javascript: selectfollower(this, event, '');"" onkeyup=""javascript: searchfollowers(this, event, '');"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">
            <input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion' type='text'>
            <div id='follower-search-list' class='follower-search-list'></div>
          </li>
        </ul>
      </div>
      <div class=""input-row b-border"">
        <label class=""caption"">" + ChangeLanguageForText("Notify Users") + "</label><br />
        <ul class=""search-user followers"" id=""ui-users-notifyuser"" style=""display: block;"" onclick=""document.getElementById('fsearch-notifyuser').focus();"">
          <li class=""noborder b-border"" style=""display: inline-block;"">
            <input tabindex=""5"" class=""form-control text-input search-input"" id=""fsearch-notifyuser"" onkeydown=""javascript: selectfollower(this, event, '-notifyuser');"" onkeyup=""javascript: searchfollowers(this, event, '-notifyuser');"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">
            <input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion-notifyuser' type='text'>
            <div id='follower-search-list-notifyuser' class='follower-search-list'></div>
          </li>
        </ul>
      </div>
      <div class=""buttons p-top-10"">
        <input class=""btn btn-xs btn-success pull-right"" id=""saveapprover"" onclick=""javascript: saveapprover(this);"" type=""button"" value=""" + ChangeLanguageForText("Save") + """>
        <input class=""btn btn-xs btn-secondary pull-right"" id=""cancelapprover"" onclick=""javascript: showapproverlist();"" type=""button"" value=""" + ChangeLanguageForText("Cancel") + """>
        <img class=""load"" src=""" + loadImgPath + """>
        <span class='alert' id='status'></span>
      </div>
    </div>
  </div>
  <div id=""leave_calendar"" class=""detail-view"">
    <div id=""calendar-display-view"" class=""calendar-display-view"">
      <div class=""content-header"">" + ChangeLanguageForText("Calendar") + "</div>
      <div class=""input-row"">
        <label class=""caption calendar-caption"">" + ChangeLanguageForText("Office Start Time On") + "</label>
        <label id='office-start-time' class=""caption caption-bold caption-w""></label>
      </div>
      <div class=""input-row"">
        <label class=""caption calendar-caption"">" + ChangeLanguageForText("Non Working Days") + "</label>
        <label id='non-working-days' class=""caption caption-bold caption-w""></label>
      </div>
      <div class=""input-row p-top-20"">
        <label class=""caption caption-bold p-bottom-10"">" + ChangeLanguageForText("Holidays") + "</label><br />
        <table id=""holidays-display-table"" cellspacing=""0"" cellpadding=""10"">
          <tbody>
          </tbody>
        </table>
      </div>
      <div class=""input-row edit-row"" onclick=""javascript: editcalendar(this);"">Edit</div>
    </div>
    <div id=""calendar-detail-view"" class=""calendar-detail-view"" style=""display:none;"">
      <div class=""content-header"">" + ChangeLanguageForText("Edit Calendar") + "</div>
      <div class=""input-row"">
        <label class=""caption"">" + ChangeLanguageForText("Office Start Time On") + "</label>
        <input class=""text-input"" id=""txtcalendartime"" type=""text"">
      </div>
      <div class=""non-working-days-container input-row"">
        <label class=""caption"">" + ChangeLanguageForText("Non Working Days") + "</label>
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
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Sunday"", 1);'>" + ChangeLanguageForText("Sunday") + "</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Monday"", 1);'>" + ChangeLanguageForText("Monday") + "</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Tuesday"", 1);'>" + ChangeLanguageForText("Tuesday") + "</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Wednesday"", 1);'>" + ChangeLanguageForText("Wednesday") + "</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Thursday"", 1);'>" + ChangeLanguageForText("Thursday") + "</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Friday"", 1);'>" + ChangeLanguageForText("Friday") + "</a></li>
                  <li class=""popover-item""><a href='javascript:addnonworkingdayhtml(""Saturday"", 1);'>" + ChangeLanguageForText("Saturday") + "</a></li>
                </ul>
              </div>
            </div>
          </div>
        </div>
    </div>
    <div class=""input-row p-top-20 w-100"">
      <label class=""caption caption-bold p-bottom-10"">" + ChangeLanguageForText("Holidays") + "</label><br />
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
        <input class=""btn btn-xs btn-success pull-right"" id=""savecalendar"" onclick=""javascript: savecalendarsettings(this);"" type=""button"" value=""" + ChangeLanguageForText("Save") + """>
        <input class=""btn btn-xs btn-secondary pull-right"" id=""cancelcalendar"" onclick=""javascript: showdisplaycalendar();"" type=""button"" value=""" + ChangeLanguageForText("Cancel") + """>
        <img class=""load"" src=""" + loadImgPath + """>
      </div>
    </div>
  </div>
  <div id=""leave_types"" class=""detail-view"">
    <div class=""display-type"" id=""display-type"">
      <div class=""content-header"">" + ChangeLanguageForText("Leave Types") + "</div>
      <div class=""dtype-container""></div>
      <div class=""edit-row"" onclick=""javascript: editleavetype(this);""><span>" + ChangeLanguageForText("Edit") + "</span></div>
    </div>
    <div class=""edit-type"" id=""edit-type"" onscroll=""oneditscroll();"" style=""display:none;"">
      <div class=""content-header"">" + ChangeLanguageForText("Edit Leave Types") + "</div>
      <div class=""edit-type-container"">
        <table id=""leave-type-table"" cellspacing=""0"" cellpadding=""5"">
          <tbody>
          </tbody>
        </table>
      </div>
      <div class=""buttons"">
        <input class=""btn btn-xs btn-success pull-right"" id=""saveleavetype"" onclick=""javascript: saveleavetype(this);"" type=""button"" value=""" + ChangeLanguageForText("Save") + """>
        <input class=""btn btn-xs btn-secondary pull-right"" id=""canceleavetype"" style=""display: none;"" onclick=""javascript: canceleavetype(this);"" type=""button"" value=""" + ChangeLanguageForText("Cancel") + """>
        <img class=""load"" src=""" + loadImgPath + """>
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
      <div class=""content-header"">" + ChangeLanguageForText("Report") + "</div>
      <div class=""advanced-search"">
        <div class=""input-row"">
          <div class=""leadvancedate"" onclick='javascript: showackusers(""leadvancedate"", 37);'><span id='spndtcaption'>This Week</span><span class=""select-chev""></span></div>
          <div class=""ledisplayaddate""><span id=""spndisplaydate"">May 10, 2022 - May 10, 2022</span><span class=""dt-up"" onclick='doupdate();' title=""Next""></span><span class=""dt-down"" onclick='dodowndate();' title=""Previous""></span></div>
          <div class=""popover-container"">
            <div class=""popover"" id=""au_leadvancedate"" style=""display: none;"">
              <div class=""popover-content"">
                <ul class=""popover-list"">
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.TODAY.ToString + "');"">" + ChangeLanguageForText("Today") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.YESTERDAY.ToString + "');"">" + ChangeLanguageForText("Yesterday") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.THIS_WEEK.ToString + "');"">" + ChangeLanguageForText("This Week") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.LAST_WEEK.ToString + "');"">" + ChangeLanguageForText("Last Week") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.THIS_MONTH.ToString + "');"">" + ChangeLanguageForText("This Month") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.LAST_MONTH.ToString + "');"">" + ChangeLanguageForText("Last Month") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.THIS_QUARTER.ToString + "');"">" + ChangeLanguageForText("This Quarter") + "</a></li>
                  <li class=""popover-item""><a href=""javascript:changedate('" + ADBType.LAST_QUARTER.ToString + "');"">" + ChangeLanguageForText("Last Quarter") + "</a></li>

                  <li class=""popover-item custom"">" + ChangeLanguageForText("Custom") + " <input tabindex=""1"" class=""form-control text-input start-date"" id=""txtstartdate"" type=""text"" data-rome-id=""0"">
                    <input tabindex=""2"" class=""form-control text-input end-date"" id=""txtenddate"" type=""text"" data-rome-id=""1"">
                    <input class=""btn btn-success pull-right"" id=""btnsearch"" onclick=""javascript: applycustomdate('" + ADBType.CUSTOM.ToString + "');"" type=""button"" value=""" + ChangeLanguageForText("Apply") + """>
                  </li>
                </ul>
              </div>
            </div>
          </div>

          <span class=""ad-caption"">" + ChangeLanguageForText("Type:") + "</span>
          <span class=""select-wrap"" id=""cboleavetype-wrap"" onclick=""toggleSelectCombo(event, 'cboleavetype')"">
            <span class=""select-label"" id=""cboleavetype-label""></span>
            <span class=""select-chev""></span>
            <select tabindex=""3"" class=""hidden-select"" id=""cboleavetype"" onchange=""advancedsearch();""></select>
          </span>
          <div class=""select-drop"" id=""cboleavetype-drop""></div>
          <span class=""ad-caption"">" + ChangeLanguageForText("Duration:") + "</span>
          <span class=""select-wrap"" id=""cboduration-wrap"" onclick=""toggleSelectCombo(event, 'cboduration')"">
            <span class=""select-label"" id=""cboduration-label""></span>
            <span class=""select-chev""></span>
            <select tabindex=""4"" class=""hidden-select"" id=""cboduration"" onchange=""advancedsearch();""></select>
          </span>
          <div class=""select-drop"" id=""cboduration-drop""></div>
          <span style='display:none;' class=""ad-caption"">" + ChangeLanguageForText("Status:") + "</span>
          <select style='display:none;' tabindex=""4"" class=""form-control lstatus"" id=""cboleavestatus"">
            <option value=""-1""></option>
            <option value=""" + LeaveManagementStatus.LEAVE_PENDING.ToString + """>" + ChangeLanguageForText("Pending") + "</option>
            <option value=""" + LeaveManagementStatus.LEAVE_APPROVE.ToString + """>" + ChangeLanguageForText("Approved") + "</option>
            <option value=""" + LeaveManagementStatus.LEAVE_DECLINE.ToString + """>" + ChangeLanguageForText("Declined") + "</option>
            <option value=""" + LeaveManagementStatus.LEAVE_CANCEL.ToString + """>" + ChangeLanguageForText("Cancelled") + "</option>
          </select>
          <div class=""next-row-search"">
            " + ChangeLanguageForText("Users/Departments") + "
            <ul class=""search-user followers lfollowers"" id=""ui-users-report"" onclick=""document.getElementById('fsearch-report').focus();"">
              <li class=""noborder"">
                 <input tabindex=""5"" class=""form-control text-input search-input"" id=""fsearch-report"" onkeydown=""javascript: selectfollower(this, event, '-report');"" onkeyup=""javascript: searchfollowers(this, event, '-report');"" type=""text""><input disabled=""disabled"" class=""form-control text-input search-suggestion"" id=""fsuggestion-report"" type=""text"">
                 <div id='follower-search-list-report' class='follower-search-list'></div>
              </li>
            </ul>
            <input class=""btn btn-xs btn-success pull-right"" id=""btnsearch"" onclick=""javascript: advancedsearch();"" type=""button"" value=""" + ChangeLanguageForText("Search") + """>
          </div>
        </div>
      </div>
      <img id=""wait-load"" class=""wait-load"" src=""" + loadImgPath + """>
      <div class=""report-box"">
        <img id=""export-report"" class=""export-report"" onmouseover=""changereportexport(this)"" onmouseout=""changereportexport(this)"" onclick=""window.external.ExportReport();"" src=""" + exportCsv + """ title=""" + ChangeLanguageForText("Export CSV") + """>
        <img id=""report-zoom"" class=""report-zoom"" onmouseover=""changereportzoomicon(this)"" onmouseout=""changereportzoomicon(this)"" onclick=""showreportzoom(this);"" src=""" + zoomIn + """ title=""" + ChangeLanguageForText("Detail/Summary") + """>
        <div id='leave_report_container'></div>
      </div>
   </div>
</div>
               "))


            ' Returns the CDATA content unescaped, ready to be wrapped in html and body tags by
            ' BrowserControlDocumentWrite.
            Return html.Value
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        ' Reached only after an exception has been logged.
        Return Nothing
    End Function

    ''' <summary>
    ''' Renders one approval card. For a leave from a remote server (RemoteServerID &gt; 0), the
    ''' name travels on the leave and the photo is resolved by that name. For a local leave, the
    ''' creator is looked up by ID, and an unknown user yields an empty string, which the callers
    ''' skip. The leave type is found in _allServersLeaveTypes by TaskStatusID together with
    ''' RemoteServerID. When no type matches, the colored type box is left out.
    ''' </summary>
    Private Function GetLeaveApproveHtml(ByVal leaveArg As OTProjectTaskArgs) As String
        Try
            Dim createdByName As String
            Dim photoSource As String

            If leaveArg.RemoteServerID > 0 Then
                createdByName = leaveArg.CreatedByName
                photoSource = UserServices.GetUserPhotoPath(Nothing, createdByName)
            Else
                Dim user As UserInfo = BELREDOR.User.UserServices.GetUser(leaveArg.CreatedBy)
                If user Is Nothing Then
                    Return String.Empty
                End If

                createdByName = user.Name
                photoSource = UserServices.GetUserPhotoPath(user, "")
            End If

            Dim leaveHtml As New StringBuilder

            Dim leaveTypeArg As LeaveTypeArgs = _allServersLeaveTypes.Where(Function(le) le.Id = leaveArg.TaskStatusID AndAlso le.RemoteServerID = leaveArg.RemoteServerID).FirstOrDefault
            Dim hasReason As Boolean = Not String.IsNullOrEmpty(leaveArg.Description)
            Dim imgThumbsUp16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up, "thumbs_up.png")
            Dim imgThumbsDown16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down, "thumbs_down.png")
            Dim imgThumbsUpB16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_b, "thumbs_up_b.png")
            Dim imgThumbsDownB16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down_b, "thumbs_down_b.png")
            Dim imgPlus18 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_b_18, "plus_b_18.png")

            ' The thumbs images actually placed in the card are chosen here by GetResourceImage
            ' and GetTemplateValue from each pair of resource names.
            imgThumbsUp16 = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("thumbs_up_b", "thumbs_up"), GetTemplateValue("thumbs_up_b.png", "thumbs_up.png"))
            imgThumbsDown16 = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("thumbs_down_b", "thumbs_down"), GetTemplateValue("thumbs_down_b.png", "thumbs_down.png"))

            ' These file names go into the mouseinimg and mouseoutimg attributes;
            ' changeimgonmouseover swaps between them. The "in" images are always the plain ones,
            ' while the "out" images follow GetTemplateValue.
            Dim imgAinName As String = "thumbs_up.png"
            Dim imgAoutName As String = GetTemplateValue("thumbs_up_b.png", "thumbs_up.png")
            Dim imgDinName As String = "thumbs_down.png"
            Dim imgDoutName As String = GetTemplateValue("thumbs_down_b.png", "thumbs_down.png")

            Dim eventOn As String = String.Empty
            ' Returns the leave's date text and, through eventOn, the working-day total, which is
            ' shown in the small right-aligned column of the same row.
            Dim applyDate As String = GetLeaveOnHtml(leaveArg, eventOn)

            With leaveHtml
                ' The card is keyed by ServerTaskID. LoadNewLeaves and DeleteLeaves pass the same
                ' ID to checkandaddleavepending and deleteleavependings.
                .AppendFormat("<div id='la_{0}' class='col-3'>", leaveArg.ServerTaskID)

                .Append("<div class='name-box'>")

                ' The user's name is HTML-encoded before insertion; the photo path is inserted as
                ' returned by GetUserPhotoPath.
                .AppendFormat("<span class='col-head'><img class='circle-photo' src='{1}' /> {0}</span>", Common.Func.HttpHtmlEncode(createdByName), photoSource)
                .AppendFormat("<span class='col-r small'>{0}</span>", ToSystemDateTimeFormat(leaveArg.CreatedDate))

                .Append("</div>")

                If leaveTypeArg IsNot Nothing Then
                    .Append("<div class='dlt-box'>")
                    .AppendFormat("<span class='leave-color' style='background-color:{0}'></span>", Common.Func.HttpHtmlEncode(leaveTypeArg.Color))
                    .AppendFormat("<span> {0}</span>", Common.Func.HttpHtmlEncode(leaveTypeArg.Name))
                    .Append("</div>")
                End If

                .Append("<div class='approve-date b-border'>")

                .AppendFormat("<span>{0}</span>", applyDate)
                .AppendFormat("<span class='col-r small'>{0}</span>", eventOn)

                .Append("</div>")

                If hasReason Then
                    .Append("<div class='reason-box b-border'>")
                    .AppendFormat("<span>{0}</span>", Common.Func.HttpHtmlEncode(leaveArg.Description))
                    .Append("</div>")
                End If

                ' The notify message gets its own reason-box below the reason, and only when it is
                ' non-empty.
                If Not String.IsNullOrEmpty(leaveArg.NotifyMessage) Then
                    .Append("<div class='reason-box b-border'>")
                    .AppendFormat("<span>{0}</span>", Common.Func.HttpHtmlEncode(leaveArg.NotifyMessage))
                    .Append("</div>")
                End If

                ' Comments are collapsed behind this toggle. The editable div inside the comments
                ' box starts with an empty pre element.
                .Append("<div class='comments-arrow' onclick='showapprovercomments(this);'>")
                .AppendFormat("<img src='{0}' /> {1}", imgPlus18, ChangeLanguageForText("Comments"))
                .Append("</div>")

                .Append("<div class='approver-comments-box'>")
                .Append(ChangeLanguageForText("Comments"))
                .Append("<div tabindex='1' class='approver-comments' id='txtreason' contenteditable='true' onkeydown='oncotenteditabledivkeydown(this, event);'>")
                .Append("<pre></pre></div>")
                .Append("</div>")

                .Append("<div class='approve-buttons'>")

                ' Positional placeholders: {0} and {1} are the button labels, {2} and {3} the
                ' images, {7} to {10} the hover file names, {4} the ServerTaskID, {5} and {6} the
                ' approve and decline status values, and {11} the RemoteServerID. For example, a
                ' local task 42 produces accept and decline handlers that both call
                ' updateleavestatus with 42 and 0, and differ only in the status argument.
                .AppendFormat("<span class='accept noselect' onclick=""updateleavestatus({4}, {5}, {11})"" onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);'><img src='{2}' mouseinimg='{7}' mouseoutimg='{8}' />{0}</span><span class='decline noselect' onclick=""updateleavestatus({4}, {6}, {11})"" onmouseover='changeimgonmouseover(this);' onmouseout='changeimgonmouseover(this);' ><img src='{3}' mouseinimg='{9}' mouseoutimg='{10}' />{1}</span>", ChangeLanguageForText("Accept"), ChangeLanguageForText("Decline"), imgThumbsUp16, imgThumbsDown16, leaveArg.ServerTaskID, LeaveManagementStatus.LEAVE_APPROVE, LeaveManagementStatus.LEAVE_DECLINE, imgAinName, imgAoutName, imgDinName, imgDoutName, leaveArg.RemoteServerID)
                .Append("</div>")

                .Append("</div>")
            End With

            Return leaveHtml.ToString
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the four cells of one editable holiday row and hands them to the page's
    ''' addholidayrow. The text input holds the date in the picker's format, and the span beside it
    ''' shows ConvertDateToDisplay's text, which depends on whether the holiday repeats every year.
    ''' The name is HTML-encoded because it is placed inside a value attribute.
    ''' </summary>
    Private Function AddHoliDayRow(name As String, dt As Date, isEveryYear As Boolean) As String
        Try
            Dim imgHolidayTrash14 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
            Dim imgHolidayTrashRed14 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")

            Dim colDate As String = String.Format("<div class='holiday-date-box'><span>{1}</span><input class='holiday-date' type='text' onchange='javascript:onholidaydatechange(this);' value='{0}' /></div>", TaskActions.DisplayRomeDateOnlyFormat(dt), ConvertDateToDisplay(dt, isEveryYear))
            Dim colName As String = String.Format("<input class='holiday-name' type='text' onkeyup='onkeyupholidayevent(this);' placeholder='Name...' value='{0}' />", Common.Func.HttpHtmlEncode(name))
            ' The checkbox is rendered already checked only for holidays marked as every year.
            Dim colYear As String = String.Format("<label><input type='checkbox' class='holiday-year' {0} onchange='onholidaycheckboxchange(this);' /><span class='noselect'>Every Year</span></label>", IIf(isEveryYear, "checked='checked'", ""))
            Dim colImgTrash As String = String.Format("<img class='cursor-p' src='{0}' onclick='removeholidayrow(this);' onmouseover='changetrashicon(this)' onmouseout='changetrashicon(this)' />", imgHolidayTrash14)

            webLeave.Document.InvokeScript("addholidayrow", New String() {colDate, colName, colYear, colImgTrash})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try


    End Function

    ''' <summary>
    ''' Called from the page to append a blank holiday row; the row defaults to the current date and
    ''' is not marked as every year.
    ''' </summary>
    Public Function AddEmptyHoliDayRow() As String
        Try
            AddHoliDayRow(String.Empty, Now, False)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' One read-only row per type, with the id dltype_ plus the type id and a label colored with
    ''' the encoded color value.
    ''' </summary>
    Private Function GetLeaveTypeDisplayHtml(ByVal typeID As Long, ByVal name As String, ByVal color As String) As String
        Try
            Return String.Format("<div id='dltype_{2}' class='row'><label class='ltype' style='background-color: {1};'>{0}</label></div>", Common.Func.HttpHtmlEncode(name), Common.Func.HttpHtmlEncode(color), typeID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Adds one editable leave-type row. Default types get an info icon with a tooltip instead of
    ''' the trash icon, so the page offers no way to remove them. The type id is passed first, so
    ''' that saving can tell new rows (id 0) from existing ones. The name and color are encoded
    ''' because they land in attribute values.
    ''' </summary>
    Private Sub AddLeaveTypeEditHtml(ByVal leaveTypeID As Long, ByVal leaveTypeName As String, ByVal leaveTypeColor As String, Optional ByVal isDefault As Boolean = False)
        Try
            Dim imgTrash As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
            Dim imgTrashRed As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")
            Dim imgInfo As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.info_14, "info_14.png")

            Dim delCol As String
            If isDefault Then
                delCol = String.Format("<img src='{0}' title=""System defined items can't be delete"" />", imgInfo)
            Else
                delCol = String.Format("<img class='cursor-p' src='{0}' onclick='removeleavetyperow(this);' onmouseover='changetrashicon(this)' onmouseout='changetrashicon(this)'  />", imgTrash)
            End If

            Dim nameCol As String = String.Format("<input class='ltype-name' type='text' value='{0}' placeholder='Enter Name...' onkeyup='onleavetypekeyupevent(this);' />", Common.Func.HttpHtmlEncode(leaveTypeName))
            Dim colorCol As String = String.Format("<span class='color-picker' style='background-color: {0}' onclick='showcolorpicker(this, event)'>&nbsp;</span>", Common.Func.HttpHtmlEncode(leaveTypeColor))

            Dim colDelete As String = delCol

            ' The Long id is converted to its string form to fit the String() argument array that
            ' InvokeScript receives.
            webLeave.Document.InvokeScript("addleavetyperow", New String() {leaveTypeID, nameCol, colorCol, colDelete})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a blank row for a new type, with id 0 and a random starting color.
    ''' </summary>
    Public Sub AddEmptyLeaveTypeEditHtml()
        Try
            AddLeaveTypeEditHtml(0, String.Empty, BELREDOR.Plugin.Func.GetRandomColor())
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to the shared LeaveActions routine and passes the current calendar settings. The
    ''' working-day total comes back through totalWorkingDays.
    ''' </summary>
    Private Function GetLeaveOnHtml(ByVal leaveArg As OTProjectTaskArgs, ByRef totalWorkingDays As String) As String
        Try
            Return BELREDOR.Plugin.LeaveActions.GetLeaveOnHtml(APP_TEMP_PATH, leaveArg, _leaveSettings.Calendar, totalWorkingDays, False)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Subscribes to five shared events; RemoveHandlers must detach the same list with the same
    ''' delegates, or the closed form stays subscribed.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler LeaveEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
            AddHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
            AddHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
            AddHandler TaskEventHandlers.AfterAddEvent, AddressOf OnAfterAddEvent
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler LeaveEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
            RemoveHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
            RemoveHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
            RemoveHandler TaskEventHandlers.AfterAddEvent, AddressOf OnAfterAddEvent
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-applies the theme CSS (which also refreshes the body classes) and the form colors when
    ''' the application theme switches.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet(webLeave)
            SetBackgroundColor()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised off the UI thread. Before the form's handle exists BeginInvoke cannot be used, so
    ''' such messages are ignored. Otherwise the message is queued to the UI thread, because the
    ''' browser document may only be touched there.
    ''' </summary>
    Private Sub OnThreadMessageReceived(ByVal msg As Message)
        Try
            If Not Me.Created Then Return
            Me.BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(msg)))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only LEAVEUPDATE messages are handled, routed by leavemode. A message without a cmd
    ''' attribute leaves cmd at its default value. Leave-type, approver and status updates are also
    ''' forwarded to the plugin named Meeting. Status updates are only forwarded. Calendar settings
    ''' only update _leaveSettings and do not redraw anything. Unknown modes are ignored.
    ''' </summary>
    Public Sub OnMessageReceived(ByVal msg As Message)
        Try
            Dim cmd As CAD
            If msg.HasAttribute("cmd") Then
                cmd = msg.GetAttribute("cmd")
            End If

            If cmd = CAD.LEAVEUPDATE Then
                Select Case msg.GetAttribute("leavemode")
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
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the sync date and caches any non-empty body as calendar_settings; an empty body
    ''' falls back to the cached value. If deserialization yields Nothing, nothing is drawn. The
    ''' merge must run before LoadLeaves, because cards look up their types in
    ''' _allServersLeaveTypes. It must also run before LoadReportLeaveTypes, which reads
    ''' _mergeLeaveTypes.
    ''' </summary>
    Private Sub ProcessLeaveSettings(ByVal msg As Message)
        Try
            Dim syncDate As String = msg.GetAttribute("syncdate")
            Dim otSett As New OTSettings
            otSett.AddSetting(OTDB, "leave_sync_date", syncDate)

            Dim settString As String = msg.Body

            If String.IsNullOrEmpty(settString) Then
                settString = otSett.GetSettingValue(OTDB, "calendar_settings")
            Else
                otSett.AddSetting(OTDB, "calendar_settings", settString)
            End If

            _leaveSettings = ToClassObject(Of LeaveSettings)(settString)
            If _leaveSettings Is Nothing Then Exit Sub

            MergeRemoteServerLeaveTypes()
            LoadApprovers()
            LoadLeaveTypes()
            LoadLeaves()
            LoadReportLeaveTypes()

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds both type lists from scratch, starting with the local types and then adding each
    ''' remote server's types. The server id is the numeric suffix of the setting type:
    ''' "calendar_user_settings_7" gives 7. A suffix that does not parse leaves 0, which makes those
    ''' types look local. Remote entries are new LeaveTypeArgs objects carrying the server id, so
    ''' the remote settings objects keep their own values.
    ''' </summary>
    Private Sub MergeRemoteServerLeaveTypes()
        Try
            Dim settings As List(Of OTSettingArgs) = New OTSettings().GetRemoteServerSettingValues(OTDB, "calendar_user_settings")
            _allServersLeaveTypes = New List(Of LeaveTypeArgs)
            _mergeLeaveTypes = New List(Of LeaveTypeArgs)

            _allServersLeaveTypes.AddRange(_leaveSettings.LeaveTypes)
            _mergeLeaveTypes.AddRange(_leaveSettings.LeaveTypes)

            For Each setting As OTSettingArgs In settings
                ' Remote servers whose settings value is empty contribute no types.
                If String.IsNullOrEmpty(setting.Value) Then Continue For

                Dim remoteServerID As Long
                Long.TryParse(setting.Type.Replace("calendar_user_settings_", ""), remoteServerID)

                Dim leaveSettings As UserLeaveSettings = ToClassObject(Of UserLeaveSettings)(setting.Value)

                If leaveSettings IsNot Nothing AndAlso leaveSettings.LeaveTypes IsNot Nothing Then
                    Dim leaveTypes As List(Of LeaveTypeArgs) = leaveSettings.LeaveTypes.Select(Function(lt As LeaveTypeArgs) New LeaveTypeArgs With {.Id = lt.Id, .Name = lt.Name, .Color = lt.Color, .IsDefault = lt.IsDefault, .RemoteServerID = remoteServerID}).ToList()
                    _allServersLeaveTypes.AddRange(leaveTypes)
                    ' A remote type enters the merged list only when no earlier entry has its
                    ' name. For example, local Sick plus remote Sick and Study adds only Study.
                    ' The Where clause is materialized by ToList before AddRange, so two entries
                    ' with the same new name from one server are both added.
                    _mergeLeaveTypes.AddRange(leaveTypes.Where(Function(lt) Not _mergeLeaveTypes.Select(Function(localLT) localLT.Name).Contains(lt.Name)).ToList) 'different name

                End If
            Next

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows only the local types (_leaveSettings.LeaveTypes) in the read-only view. With no types,
    ''' no script call is made and the page keeps whatever it showed before.
    ''' </summary>
    Private Sub LoadLeaveTypes()
        Try

            Dim displayLeaveTypeHtml As New StringBuilder

            For Each leaveType As LeaveTypeArgs In _leaveSettings.LeaveTypes
                displayLeaveTypeHtml.Append(GetLeaveTypeDisplayHtml(leaveType.Id, leaveType.Name, leaveType.Color))
            Next

            If displayLeaveTypeHtml.Length > 0 Then
                Me.webLeave.Document.InvokeScript("assigndisplayleavetype", New String() {displayLeaveTypeHtml.ToString})
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called from the page when editing starts. It clears the table, adds one row per local type,
    ''' then adds a blank row and focuses the last row, so that the user can start typing a new
    ''' type.
    ''' </summary>
    Public Sub LoadEditLeaveTypes()
        Try
            webLeave.Document.InvokeScript("clearleavetyperows")

            For Each leaveType As LeaveTypeArgs In _leaveSettings.LeaveTypes
                AddLeaveTypeEditHtml(leaveType.Id, leaveType.Name, leaveType.Color, leaveType.IsDefault)
            Next

            AddEmptyLeaveTypeEditHtml()
            webLeave.Document.InvokeScript("focusleavetypelastrow")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the read-only calendar view: the start time, and the non-working days joined with ", "
    ''' (Friday and Saturday become "Friday, Saturday"). The holiday list is cleared and then
    ''' redrawn.
    ''' </summary>
    Private Sub LoadCalendarSettings()
        Try
            Me.webLeave.Document.InvokeScript("updatedisplaycalendar", New String() {_leaveSettings.Calendar.OfficeStartTime, String.Join(", ", _leaveSettings.Calendar.NonWorkingDays)})

            Me.webLeave.Document.InvokeScript("cleardisplayholiday")
            If _leaveSettings.Calendar.Holidays.Count > 0 Then
                For Each holiday As HolidaysArgs In _leaveSettings.Calendar.Holidays
                    Me.webLeave.Document.InvokeScript("adddisplayholiday", New String() {holiday.Name, ConvertDateToDisplay(holiday.HolidayDate, holiday.IsEveryYear)})
                Next
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one display row per approver, in the order of the settings list.
    ''' </summary>
    Private Sub LoadApprovers()
        Try
            For Each approver As LeaveApproverArgs In _leaveSettings.Approvers
                AddApprover(approver)
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders an approver's row. Approvers whose user cannot be resolved are skipped. Users is
    ''' "-1" for all users. Otherwise it is a comma-separated list of entries of the form
    ''' value||kind, where kind D marks a department whose value is a group name, and any other kind
    ''' marks a user ID. Departments get a folder icon. Users get their photo and are dropped if
    ''' unknown.
    ''' </summary>
    Private Sub AddApprover(ByVal approver As LeaveApproverArgs)
        Try
            Dim imgAllUser16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.alluser_18, "alluser_18.png")
            Dim imgFolder18 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_18, "folder_18.png")

            Dim user As UserInfo = BELREDOR.User.UserServices.GetUser(approver.UserID)

            If user Is Nothing Then Exit Sub

            Dim users As New StringBuilder

            If approver.Users = "-1" Then
                users.AppendFormat("<img class='approver-img border-radius-0' src='{0}'>All Users", imgAllUser16)
            ElseIf Not String.IsNullOrEmpty(approver.Users) Then
                Dim usList As String() = Split(approver.Users, ",")
                Dim uLen As Int16 = usList.Length
                Dim i As Int16
                Dim sep As String = ","
                For Each uStr As String In usList
                    i += 1
                    ' The separator is cleared for the entry that is last in the raw list, so the
                    ' final entry has no trailing comma. For example, "Sales||D" followed by one
                    ' user entry shows "Sales," and then that user's name.
                    If i = uLen Then
                        sep = String.Empty
                    End If

                    Dim uLst As String() = Split(uStr, "||")
                    ' Each entry must contain "||". An entry without it raises an index error,
                    ' which is logged, and the approver row is not added.
                    Dim uID As String = uLst(1)
                    If uID = "D" Then
                        users.AppendFormat("<img class='approver-img border-radius-0' src='{1}'><span class='approver-dname'>{0}{2}</span>", Common.Func.HttpHtmlEncode(uLst(0)), imgFolder18, sep)
                    Else
                        Dim u2 As UserInfo = BELREDOR.User.UserServices.GetUser(uLst(0))
                        If u2 IsNot Nothing Then
                            users.AppendFormat("<img class='approver-img' src='{1}'><span class='approver-dname'>{0}{2}</span>", Common.Func.HttpHtmlEncode(u2.Name), BELREDOR.User.UserServices.GetUserPhotoPath(u2, ""), sep)
                        End If
                    End If
                Next
            End If

            ' This also changes the object held in _leaveSettings.Approvers, so the flag sent to
            ' adddisplayapprover is always the false value.
            approver.IsDefault = False
            Me.webLeave.Document.InvokeScript("adddisplayapprover", New String() {approver.ApproverID, user.Name, users.ToString, BELREDOR.Common.Func.CBit(approver.IsDefault)})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the calendar edit view from _leaveSettings.Calendar. The non-working days are re-added
    ''' with a second argument of 0, whereas the popover links pass 1. Holidays are rebuilt as
    ''' editable rows, followed by a blank row, and focus moves to the last row.
    ''' </summary>
    Public Sub LoadEditCalendarSettings()
        Try
            Me.webLeave.Document.InvokeScript("editcalendarstarttime", New String() {_leaveSettings.Calendar.OfficeStartTime})

            Me.webLeave.Document.InvokeScript("clearnonworkingday")
            Dim nonW As String
            For Each nonW In _leaveSettings.Calendar.NonWorkingDays
                Me.webLeave.Document.InvokeScript("addnonworkingdayhtml", New String() {nonW, 0})
            Next

            Me.webLeave.Document.InvokeScript("clearholidayrows")
            If _leaveSettings.Calendar.Holidays.Count > 0 Then
                For Each holiday As HolidaysArgs In _leaveSettings.Calendar.Holidays
                    AddHoliDayRow(holiday.Name, holiday.HolidayDate, holiday.IsEveryYear)
                Next
            End If

            AddEmptyHoliDayRow() 'add empty row
            Me.webLeave.Document.InvokeScript("focusholiydayslastrow")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Opens the approver editor. _approverID is set first, so that denied-user replies can be
    ''' matched to this approver. For a new approver (id 0), the applicant list starts with "ALL
    ''' Users" (id -1). For an existing one, the approver slot, the applicants list and the notify
    ''' list are filled. Users who are not known locally are requested and added later by
    ''' AddDeniedUser. An unknown approverID leaves approver as Nothing, and the resulting exception
    ''' is logged.
    ''' </summary>
    Public Sub EditApprover(ByVal approverID As Long)
        Try
            Dim imgAllUser18 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.all_user, "all_user.png")

            _approverID = approverID
            webLeave.Document.InvokeScript("clearapproverfollowers")
            If approverID = 0 Then
                webLeave.Document.InvokeScript("addfollowertolist", New String() {"ALL Users", -1, imgAllUser18, String.Empty, String.Empty})
            Else
                Dim approver As LeaveApproverArgs = _leaveSettings.Approvers.Where(Function(a) a.ApproverID = approverID).FirstOrDefault
                Dim uInfo As UserInfo = BELREDOR.User.UserServices.GetUser(approver.UserID)

                Dim userID As Long = 0
                Dim approverName As String = String.Empty
                Dim approverImgSrc As String = String.Empty
                If uInfo IsNot Nothing Then
                    userID = uInfo.UserId
                    approverName = uInfo.Name
                    approverImgSrc = BELREDOR.User.UserServices.GetUserPhotoPath(uInfo, "")
                Else
                    ' The approver slot is first filled with an empty name and ID 0; AddDeniedUser
                    ' replaces it if the server returns the user.
                    RequestDeniedUser(New Long() {approver.UserID})
                End If

                ' The fifth argument carries the approver record's ID so that the page can save
                ' it.
                webLeave.Document.InvokeScript("addapprovertolist", New String() {approverName, userID, approverImgSrc, "", approverID})

                ' The suffix selects the target list in the page: an empty suffix means the
                ' applicants list, "-notifyuser" the notify list. They correspond to the fsearch
                ' and fsearch-notifyuser inputs.
                AddUsersToList(approver.Users, String.Empty)
                AddUsersToList(approver.NotifyUsers, "-notifyuser")
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an encoded user list to one page list. "-1" adds a single ALL Users entry. Otherwise
    ''' department names are matched against the group list by exact name, and user IDs against all
    ''' known users. For example, for IDs 3 and 8 when only 3 is known, 3 is added now and 8 is
    ''' requested through RequestDeniedUser.
    ''' </summary>
    Private Sub AddUsersToList(ByVal users As String, suffix As String)
        Try
            If String.IsNullOrEmpty(users) Then Exit Sub
            Dim imgAllUser18 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.all_user, "all_user.png")
            If users = "-1" Then 'all users
                webLeave.Document.InvokeScript("addfollowertolist", New String() {"ALL Users", -1, imgAllUser18, String.Empty, suffix})
            Else
                Dim departments As New List(Of String)
                Dim approvingUsers As New List(Of Long)
                ConvertApprovingUsers(users, departments, approvingUsers)

                If departments IsNot Nothing AndAlso departments.Count > 0 Then
                    Dim groups As List(Of BELREDOR.User.GroupInfo) = BELREDOR.User.UserServices.GetGroupList
                    Dim imgMeeting As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_18, "folder_18.png")
                    ' Department entries whose name matches no group are left out.
                    groups = groups.Where(Function(g) departments.Contains(g.Groupname)).ToList

                    Dim grp As GroupInfo
                    For Each grp In groups
                        webLeave.Document.InvokeScript("addfollowertolist", New String() {grp.Groupname, grp.Groupname, imgMeeting, "D", suffix})
                    Next
                End If

                If approvingUsers IsNot Nothing AndAlso approvingUsers.Count > 0 Then
                    Dim allUsers As UserInfo() = UserServices.GetAllUsers.Where(Function(u) approvingUsers.Contains(u.UserId)).ToArray

                    'add online/offline user
                    If allUsers IsNot Nothing AndAlso allUsers.Count > 0 Then
                        For Each uinf As UserInfo In allUsers
                            webLeave.Document.InvokeScript("addfollowertolist", New String() {uinf.Name, uinf.UserId, UserServices.GetUserPhotoPath(uinf, ""), String.Empty, suffix})
                        Next
                    End If

                    ' Collects the IDs that GetAllUsers did not return; only these go to
                    ' RequestDeniedUser.
                    Dim ids As Long() = approvingUsers.Where(Function(f) Not allUsers.Select(Function(u) u.UserId).ToList.Contains(f)).ToArray

                    If ids IsNot Nothing AndAlso ids.Count > 0 Then
                        RequestDeniedUser(ids)
                    End If

                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Splits an encoded list into the caller's two lists, which it fills in place. The first part
    ''' of an entry goes to departments when the second part is D, and to approvingUsers otherwise.
    ''' That Add converts the text to Long, so a non-numeric user part raises an error that is
    ''' logged, leaving the lists partly filled.
    ''' </summary>
    Private Sub ConvertApprovingUsers(ByVal users As String, ByVal departments As List(Of String), ByVal approvingUsers As List(Of Long))
        Try
            If String.IsNullOrEmpty(users) Then Return
            Dim usList As String() = Split(users, ",")

            If usList.Count > 0 Then
                Dim userMeta As String()
                For Each user As String In usList
                    userMeta = Split(user, "||")
                    Dim userType As String = userMeta(1)

                    If userType = "D" Then
                        departments.Add(userMeta(0))
                    Else
                        approvingUsers.Add(userMeta(0))
                    End If
                Next
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the server's confirmation of saved leave types. It closes the edit view, replaces
    ''' the local types with the array in the message body, rebuilds both merged lists and redraws
    ''' the display view. It refreshes only the report type box; the duration options stay as they
    ''' were.
    ''' </summary>
    Private Sub ProcessLeaveType(ByVal msg As Message)
        Try
            webLeave.Document.InvokeScript("canceleavetype")

            _leaveSettings.LeaveTypes = ToClassObject(Of LeaveTypeArgs())(msg.Body).ToList
            MergeRemoteServerLeaveTypes()

            LoadLeaveTypes()
            LoadReportLeaveTypes(False) 'no need duration
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the new calendar in the settings; no view is redrawn here.
    ''' </summary>
    Private Sub ProcessCalendarSettings(ByVal msg As Message)
        Try
            _leaveSettings.Calendar = ToClassObject(Of CalendarSettings)(msg.Body)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a saved approver. An existing record is matched by ApproverID. A reply with UserID 0
    ''' and empty Users removes that approver from the settings and returns before any row is drawn.
    ''' Otherwise the existing record takes the new applicants and notify users, or the new approver
    ''' is appended, and a display row is added for the incoming object.
    ''' </summary>
    Private Sub ProcessApprover(ByVal msg As Message)
        Try
            webLeave.Document.InvokeScript("showapproverlist")

            Dim approver As LeaveApproverArgs = ToClassObject(Of LeaveApproverArgs)(msg.Body)

            Dim existsApprover As LeaveApproverArgs = _leaveSettings.Approvers.Where(Function(a) a.ApproverID = approver.ApproverID).FirstOrDefault

            If existsApprover IsNot Nothing Then
                If approver.UserID = 0 AndAlso String.IsNullOrEmpty(approver.Users) Then
                    _leaveSettings.Approvers.Remove(existsApprover)
                    Return
                Else
                    existsApprover.Users = approver.Users
                    existsApprover.NotifyUsers = approver.NotifyUsers
                End If
            Else
                _leaveSettings.Approvers.Add(approver)
            End If

            AddApprover(approver)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the thread that raises the event. Batches without any leave task (source "le") are
    ''' ignored; the others are processed on the UI thread.
    ''' </summary>
    Private Sub OnReloadTasks(oTasks As List(Of OTProjectTaskArgs), noNeedSorting As Boolean, remoteServerID As Long)
        Try
            If oTasks.Where(Function(t) t.Source = "le").Count = 0 Then Return
            Me.BeginInvoke(New MethodInvoker(Sub() LoadNewLeaves(oTasks)))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Syncs the pending cards with a batch of reloaded tasks. A leave stays as a card only when it
    ''' is assigned to the current user, by ID or by display name, and its PercentageComplete is 0.
    ''' Any other leave in the batch is removed from the page. checkandaddleavepending receives the
    ''' ServerTaskID along with the card, so the page can check whether the card is already shown.
    ''' </summary>
    Private Sub LoadNewLeaves(leaveList As List(Of OTProjectTaskArgs))
        Try
            Dim deleteLeaveList As New List(Of Long)
            Dim selfUserID As Long = BELREDOR.User.UserServices.GetCurrentUserID()
            Dim selfDName As String = BELREDOR.User.UserServices.GetCurrentUserDisplayName

            For Each leaveArg As OTProjectTaskArgs In leaveList
                If leaveArg.Source = "le" Then
                    ' For example, a leave with another assignee ID but the current user's display
                    ' name still counts as the user's own. A leave of the current user with
                    ' PercentageComplete 2 is removed.
                    If (leaveArg.AssigneeID <> selfUserID AndAlso leaveArg.AssigneeName <> selfDName) OrElse leaveArg.PercentageComplete <> 0 Then
                        deleteLeaveList.Add(leaveArg.ServerTaskID)
                    Else
                        Dim leaveHtml As String = GetLeaveApproveHtml(leaveArg)
                        If Not String.IsNullOrEmpty(leaveHtml) Then
                            webLeave.Document.InvokeScript("checkandaddleavepending", New String() {leaveArg.ServerTaskID, leaveHtml})
                        End If
                    End If
                End If
            Next

            If deleteLeaveList.Count > 0 Then
                DeleteLeaves(deleteLeaveList.ToArray)
            End If

            webLeave.Document.InvokeScript("checkleavesavailable")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes cards by ServerTaskID, joined as text: IDs 12 and 15 are sent as "12,15". An empty
    ''' array returns before touching the page. Otherwise checkleavesavailable runs so that the page
    ''' can show its empty message.
    ''' </summary>
    Private Sub DeleteLeaves(ByVal taskIDs As Long())
        Try
            If taskIDs.Count = 0 Then Return
            Me.webLeave.Document.InvokeScript("deleteleavependings", New String() {String.Join(",", taskIDs)})

            Me.webLeave.Document.InvokeScript("checkleavesavailable")

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only leave deletions (source "le") are handled; they are marshalled to the UI thread.
    ''' </summary>
    Private Sub OnDeletedTasks(taskIDs() As Long, source As String, remoteServerID As Long)
        Try
            If Not source = "le" Then Return
            Me.BeginInvoke(New MethodInvoker(Sub() DeleteLeaves(taskIDs)))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Skips non-leave events and events with ServerTaskID 0. The arguments of ConvertEventDetalis
    ''' bind by position: applyname receives the leave type name, eventDate the date text, timespan
    ''' the working-day total, reason the time-off total and totPerm the approver name. They reach
    ''' updateeventdetails in that order. Any value that is not found stays Nothing.
    ''' </summary>
    Private Sub OnAfterAddEvent(ByVal pTaskArg As OTProjectTaskArgs)
        Try
            If pTaskArg.Source <> "le" OrElse pTaskArg.ServerTaskID = 0 Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim eventDate As String
                                                 Dim timespan As String
                                                 Dim reason As String
                                                 Dim totPerm As String
                                                 Dim applyname As String

                                                 ConvertEventDetalis(pTaskArg, applyname, eventDate, timespan, reason, totPerm)

                                                 webLeave.Document.InvokeScript("updateeventdetails", New String() {pTaskArg.ServerTaskID, applyname, eventDate, timespan, reason, totPerm})
                                             End Sub))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates a shown leave's status text; values other than approve, decline and cancel display
    ''' as Pending.
    ''' </summary>
    Private Sub OnUpdateEventStatus(ByVal source As String, ByVal eventID As Long, statusID As Long)
        Try
            If source <> "le" OrElse eventID = 0 Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim leaveStatus As String = GetLeaveStatusDesc(statusID)
                                                 webLeave.Document.InvokeScript("updateeventstatus", New String() {eventID, leaveStatus})
                                             End Sub))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the report select boxes with a "value^text" list separated by semicolons, beginning
    ''' with an empty option. For merged types (1, Sick) and (2, Study) the string is built as
    ''' "^;1^Sick;2^Study;", and the trailing semicolon is then removed. Because "^;" is always
    ''' present, the length check always passes.
    ''' </summary>
    Private Sub LoadReportLeaveTypes(Optional needDuration As Boolean = True)
        Try
            Dim optionStr As New StringBuilder
            optionStr.Append("^;")

            For Each rlt As LeaveTypeArgs In _mergeLeaveTypes
                optionStr.AppendFormat("{0}^{1};", rlt.Id, rlt.Name)
            Next

            If optionStr.Length > 0 Then
                optionStr.Remove(optionStr.Length - 1, 1)
                webLeave.Document.InvokeScript("loadreportselectbox", New String() {"cboleavetype", optionStr.ToString})
            End If

            If needDuration Then
                optionStr.Clear()
                optionStr.Append("^;")
                ' The duration values come from the LeaveManagementDuration members; the second
                ' entry has no trailing semicolon, so nothing needs trimming here.
                optionStr.AppendFormat("{1}^{0};", ChangeLanguageForText("Leave"), LeaveManagementDuration.LEAVE)
                optionStr.AppendFormat("{1}^{0}", ChangeLanguageForText("Time Off"), LeaveManagementDuration.TIME_OFF)

                webLeave.Document.InvokeScript("loadreportselectbox", New String() {"cboduration", optionStr.ToString})
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists every type across servers whose name equals the selected _leaveType, as id_server
    ''' pairs: local Sick with id 3 and Sick with id 5 on server 7 give "3_0,5_7".
    ''' </summary>
    Private Function GetLeaveTypesWithRemoteServerID() As String
        Try
            Dim lvTypes As String() = _allServersLeaveTypes.Where(Function(lt) lt.Name = _leaveType).Select(Function(lt) String.Format("{0}_{1}", lt.Id, lt.RemoteServerID)).ToArray
            Return String.Join(",", lvTypes)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Finds the local type id (RemoteServerID 0) whose name equals _leaveType. A name that only
    ''' another server has yields -1, which no leave on this server has; a name no server has yields 0.
    ''' </summary>
    Private Function GetLeaveType() As String
        Try

            Dim lvTypes As String = _allServersLeaveTypes.Where(Function(lt) lt.Name = _leaveType AndAlso lt.RemoteServerID = 0).Select(Function(lt) lt.Id).DefaultIfEmpty(If(_allServersLeaveTypes.Any(Function(lt) lt.Name = _leaveType), -1, 0)).First
            Return lvTypes

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Starts a summary report. It clears the table, shows the spinner and sends the request. The
    ''' table is filled later, when the SUMMARYREPORT reply reaches
    ''' ProcessLeaveSummaryReportFromServer, which also hides the spinner. Application.DoEvents lets
    ''' pending window messages, such as repaints, run before the method returns.
    ''' </summary>
    Public Sub LoadLeaveSummaryReport()
        Try
            _reportType = "SR"
            _leaveStatus = BELREDOR.Common.Commands.LeaveManagementStatus.LEAVE_APPROVE
            webLeave.Document.InvokeScript("loadreporttable", New String() {""})

            webLeave.Document.InvokeScript("togglewaitload", New String() {"1"})

            ' GetLeaveType returns text, which is converted to Long here. A name that no server
            ' has gives 0, no type filter.
            Dim leaveID As Long = GetLeaveType()

            ' The mode text matches the SUMMARYREPORT case that OnMessageReceived routes; the
            ' filters come from the fields that AdvancedSearch last set.
            LeaveActions.GetLeaveSummaryReport("SUMMARYREPORT", _startDate, _endDate, leaveID, _leaveDuration, _leaveStatus, _followerList)
            Application.DoEvents()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the received rows for export even when they are empty or Nothing, then renders them as
    ''' a table, or an empty table when there are none. The spinner is hidden in both cases.
    ''' </summary>
    Public Sub ProcessLeaveSummaryReportFromServer(ByVal msg As Message)
        Try
            Dim reportDetails As LeaveSummaryDetails = ToClassObject(Of LeaveSummaryDetails)(msg.Body)
            _exportSummaryReportList = reportDetails.LeaveReports
            If reportDetails.LeaveReports IsNot Nothing AndAlso reportDetails.LeaveReports.Count > 0 Then
                Dim builder As New StringBuilder
                With builder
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

                    For Each leaveReport As ExportSummaryReport In reportDetails.LeaveReports
                        .Append(GetSummaryHtmlRow(leaveReport))
                    Next

                    .Append("</tbody>")

                    .Append("</table>")
                End With

                webLeave.Document.InvokeScript("loadreporttable", New String() {builder.ToString})
            Else
                webLeave.Document.InvokeScript("loadreporttable", New String() {""})
            End If

            webLeave.Document.InvokeScript("togglewaitload", New String() {"0"})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One table row from a server summary row. The name cell gets the bold class only when a name
    ''' is present.
    ''' </summary>
    Private Function GetSummaryHtmlRow(ByVal summaryReport As ExportSummaryReport) As String
        Try
            Dim builder As New StringBuilder
            builder.Append("<tr>")
            builder.AppendFormat("<td class='{1}'>{0}</td>", Common.Func.HttpHtmlEncode(summaryReport.Name), IIf(Not String.IsNullOrEmpty(summaryReport.Name), "caption-bold", ""))
            builder.AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(summaryReport.Type))
            builder.AppendFormat("<td class='align-right'>{0}</td>", Common.Func.HttpHtmlEncode(summaryReport.Days))
            builder.AppendFormat("<td class='align-right'>{0}</td>", Common.Func.HttpHtmlEncode(summaryReport.TimeOff))
            builder.Append("</tr>")

            Return builder.ToString
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a row from raw totals and also appends it to _exportSummaryReportList. Days use one
    ''' decimal place with ".0" removed: 2.5 stays "2.5" and 3 becomes "3". Replace looks for a
    ''' period, so this trimming applies where the current culture uses a period as decimal
    ''' separator. Time off is whole hours and then minutes: 1 day 2 hours 5 minutes gives "26:05".
    ''' A zero span leaves the cell empty.
    ''' </summary>
    Private Function GetSummaryHtmlRow(ByVal displayName As String, ByVal leaveTypeName As String, ByVal sumDays As Decimal, ByVal sumPermission As TimeSpan) As String
        Try
            Dim extensionDays As String = String.Empty
            Dim days As String = sumDays.ToString("0.0").Replace(".0", "")
            If sumPermission.TotalHours > 0 OrElse sumPermission.Minutes > 0 Then
                extensionDays = String.Format("{0}:{1}", Math.Floor(sumPermission.TotalHours), sumPermission.ToString("mm"))
            End If

            Dim builder As New StringBuilder
            builder.Append("<tr>")
            builder.AppendFormat("<td class='{1}'>{0}</td>", Common.Func.HttpHtmlEncode(displayName), IIf(Not String.IsNullOrEmpty(displayName), "caption-bold", ""))
            builder.AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(leaveTypeName))
            builder.AppendFormat("<td class='align-right'>{0}</td>", days)
            builder.AppendFormat("<td class='align-right'>{0}</td>", extensionDays)
            builder.Append("</tr>")

            _exportSummaryReportList.Add(New ExportSummaryReport With {.Name = displayName, .Type = leaveTypeName, .Days = days, .TimeOff = extensionDays})

            Return builder.ToString
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the summary report, but with _reportType "DR" and the DETAILREPORT mode; the
    ''' reply goes to ProcessLeaveDetailsReportFromServer.
    ''' </summary>
    Public Sub LoadLeaveDetailsReport()
        Try
            Application.DoEvents()
            _reportType = "DR"
            _leaveStatus = BELREDOR.Common.Commands.LeaveManagementStatus.LEAVE_APPROVE
            webLeave.Document.InvokeScript("loadreporttable", New String() {""})
            webLeave.Document.InvokeScript("togglewaitload", New String() {"1"})

            ' Uses the same type lookup as the summary report; the text that GetLeaveType returns
            ' is converted to Long by this assignment.
            Dim leaveID As Long = GetLeaveType()

            LeaveActions.GetLeaveSummaryReport("DETAILREPORT", _startDate, _endDate, leaveID, _leaveDuration, _leaveStatus, _followerList)
            Application.DoEvents()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the detail rows for export and renders one clickable row per leave. A click calls
    ''' OpenLeave through window.external with the row's ID. All text cells are HTML-encoded. With
    ''' no rows the table is cleared, and the spinner is hidden either way.
    ''' </summary>
    Public Sub ProcessLeaveDetailsReportFromServer(ByVal msg As Message)
        Try
            Dim reportDetails As LeaveSummaryDetails = ToClassObject(Of LeaveSummaryDetails)(msg.Body)
            _exportDetailReportList = reportDetails.LeaveDetailReports
            Application.DoEvents()
            If reportDetails.LeaveDetailReports IsNot Nothing AndAlso reportDetails.LeaveDetailReports.Count > 0 Then
                Dim builder As New StringBuilder
                With builder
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

                    For Each leaveReport As ExportDetailReport In reportDetails.LeaveDetailReports
                        .AppendFormat("<tr id='le_{0}' onclick=""window.external.OpenLeave({0},0,'')"">", leaveReport.ID)
                        .AppendFormat("<td class='caption-bold'>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.Name))
                        .AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.Type))
                        .AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.Date))
                        .AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.SubmittedOn))
                        .AppendFormat("<td class='align-right'>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.Days))
                        .AppendFormat("<td class='align-right'>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.TimeOff))
                        .AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.Reason))
                        .AppendFormat("<td>{0}</td>", Common.Func.HttpHtmlEncode(leaveReport.ApprovedBy))
                        .Append("</tr>")
                    Next

                    .Append("</tbody>")

                    .Append("</table>")
                End With

                webLeave.Document.InvokeScript("loadreporttable", New String() {builder.ToString})
            Else
                webLeave.Document.InvokeScript("loadreporttable", New String() {""})
            End If
            webLeave.Document.InvokeScript("togglewaitload", New String() {"0"})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the display fields for one leave through its ByRef parameters. Report dates default to
    ''' #1/1/1900# and are passed through to GetLeaveOnHtmlForReport. For a time-off leave, the
    ''' returned total is moved into totPermission and totalWorkingDays is emptied, so only one of
    ''' the two is filled. Output parameters whose lookup fails are left unchanged.
    ''' </summary>
    Private Sub ConvertEventDetalis(ByVal detailArg As OTProjectTaskArgs, ByRef leaveTypeName As String, ByRef eventOn As String, ByRef totalWorkingDays As String, ByRef totPermission As String, ByRef approverName As String, Optional ByVal reportStartDate As Date = #1/1/1900#, Optional ByVal reportEndDate As Date = #1/1/1900#)
        Try


            Dim leaveTypeArg As LeaveTypeArgs = _allServersLeaveTypes.Where(Function(l) l.Id = detailArg.TaskStatusID AndAlso l.RemoteServerID = detailArg.RemoteServerID).FirstOrDefault


            eventOn = BELREDOR.Plugin.LeaveActions.GetLeaveOnHtmlForReport(APP_TEMP_PATH, detailArg, _leaveSettings.Calendar, totalWorkingDays, reportStartDate, reportEndDate)
            ' The total that GetLeaveOnHtmlForReport writes into totalWorkingDays is moved here
            ' for time-off leaves.
            If detailArg.Duration = LeaveManagementDuration.TIME_OFF Then
                totPermission = totalWorkingDays
                totalWorkingDays = String.Empty
            End If

            If leaveTypeArg IsNot Nothing Then
                leaveTypeName = leaveTypeArg.Name
            End If

            ' Approver names of remote leaves travel on the leave itself; local ones are looked up
            ' from ModifiedBy.
            If detailArg.RemoteServerID > 0 Then
                approverName = detailArg.ModifiedByName
            Else
                Dim user As UserInfo = BELREDOR.User.UserServices.GetUser(detailArg.ModifiedBy)
                If user IsNot Nothing Then
                    approverName = user.Name
                End If
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a status value to translated text; any value other than approve, decline or cancel is
    ''' reported as Pending.
    ''' </summary>
    Private Function GetLeaveStatusDesc(ByVal percentageComplete As Long) As String
        Try
            Dim statusDesc As String
            Select Case percentageComplete
                Case LeaveManagementStatus.LEAVE_APPROVE
                    statusDesc = ChangeLanguageForText("Approved")
                Case LeaveManagementStatus.LEAVE_DECLINE
                    statusDesc = ChangeLanguageForText("Declined")
                Case LeaveManagementStatus.LEAVE_CANCEL
                    statusDesc = ChangeLanguageForText("Cancelled")
                Case Else
                    'LeaveManagementStatus.LEAVE_PENDING
                    statusDesc = ChangeLanguageForText("Pending")
            End Select

            Return statusDesc
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Duplicate IDs are removed, so each user is requested once per call. Each request carries
    ''' _approverID, which AddDeniedUser parses back from the reply's Id to check that the same
    ''' approver is still being edited.
    ''' </summary>
    Private Sub RequestDeniedUser(userIDs As Long())
        Try
            userIDs = userIDs.Distinct().ToArray

            For Each uID As Long In userIDs
                PLUGIN_HOST.RequestDeniedUser(uID, AddressOf AddDeniedUser, _approverID)
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Callback for a denied-user request; it may run off the UI thread, so the work is queued to
    ''' it after a disposal check. A reply whose Id differs from the current _approverID belongs to
    ''' an approver no longer being edited and is dropped. Otherwise the user is placed wherever the
    ''' approver record lists them. That can be the approver slot, the applicants list and the
    ''' notify list, so the same user can appear in more than one.
    ''' </summary>
    Private Sub AddDeniedUser(m As Message)
        Try
            If Me.IsDisposed Then Return

            Me.BeginInvoke(New MethodInvoker(
                           Sub()
                               Dim apID As Long = 0

                               ' If the Id does not parse, apID stays 0, so the reply only applies
                               ' while a new approver is being edited.
                               Long.TryParse(m.Id, apID)

                               If _approverID = apID Then
                                   Dim userID As Long = m.From.User
                                   Dim user As UserInfo = UserServices.GetUser(userID)
                                   If user IsNot Nothing Then
                                       Dim approver As LeaveApproverArgs = _leaveSettings.Approvers.Where(Function(a) a.ApproverID = apID).FirstOrDefault

                                       If approver IsNot Nothing Then
                                           'approver
                                           If approver.UserID = userID Then
                                               webLeave.Document.InvokeScript("clearapprover")
                                               webLeave.Document.InvokeScript("addapprovertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, "")})
                                           End If

                                           'user
                                           Dim departments As New List(Of String)
                                           Dim approvingUsers As New List(Of Long)
                                           ConvertApprovingUsers(approver.Users, departments, approvingUsers)

                                           ' Only positive IDs equal to the replying user count;
                                           ' department entries cannot match here.
                                           If approvingUsers IsNot Nothing AndAlso approvingUsers.Count > 0 AndAlso approvingUsers.Where(Function(u) u > 0 AndAlso u = userID).Count > 0 Then
                                               webLeave.Document.InvokeScript("addfollowertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, ""), String.Empty, String.Empty})
                                           End If

                                           'notify user
                                           departments = New List(Of String)
                                           approvingUsers = New List(Of Long)
                                           ConvertApprovingUsers(approver.NotifyUsers, departments, approvingUsers)

                                           If approvingUsers IsNot Nothing AndAlso approvingUsers.Count > 0 AndAlso approvingUsers.Where(Function(u) u > 0 AndAlso u = userID).Count > 0 Then
                                               webLeave.Document.InvokeScript("addfollowertolist", New String() {user.Name, user.UserId, UserServices.GetUserPhotoPath(user, ""), String.Empty, "-notifyuser"})
                                           End If

                                       End If
                                   End If
                               End If
                           End Sub))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Stores the page's filter selection, then reloads whichever report type was shown last.
    ''' Before any report has run, _reportType is Nothing, so the summary report is loaded.
    ''' </summary>
    Public Sub AdvancedSearch(ByVal sDate As Date, ByVal eDate As Date, ByVal leType As String, ByVal duration As Long, ByVal leStatus As Int16, ByVal followers As List(Of Long))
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
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only prepares the state for a detail report of one user; it loads nothing itself. The text
    ''' ID is converted to Long when added, so a non-numeric ID raises an error that is logged.
    ''' </summary>
    Public Sub ShowDetailReportByUser(ByVal uID As String)
        Try
            _reportType = "DR"
            _followerList = New List(Of Long)
            _followerList.Add(uID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Exports the last received report of the current type. Dates use ddMMMyyyy with the invariant
    ''' culture, so the month part of the file name is the English abbreviation in any UI culture.
    ''' Only a list that is Nothing shows the no-data message; an empty list still opens the save
    ''' dialog.
    ''' </summary>
    Public Sub ExportReport()
        Try
            Dim filePart As String = String.Format("_{0}_{1}", _startDate.ToString("ddMMMyyyy", CultureInfo.InvariantCulture), _endDate.ToString("ddMMMyyyy", CultureInfo.InvariantCulture))
            If _reportType = "DR" Then
                If _exportDetailReportList Is Nothing Then
                    MessageBox.Show(ChangeLanguageForText("There is no data to export"))
                    Return
                End If
                SaveReportFile(String.Format("DetailReport{0}.csv", filePart), _exportDetailReportList.ToArray)
            Else
                If _exportSummaryReportList Is Nothing Then
                    MessageBox.Show(ChangeLanguageForText("There is no data to export"))
                    Return
                End If
                SaveReportFile(String.Format("SummaryReport{0}.csv", filePart), _exportSummaryReportList.ToArray)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a target file and writes the rows as CSV through CSVImportExport. StreamWriter with
    ''' Encoding.UTF8 writes a byte-order mark, and False makes it overwrite an existing file. It
    ''' returns True after writing and False when the dialog is cancelled. After an exception it
    ''' returns False, the default value of Boolean.
    ''' </summary>
    Private Function SaveReportFile(ByVal fileName As String, ByVal reports As Object()) As Boolean
        Try
            Using saveReport As New SaveFileDialog
            saveReport.AddExtension = True
            saveReport.CheckPathExists = True
            saveReport.ValidateNames = True
            saveReport.ShowHelp = True

            saveReport.DefaultExt = "csv"
            saveReport.FileName = fileName
            saveReport.Filter = "CSV files(*.csv)|*.csv"
            If saveReport.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim csv As CSVImportExport = New CSVImportExport

                Using writer As New System.IO.StreamWriter(saveReport.FileName, False, System.Text.Encoding.UTF8)
                    writer.Write(csv.CsvFromDatatable(reports))
                End Using

                Return True
            Else
                Return False
            End If
            End Using
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Called from the page's back arrow through window.external. Closing raises FormClosed, which
    ''' detaches the shared event handlers.
    ''' </summary>
    Public Sub CloseMe()
        Try
            Me.Close()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page body's current HTML to the console output.
    ''' </summary>
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webLeave.Document.Body.InnerHtml)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
