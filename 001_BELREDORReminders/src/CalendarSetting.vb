' Shows and edits calendar settings in a WebBrowser page that the form builds itself, talking to
' the page through InvokeScript calls one way and a scripting object the other way. On Load it
' writes the page, injects the settings script and styles, subscribes to theme and message events,
' sends a request message for leave settings, then starts the page and fills the per-user tab from
' the local settings store. Settings replies are moved onto the UI thread, sorted by their cmd and
' leavemode attributes, cached locally and pushed into the page. The CalendarSettings field is
' shared state: the message handlers set it, and the display and edit loaders read it, so the edit
' view can only be filled after a reply has arrived. Event handlers are removed when the form
' closes.
Imports System.Windows.Forms
Imports System.Drawing
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports System.Net
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol

Public Class CalendarSetting
    Inherits frmBorder

    ''' <summary>
    ''' Becomes the page's ObjectForScripting, so the page's window.external calls reach this
    ''' object; it is built with a reference to this form.
    ''' </summary>
    Private _calendarScript As CalendarSettingsScriptHelper = New CalendarSettingsScriptHelper(Me)
    ''' <summary>
    ''' Stays Nothing until a settings reply has been processed. LoadCalendarSettings and
    ''' LoadEditCalendarSettings dereference it, so calling them earlier raises an exception that
    ''' their Catch blocks log.
    ''' </summary>
    Private CalendarSettings As CalendarSettings
    
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SetBackgroundColor()
    End Sub

    ''' <summary>
    ''' Applies the current theme's colours to the form through the base class. OnThemeChange calls
    ''' it again, so the form's colours follow later theme changes as well as the one at
    ''' construction.
    ''' </summary>
    Private Sub SetBackgroundColor()
        Try
            MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the edit view from the cached settings. A DeleteLeave of 0 is treated as unset and
    ''' replaced with 12, which matches the "1 Year" option of the cbodeleteleave select. The
    ''' replacement is written into the shared object, so later display loads also see 12.
    ''' </summary>
    Public Sub LoadEditCalendarSettings()
        Try
            If CalendarSettings.DeleteLeave = 0 Then CalendarSettings.DeleteLeave = 12
            webCalendar.Document.InvokeScript("editcalendarsettings", New String() _
                       {CalendarSettings.OfficeStartTime, Func.CBit(CalendarSettings.IsViewDepartmentLeaveOnly), _
                        CalendarSettings.DeleteLeave})
            'Non working days
            webCalendar.Document.InvokeScript("clearnonworkingday")

            ' The non-working-day state is cleared just before this loop, so opening the editor
            ' again does not keep days from an earlier load. Each day name goes to the script with
            ' a second argument of 0.
            For Each nwd In CalendarSettings.NonWorkingDays
                webCalendar.Document.InvokeScript("addnonworkingdayhtml", New String() {nwd, 0})
            Next

            'Holidays
            webCalendar.Document.InvokeScript("clearholidayrows")

            ' The holiday rows were cleared above for the same reason. Each stored HolidayDate is
            ' a string that is parsed with the culture from DATE_CONVERTOR before a row is built
            ' from it.
            If CalendarSettings.Holidays.Count > 0 Then
                For Each hld In CalendarSettings.Holidays
                    AddHoliDayRow(hld.Name, Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, hld.HolidayDate), hld.IsEveryYear)
                Next
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the four HTML fragments of one editable holiday row and hands them to the page's
    ''' addholidayrow script, which places them. The name and the localized Delete tooltip are
    ''' HTML-encoded because they go inside attribute values, so a quote in a holiday name cannot
    ''' end the attribute early.
    ''' </summary>
    Private Function AddHoliDayRow(name As String, dt As Date, isEveryYear As Boolean) As String
        Try
            ' The hidden-style text input holds the date in DisplayRomeDateOnlyFormat, and the
            ' span beside it shows ConvertDateToDisplay. For an every-year holiday the span shows
            ' only the month abbreviation and the two-digit day. For a one-off holiday it also
            ' shows a comma and the four-digit year.
            Dim dtTd As String = String.Format("<div class='holiday-date-box'><span>{1}</span><input class='holiday-date' type='text' onchange='javascript:onholidaydatechange(this);' value='{0}' /></div>", TaskActions.DisplayRomeDateOnlyFormat(dt), ConvertDateToDisplay(dt, isEveryYear))
            Dim nameTd As String = String.Format("<div class='hl-name'><input class='holiday-name' type='text' onkeyup='onkeyupholidayevent(this);' onfocus='onholidayfocus(this);' onblur='onholidayblur(this);' placeholder='Name...' value='{0}' /></div>", WebUtility.HtmlEncode(name))
            ' The checked attribute is written only for every-year holidays. An empty string
            ' leaves the checkbox unticked.
            Dim yearTd As String = String.Format("<label class='hl-every'><input type='checkbox' class='holiday-year' {0} onchange='onholidaycheckboxchange(this);' /><span class='noselect'>Every Year</span></label>", IIf(isEveryYear, "checked='checked'", ""))
            Dim delTd As String = String.Format("<span class='hl-del' title='{0}' onclick='removeholidayrow(this);'></span>", WebUtility.HtmlEncode(ModRemind.ChangeLanguageForText("Delete")))

            webCalendar.Document.InvokeScript("addholidayrow", New String() {dtTd, nameTd, yearTd, delTd})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Public entry for a blank holiday row. The row gets an empty name, today's date and the
    ''' one-off (not every-year) setting.
    ''' </summary>
    Public Function AddEmptyHoliDayRow() As String
        Try
            AddHoliDayRow(String.Empty, Now, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the page body as a string. The loading image is chosen per theme through
    ''' GetResourceImage and GetTemplateValue, and every image is embedded as a source string by
    ''' HtmlHelper, so the page needs no image files on disk.
    ''' </summary>
    Private Function GetHtml()
        Try
            Dim loadGif As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("load_20", "load_20_2"), ModRemind.GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
            Dim more_menu_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_16, "more_menu_16.png", True)
            Dim more_menu_b_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_b_16, "more_menu_b_16.png", True)
            Dim plus_icon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_icon, "plus_icon.png", True)
            Dim plus_icon_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_icon_b, "plus_icon_b.png", True)


            ' An XML literal with CDATA sections keeps the HTML from being parsed as XML, while
            ' the embedded expressions insert localized labels between the sections. The element
            ' ids here (office-start-time, holidays-rows, txticaladdress, follower and others) are
            ' what the injected script functions address. The retention select offers 3, 6, 12 and
            ' 24 months, the same values that LoadCalendarSettings maps to labels.
            Dim html = <html><![CDATA[
<div class="content-container">
  <div class="back-form" onclick="window.external.CloseMe();" title="]]><%= ModRemind.ChangeLanguageForText("Back to Calendar") %><![CDATA["><s></s></div>
  <div class="tab-container" id="tab-container">
    <ul id="ul-tab">
      <li id="li_my_settings" class="active" onclick="selectmenu('my_settings');">]]><%= ModRemind.ChangeLanguageForText("Settings") %><![CDATA[</li>
      <li id="li_calendar_settings" onclick="selectmenu('calendar_settings');">]]><%= ModRemind.ChangeLanguageForText("Admin") %><![CDATA[</li>
    </ul>
  </div>
  <div id="calendar_settings" class="content-body" style='display:none;'>
    <div id="calendar-display-view" class="calendar-display-view st-wrap">
      <div class="content-header">
        <span class="htitle">]]><%= ModRemind.ChangeLanguageForText("Admin Settings") %><![CDATA[</span>
        <span class="h-action"><span class="mgmt-btn ghost" onclick="javascript: editcalendar(this);"><i class="ico-pen"></i>]]><%= ModRemind.ChangeLanguageForText("Edit") %><![CDATA[</span></span>
      </div>
      <div class="st-card">
        <div class="kv"><span class="kv-k">]]><%= ModRemind.ChangeLanguageForText("Office Start Time On") %><![CDATA[</span><div id="office-start-time" class="kv-v val"></div></div>
        <div class="kv"><span class="kv-k">]]><%= ModRemind.ChangeLanguageForText("Non Working Days") %><![CDATA[</span><div id="non-working-days" class="kv-v"></div></div>
        <div class="card-sep"></div>
        <div class="ui toggle checkbox">
          <input type="checkbox" id="chkdisplayleaveview" disabled="disabled">
          <label>]]><%= ModRemind.ChangeLanguageForText("User can view his/her department leave only") %><![CDATA[</label>
        </div>
      </div>
      <div class="st-card">
        <div class="card-h"><i class="ico-maint"></i>]]><%= ModRemind.ChangeLanguageForText("Maintenance") %><![CDATA[</div>
        <div class="kv kv-flush"><span class="kv-k">]]><%= ModRemind.ChangeLanguageForText("Keep track of leave records for") %><![CDATA[</span><div id="lbldeleteleave" class="kv-v val">1 Year</div></div>
      </div>
      <div class="st-card">
        <div class="card-h"><i class="ico-holiday"></i>]]><%= ModRemind.ChangeLanguageForText("Holidays") %><![CDATA[</div>
        <div id="holidays-display" class="hd-grid"></div>
      </div>
    </div>
    <div id="calendar-detail-view" class="calendar-detail-view st-wrap" style="display:none;">
      <div class="content-header">
        <span class="htitle">]]><%= ModRemind.ChangeLanguageForText("Edit Calendar Settings") %><![CDATA[</span>
        <div class="buttons h-action">
          <img class="load" src="]]><%= loadGif %><![CDATA[">
          <input class="btn btn-xs btn-success" id="savecalendar" onclick="javascript: savecalendarsettings(this);" type="button" value="]]><%= ModRemind.ChangeLanguageForText("Save") %><![CDATA[">
          <input class="btn btn-xs btn-secondary" id="cancelcalendar" onclick="javascript: showdisplaycalendar();" type="button" value="]]><%= ModRemind.ChangeLanguageForText("Cancel") %><![CDATA[">
        </div>
      </div>
      <div class="st-card">
        <div class="kv"><span class="kv-k">]]><%= ModRemind.ChangeLanguageForText("Office Start Time On") %><![CDATA[</span><div class="kv-v"><span class="tm-field"><input id="txtcalendartime" type="text"></span></div></div>
        <div class="kv"><span class="kv-k">]]><%= ModRemind.ChangeLanguageForText("Non Working Days") %><![CDATA[</span><div class="kv-v">
          <ul id="ul-non-working-days" class="wk">
            <li><input type="checkbox" id="nwd-sun" value="Sunday"><label for="nwd-sun" title="Sunday">Sun</label></li>
            <li><input type="checkbox" id="nwd-mon" value="Monday"><label for="nwd-mon" title="Monday">Mon</label></li>
            <li><input type="checkbox" id="nwd-tue" value="Tuesday"><label for="nwd-tue" title="Tuesday">Tue</label></li>
            <li><input type="checkbox" id="nwd-wed" value="Wednesday"><label for="nwd-wed" title="Wednesday">Wed</label></li>
            <li><input type="checkbox" id="nwd-thu" value="Thursday"><label for="nwd-thu" title="Thursday">Thu</label></li>
            <li><input type="checkbox" id="nwd-fri" value="Friday"><label for="nwd-fri" title="Friday">Fri</label></li>
            <li><input type="checkbox" id="nwd-sat" value="Saturday"><label for="nwd-sat" title="Saturday">Sat</label></li>
          </ul>
        </div></div>
        <div class="card-sep"></div>
        <div class="ui toggle checkbox">
          <input type="checkbox" name="chkleaveview" id="chkleaveview">
          <label for="chkleaveview">]]><%= ModRemind.ChangeLanguageForText("User can view his/her department leave only") %><![CDATA[</label>
        </div>
      </div>
      <div class="st-card">
        <div class="card-h"><i class="ico-maint"></i>]]><%= ModRemind.ChangeLanguageForText("Maintenance") %><![CDATA[</div>
        <div class="kv kv-flush"><span class="kv-k">]]><%= ModRemind.ChangeLanguageForText("Keep track of leave records for") %><![CDATA[</span><div class="kv-v">
          <select id="cbodeleteleave" class="cbox sel-box">
            <option value="]]><%= CShort(3) %><![CDATA[">3 Months</option>
            <option value="]]><%= CShort(6) %><![CDATA[">6 Months</option>
            <option value="]]><%= CShort(12) %><![CDATA[">1 Year</option>
            <option value="]]><%= CShort(24) %><![CDATA[">2 Years</option>
          </select>
        </div></div>
      </div>
      <div class="st-card">
        <div class="card-h"><i class="ico-holiday"></i>]]><%= ModRemind.ChangeLanguageForText("Holidays") %><![CDATA[</div>
        <div id="holidays-rows"></div>
        <span class="add-pill" onclick="javascript: addholidayfromlink();"><span class="plus"></span>]]><%= ModRemind.ChangeLanguageForText("Add") %><![CDATA[</span>
      </div>
    </div>
  </div>
  <div id="my_settings" class="content-body">
    <div class="st-wrap">
      <div class="content-header">
        <span class="htitle">]]><%= ModRemind.ChangeLanguageForText("Settings") %><![CDATA[</span>
        <div class="buttons h-action">
          <input class="btn btn-xs btn-success" id="savecalendar" onclick="javascript: savemysettings(this, ']]><%= ModRemind.ChangeLanguageForText("Saved") %><![CDATA[');" type="button" value="]]><%= ModRemind.ChangeLanguageForText("Save") %><![CDATA[">
          <input class="btn btn-xs btn-secondary" id="cancelcalendar" onclick="window.external.CloseMe();" type="button" value="]]><%= ModRemind.ChangeLanguageForText("Cancel") %><![CDATA[">
        </div>
      </div>
      <div class="st-card">
        <div class="card-h"><i class="ico-integrate"></i>]]><%= ModRemind.ChangeLanguageForText("Integrate Calendar") %><![CDATA[</div>
        <span class="acap">]]><%= ModRemind.ChangeLanguageForText("iCal Address") %><![CDATA[</span>
        <div class="ical"><span class="ical-field"><input id="txticaladdress" type="text" readonly="readonly"><span class="ical-copy" title="]]><%= ModRemind.ChangeLanguageForText("Copy to clipboard") %><![CDATA[" onclick="copytoclipboard(']]><%= ModRemind.ChangeLanguageForText("Copied to clipboard") %><![CDATA[');"></span></span><span class="btn-reset" onclick="javascript: reseturl();"><i></i>]]><%= ModRemind.ChangeLanguageForText("Reset") %><![CDATA[</span></div>
        <div class="info">
          ]]><%= ModRemind.ChangeLanguageForText("Use this address to access the below selected calendar events from other applications.") %><![CDATA[<br />
          ]]><%= ModRemind.ChangeLanguageForText("You can reset this address any time to make the current one invalid.") %><![CDATA[
        </div>
        <div class="card-sep"></div>
        <ul class="ul-events">
          <li><input type="checkbox" id="chktask" /><label for="chktask">]]><%= ModRemind.ChangeLanguageForText("Tasks") %><![CDATA[</label></li>
          <li><input type="checkbox" id="chkmeeting" /><label for="chkmeeting">]]><%= ModRemind.ChangeLanguageForText("Meeting") %><![CDATA[</label></li>
          <li><input type="checkbox" id="chkreminder" /><label for="chkreminder">]]><%= ModRemind.ChangeLanguageForText("Reminder") %><![CDATA[</label></li>
          <li><input type="checkbox" id="chkleave" /><label for="chkleave">]]><%= ModRemind.ChangeLanguageForText("Leave") %><![CDATA[</label></li>
        </ul>
      </div>
      <div class="st-card">
        <div class="card-h"><i class="ico-leave"></i>]]><%= ModRemind.ChangeLanguageForText("Leave") %><![CDATA[</div>
        <div class="ui toggle checkbox">
          <input name="chkleaveacceptnotify" id="chkleaveacceptnotify" type="checkbox">
          <label for="chkleaveacceptnotify">]]><%= ModRemind.ChangeLanguageForText("Allow Visibility of Leave Requests Before Approval") %><![CDATA[</label>
        </div>
        <div id='row-departments'>
          <div class="card-sep"></div>
          <label id='lblattendees' class='dep-cap'>]]><%= ModRemind.ChangeLanguageForText("Select applicable departments (Only selected department users's leave can be synced)") %><![CDATA[</label>
          <div class='control-box dep-box' onclick="document.getElementById('fsearch').focus();">
            <ul id='follower' class='search-user followers lfollowers'>
              <li class='noborder'>
                <input class='search-input' id='fsearch' tabindex='7' onkeyup='javascript: searchfollowers(this, event);' onkeydown='javascript: selectfollower(this, event);' ondblclick='javascript: dblclickfocus(this.parentElement.parentElement);' onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'>
                <input disabled='disabled' class='search-suggestion' id='fsuggestion' type='text'>
                <div id='follower-search-list'></div>
              </li>
            </ul>
          </div>
        </div>
      </div>
       
      <div id="calendarContainer" class="st-card">
        <label id='lblcalendar' class="acap">Month Calendar</label>
        <select id="calendarType" class="cbox sel-box" name="calendarType">
          <option value="gregorian">Gregorian Calendar</option>
          <option value="persian" selected>Persian Calendar</option>
        </select>
      </div>
    </div>
    <div id="tooltip" class="tooltip"></div>
  
  </div>
 
  
 
</div>
           ]]></html>

            ' Value joins the text of all CDATA sections and embedded strings without the html
            ' wrapper element. The result is the raw markup that BrowserControlDocumentWrite
            ' places inside its own body tag.
            Return html.Value
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Formats with the current culture's month abbreviation. The year is dropped for recurring
    ''' holidays because it does not apply to them.
    ''' </summary>
    Public Function ConvertDateToDisplay(dt As Date, isEveryYear As Boolean) As String
        Try
            If isEveryYear Then
                Return dt.ToString("MMM dd")
            Else
                Return dt.ToString("MMM dd, yyyy")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Fills the read-only display view from the cached settings. Non-working days are joined with
    ''' ", " into one string. Each holiday is sent as its name, month abbreviation, day, year, and
    ''' every-year flag, and the year is empty when the holiday recurs.
    ''' </summary>
    Private Sub LoadCalendarSettings()
        Try
            Dim keepLeave As String

            ' Only 3, 6 and 24 get their own labels. Every other value, including 12 and an unset
            ' 0, shows "1 Year". For example, 24 shows "2 Years" and 18 shows "1 Year".
            Select Case CalendarSettings.DeleteLeave
                Case 3
                    keepLeave = "3 Months"
                Case 6
                    keepLeave = "6 Months"
                Case 24
                    keepLeave = "2 Years"
                Case Else
                    keepLeave = "1 Year"
            End Select
            webCalendar.Document.InvokeScript("updatedisplaycalendar", New String() _
                                                         {CalendarSettings.OfficeStartTime, String.Join(", ", CalendarSettings.NonWorkingDays), _
                                                          Func.CBit(CalendarSettings.IsViewDepartmentLeaveOnly), keepLeave})
            'clear holidaylist first
            webCalendar.Document.InvokeScript("cleardisplayholiday")
            ' Reused for each holiday in the loop below.
            Dim holidaydt As Date

            If CalendarSettings.Holidays.Count > 0 Then
                For Each hld In CalendarSettings.Holidays
                    holidaydt = Modcommon.ConvertDateString(ModRemind.DATE_CONVERTOR.GetCultureInfo, hld.HolidayDate)
                    webCalendar.Document.InvokeScript("adddisplayholiday", New String() _
                                                              {hld.Name, _
                                                               holidaydt.ToString("MMM"), holidaydt.ToString("dd"), _
                                                               If(hld.IsEveryYear, String.Empty, holidaydt.ToString("yyyy")), Func.CBit(hld.IsEveryYear)})
                Next
            End If

            ' The toggledepartments script is called with 0 only when settings restrict users to
            ' their own department's leave and the current user is not a manager for all.
            If CalendarSettings.IsViewDepartmentLeaveOnly AndAlso Not ModRemind.PHost.IsAmManagerForAll() Then
                webCalendar.Document.InvokeScript("toggledepartments", New String() {0})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PrintTask()
        ' Writes the page's current body markup to the console output.
        Console.WriteLine(webCalendar.Document.Body.InnerHtml)
    End Sub

    ''' <summary>
    ''' Handles the reply to adding calendar settings. The page is switched back to its display view
    ''' first. The body is then read directly as CalendarSettings, not wrapped in LeaveSettings as
    ''' in ProcessCalendarSettings, and it is shown without being written to the local store.
    ''' </summary>
    Public Sub ProcessAddCalendarSettings(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            webCalendar.Document.InvokeScript("showdisplaycalendar")
            CalendarSettings = ModRemind.ToClassObject(Of CalendarSettings)(msg.Body)
            LoadCalendarSettings()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. The document must exist before styles and script are injected. Handlers
    ''' are attached before the request goes out, so the reply is not missed. Init calls
    ''' documentinit, which the injected script defines, so Init must run after AssignStyleSheet.
    ''' </summary>
    Private Sub CalendarSetting_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            BrowserControlDocumentWrite()
            AssignStyleSheet()
            AddHandlers()
            RequestCalendarSettings()
            Init()
            HideTabContainer()
            LoadMySettings()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Init()
        Try
            ' documentinit is defined by the script that AssignStyleSheet injects, so this call
            ' fails if that injection has not run.
            webCalendar.Document.InvokeScript("documentinit")
            ' The 500 by 500 minimum size keeps the settings page from being squeezed below a
            ' usable size.
            Me.MinimumSize = New System.Drawing.Size(500, 500)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both events are reached through type names, not an instance, so they outlive this form.
    ''' RemoveHandlers must detach them on close, or a closed form would keep receiving theme
    ''' changes and messages.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler CalendarSettingsEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            ' In VB, AddressOf on the same method of the same instance produces a delegate equal
            ' to the one added, so this removes the original subscription.
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler CalendarSettingsEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            ' Appends another stylesheet at the end and resets the body classes. Later sheets
            ' override earlier rules of equal specificity, so the newest theme styles win.
            AppendStyleSheet(webCalendar)
            SetBackgroundColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the leave settings by sending a message with cmd LEAVE and leavemode SETTINGS,
    ''' carrying the last stored sync date. The reply comes back through
    ''' CalendarSettingsEventHandlers.MessageReceived.
    ''' </summary>
    Public Sub RequestCalendarSettings()
        Try
            Dim settingList = New OTSettings().GetSettingValues(ModRemind.OTDB, {"leave_sync_date", "calendar_settings"})
            Dim syncLeaveDate = settingList.Where(Function(s) s.Type = "leave_sync_date").Select(Function(s) s.Value).FirstOrDefault
            Dim calendarSettingValue = settingList.Where(Function(s) s.Type = "calendar_settings").Select(Function(s) s.Value).FirstOrDefault
            ' The sync date is cleared when no calendar settings are cached.
            ' ProcessCalendarSettings falls back to the cached value when a reply body is empty,
            ' so a sync date without a cached copy would leave nothing to fall back to.
            If String.IsNullOrEmpty(calendarSettingValue) Then syncLeaveDate = String.Empty

            ' The message gets a fresh unique id and comes from the current user's JKey.
            Dim msg As New BELREDOR.Packet.protocol.client.Message With {.Type = MessageType.NORMAL}
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.From = BELREDOR.User.UserServices.GetCurrentUser.JKey
            msg.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            msg.SetAttribute("cmd", Commands.CAD.LEAVE)
            msg.SetAttribute("pluginid", ModRemind.PLUGIN_ID)
            msg.SetAttribute("leavemode", "SETTINGS")
            msg.SetAttribute("syncdate", syncLeaveDate)
            BELREDOR.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    '----------------------------------------------------------------------
    Private Sub OnThreadMessageReceived(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            ' BeginInvoke needs a window handle, so messages arriving before the form is created
            ' or after it is gone are dropped.
            If Not Me.Created Then Exit Sub
            ' Queues the handling on the form's UI thread and returns at once. The WebBrowser and
            ' its document may only be used from that thread.
            Me.BeginInvoke(DirectCast(Sub() OnMessageReceived(msg), MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a SETTINGS reply. The sync date is stored as it arrived, even when empty. A
    ''' non-empty body replaces the cached calendar_settings, and an empty body means the cached
    ''' copy is used. The calendar part is then taken from the LeaveSettings object.
    ''' </summary>
    Private Sub ProcessCalendarSettings(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim syncleavedate As String = msg.GetAttribute("syncdate")
            Dim sett As New OTSettings()
            sett.AddSetting(ModRemind.OTDB, "leave_sync_date", syncleavedate)
            Dim calsettings As String = msg.Body
            If String.IsNullOrEmpty(calsettings) Then
                calsettings = sett.GetSettingValue(ModRemind.OTDB, "calendar_settings")
            Else
                sett.AddSetting(ModRemind.OTDB, "calendar_settings", calsettings)
            End If
            CalendarSettings = ModRemind.ToClassObject(Of LeaveSettings)(calsettings).Calendar
            ' When the settings carry no Calendar part, the field is left Nothing and the display
            ' is not refreshed.
            If CalendarSettings Is Nothing Then Exit Sub
            LoadCalendarSettings()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes incoming messages. Only the LeaveCalendar command is handled, and within it only the
    ''' SETTINGS and ADDCALENDARSETTINGS modes; any other message is ignored.
    ''' </summary>
    Public Sub OnMessageReceived(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim cad As Commands.CAD
            ' The cmd attribute string is converted to the enum as a number. A non-numeric value
            ' throws and is logged. A missing attribute leaves cad at the enum's zero value.
            If msg.HasAttribute("cmd") Then cad = CType(msg.GetAttribute("cmd"), Commands.CAD)

            Select Case cad
                Case Commands.CAD.LeaveCalendar
                    Select Case msg.GetAttribute("leavemode")
                        Case "SETTINGS"
                            ProcessCalendarSettings(msg)
                        Case "ADDCALENDARSETTINGS"
                            ProcessAddCalendarSettings(msg)
                    End Select
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the base calendar CSS at index 0, so it sits before every later sheet. The settings
    ''' script is appended to the head as a script element so that its functions exist for the
    ''' InvokeScript calls that follow. The theme sheet is then appended last.
    ''' </summary>
    Private Sub AssignStyleSheet()
        Try
            Dim newSS As mshtml.IHTMLStyleSheet2 = DirectCast(webCalendar.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0)
            newSS.cssText = HtmlHelperCalendarSettings.GetCalendarStyles

            Dim headTag = webCalendar.Document.GetElementsByTagName("head")(0)
            Dim script = webCalendar.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = script.DomElement
            element.text = HtmlHelperCalendarSettings.GetCalendarSettingsJS
            headTag.AppendChild(script)

            AppendStyleSheet(webCalendar)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Guards against a disposed browser or a missing document, because theme changes can arrive at
    ''' any time.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try
            If wBrowser.IsDisposed Then Exit Sub
            If wBrowser.Document Is Nothing Then Exit Sub
            Me.SetBodyClassName()

            Dim doc As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
            ' Passing the current sheet count as the index inserts the new sheet after all
            ' existing ones.
            Dim newSS As mshtml.IHTMLStyleSheet2 = doc.createStyleSheet("", doc.styleSheets.length)

            Dim allStyles As String = HtmlHelperCalendarSettings.GetSlimScrollBarCSS
            ' In dark theme the order is the leave dark CSS, the shared dark CSS, then the
            ' scrollbar CSS. In light theme only the scrollbar CSS is set.
            If Template.IS_DARK_THEME Then allStyles = HtmlHelperCalendarSettings.GetLeaveDarkThemeCss + vbCrLf + HtmlHelper.GetRomeDarkThemeCss & vbCrLf & allStyles

            'set css
            newSS.cssText = allStyles
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the body class list from three independent flags. A form in dark theme, hosted inside
    ''' another control, viewed by a manager gets "dark-theme child manager". A light, top-level,
    ''' non-manager form gets an empty string. The leading space left when dark theme is off is
    ''' harmless in a class list.
    ''' </summary>
    Private Sub SetBodyClassName()
        Try
            Dim classNames As String = String.Empty
            If Template.IS_DARK_THEME Then classNames = "dark-theme"
            If Not Me.TopLevel Then classNames &= " child"

            If ModRemind.PHost.IsAmManagerForAll Then classNames &= " manager"
            webCalendar.Document.InvokeScript("setbodyclassname", New String() {classNames})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page only when the browser has no document yet, so a repeated call does not
    ''' rewrite it. The scripting object is likewise attached only once.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webCalendar.Document Is Nothing Then
                Dim str As String = String.Format("<html><body>{0}</body></html>", GetHtml())
                webCalendar.Navigate("about:blank")
                ' The blank page supplies a document, and the page is written straight into it;
                ' without this the script injection and InvokeScript calls later in Load would not
                ' find the page's elements.
                webCalendar.Document.Write(str)
            End If

            If webCalendar.ObjectForScripting Is Nothing Then webCalendar.ObjectForScripting = _calendarScript
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For users who are not managers for all, the tab bar is hidden, which leaves them on the
    ''' my_settings tab. That tab is the active one in the markup, while the admin tab starts
    ''' hidden.
    ''' </summary>
    Private Sub HideTabContainer()
        Try
            If Not ModRemind.PHost.IsAmManagerForAll Then webCalendar.Document.InvokeScript("hidetabcontainer")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public close entry. The page's Back and Cancel controls call window.external.CloseMe, and
    ''' the scripting object was built with this form.
    ''' </summary>
    Public Sub CloseMe()
        Try
            Me.Close()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the shared event handlers so that nothing reaches this form after it closes.
    ''' </summary>
    Private Sub CalendarSetting_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandlers()
    End Sub

#Region "My Settings"

    ''' <summary>
    ''' Fills the per-user tab. The calendar type chooser is shown only for Persian language. Stored
    ''' user_calendars JSON is read from the local settings store, and a new settings object is used
    ''' when nothing is stored or the stored value cannot be read.
    ''' </summary>
    Private Sub LoadMySettings()
        Try
            If ModRemind.IsPersianLanguage Then
                webCalendar.Document.InvokeScript("showCalendarOptions")
            Else
                webCalendar.Document.InvokeScript("hideCalendarOptions")
            End If

            Dim ucal = New OTSettings().GetSettingValue(ModRemind.OTDB, "user_calendars")
            Dim ucalSetting As UserCalendarSettings = Nothing
            If Not String.IsNullOrEmpty(ucal) Then ucalSetting = ModRemind.ToClassObject(Of UserCalendarSettings)(ucal)
            If ucalSetting Is Nothing Then ucalSetting = New UserCalendarSettings

            ' An empty iCal URL is taken as first use. A URL is fetched, defaults are set, and
            ' everything is saved at once, so the next load finds a URL and skips this block.
            If String.IsNullOrEmpty(ucalSetting.ICal.URL) Then
                'get ical url & default values
                ucalSetting.ICal.URL = ReminderActions.GetICalUrl
                ' Four event codes are enabled by default.
                ucalSetting.ICal.Events = New String() {"TA", "ME", "RE", "LE"}
                ucalSetting.ICal.LeaveAcceptNotify = True
                ' The integer -1 is converted to the string "-1" here. The department loop below
                ' checks for that string and treats it as all departments.
                ucalSetting.Departments = New String() {-1}
                ucalSetting.CalendarType = "persian"
                ReminderActions.SaveMySettings(ucalSetting.ICal.URL, ucalSetting.ICal.Events, ucalSetting.Departments, ucalSetting.ICal.LeaveAcceptNotify, ucalSetting.CalendarType)
            End If

            ' The server prefix and the stored URL are joined with no separator, so the stored URL
            ' must supply any leading slash.
            Dim icalUrl As String = String.Format("{0}{1}", ModRemind.PHost.GetServerIpPort, ucalSetting.ICal.URL)
            Dim calendarEvent As String = String.Empty
            ' Events reach the page as one string joined with "||". For example, the defaults
            ' become "TA||ME||RE||LE". A Nothing list sends an empty string.
            If ucalSetting.ICal.Events IsNot Nothing Then calendarEvent = String.Join("||", ucalSetting.ICal.Events)

            If ucalSetting.CalendarType IsNot Nothing Then
                webCalendar.Document.InvokeScript("updatecalendartype", {ucalSetting.CalendarType})
            End If

            webCalendar.Document.InvokeScript("loadicalsettings", New String() _
                     {icalUrl, calendarEvent, Func.CBit(ucalSetting.ICal.LeaveAcceptNotify)})

            ' A "-1" entry adds a single localized "ALL Departments" item and stops the loop, so
            ' entries after it are not shown. Any other entry is added with its own value as both
            ' label and id.
            If ucalSetting.Departments IsNot Nothing AndAlso ucalSetting.Departments.Count > 0 Then
                For Each dep In ucalSetting.Departments
                    If dep = "-1" Then
                        webCalendar.Document.InvokeScript("addfollowertolist", New String() {ModRemind.ChangeLanguageForText("ALL Departments"), "-1"})
                        Exit For
                    Else
                        webCalendar.Document.InvokeScript("addfollowertolist", New String() {dep, dep})
                    End If
                Next
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
