' Drives a calendar settings window whose interface is an HTML page inside the webCalendar browser
' control. On load the page markup is written into the browser, the stylesheet and script are
' injected, message handlers are attached, and the settings are requested from the server. Data
' moves into the page only through InvokeScript calls to script functions. The page calls back
' through the scripting helper in _calendarScript. Server replies arrive on the
' CalendarSettingsEventHandlers.MessageReceived event and are marshalled to the UI thread. They
' are then dispatched by leave mode and rendered by LoadCalendarSettings from the shared
' CalendarSettings field.
Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Common.Commands
Imports BELREDOR.User
Imports BELREDOR.Plugin

Public Class CalendarSetting : Inherits BELREDOR.Plugin.frmBorder

  ''' <summary>
  ''' The helper gets a reference to this form and becomes the browser's ObjectForScripting, so page
  ''' calls to window.external land on it.
  ''' </summary>
  Private _calendarScript As New CalendarSettingsScriptHelper(Me)
  ''' <summary>
  ''' Holds Nothing until the first settings reply is parsed. The display and edit loaders read it
  ''' directly, so calling them earlier ends in a logged exception.
  ''' </summary>
  Private CalendarSettings As BELREDOR.Plugin.CalendarSettings

  Public Sub New()
    InitializeComponent()
    SetBackgroundColor()
  End Sub

  ''' <summary>
  ''' Runs from the constructor and again on every theme change, so the window frame follows the
  ''' current theme colours.
  ''' </summary>
  Private Sub SetBackgroundColor()
    Try
      Me.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Fills the edit view from CalendarSettings. A stored DeleteLeave of 0 is rewritten to 12 on the
  ''' shared object, which matches the "1 Year" fallback the display view shows for unknown values.
  ''' </summary>
  Public Sub LoadEditCalendarSettings()
    Try
      If CalendarSettings.DeleteLeave = 0 Then CalendarSettings.DeleteLeave = 12
      webCalendar.Document.InvokeScript("editcalendarsettings", New String() {CalendarSettings.OfficeStartTime, Func.CBit(CalendarSettings.IsViewDepartmentLeaveOnly), CalendarSettings.DeleteLeave})
      ' The non-working day list and the holiday table are cleared before they are refilled, so
      ' calling this twice does not duplicate entries.
      webCalendar.Document.InvokeScript("clearnonworkingday")
      For Each d As String In CalendarSettings.NonWorkingDays
        ' Passes 0 as the second argument, while the day links in the page's popover pass 1.
        webCalendar.Document.InvokeScript("addnonworkingdayhtml", New String() {d, CType(0, String)})
      Next
      webCalendar.Document.InvokeScript("clearholidayrows")
      If CalendarSettings.Holidays.Count > 0 Then
        For Each g In CalendarSettings.Holidays
          AddHoliDayRow(g.Name, ConvertDateString(DATE_CONVERTOR.GetCultureInfo, g.HolidayDate), g.IsEveryYear)
        Next
      End If
      ' A blank row, dated now and not yearly, is always added last, so the edit table has an
      ' empty line for a new holiday even when none exist.
      AddEmptyHoliDayRow()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the four cell snippets of one editable holiday row and hands them to the page's
  ''' addholidayrow script. The date appears twice: as display text in the span, and as the editable
  ''' value in the text input.
  ''' </summary>
  Private Function AddHoliDayRow(name As String, dt As DateTime, isEveryYear As Boolean) As String
    Try
      Dim btnRemoveNormPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png", True)
      Dim btnRemoveRedPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png", True)
      Dim datetxt As String = $"<div class='holiday-date-box'><span>{ConvertDateToDisplay(dt, isEveryYear)}</span><input class='holiday-date' type='text' onchange='javascript:onholidaydatechange(this);' value='{TaskActions.DisplayRomeDateOnlyFormat(dt)}' /></div>"
      ' The name is HTML-encoded because it is placed inside a single-quoted value attribute.
      Dim nametxt As String = $"<input class='holiday-name' type='text' onkeyup='onkeyupholidayevent(this);' placeholder='Name...' value='{System.Net.WebUtility.HtmlEncode(name)}' />"
      Dim isEveryYeartxt As String = $"<label><input type='checkbox' class='holiday-year' {IIf(isEveryYear, "checked='checked'", "")} onchange='onholidaycheckboxchange(this);' /><span class='noselect'>Every Year</span></label>"
      Dim deletetxt As String = $"<img class='cursor-p' src='{btnRemoveNormPath}' onclick='removeholidayrow(this);' onmouseover='changetrashicon(this)' onmouseout='changetrashicon(this)' />"
      webCalendar.Document.InvokeScript("addholidayrow", New String() {datetxt, nametxt, isEveryYeartxt, deletetxt})
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Any failure is logged and swallowed, so the caller continues without the blank row.
  ''' </summary>
  Public Function AddEmptyHoliDayRow() As String
    Try
      AddHoliDayRow(String.Empty, Now, False)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Builds the page markup as an XML literal of alternating CDATA blocks and embedded expressions.
  ''' Because h.Value concatenates the text content, the result is the raw HTML string with the
  ''' localized captions and image paths spliced in, and it is never parsed as XML.
  ''' </summary>
  Private Function GetHtml()
    Try
      ' The loading animation is chosen through ModRemind by template, while the other images come
      ' straight from the project resources.
      Dim imgLoad As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("load_20", "load_20_2"), ModRemind.GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
      Dim moreMenuNoramlPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_16, "more_menu_16.png", True)
      Dim moreMenuBluePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more_menu_b_16, "more_menu_b_16.png", True)
      Dim plusNormPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_icon, "plus_icon.png", True)
      Dim plusBluePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_icon_b, "plus_icon_b.png", True)
      Dim arrowBackPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back3.png", True)
      Dim arrowBluePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3_blue, "arrow_back3_blue.png", True)
      Dim copyGrayPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.copy_22_g, "copy_22_g.png", True)
      Dim copyBluePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.copy_22_b, "copy_22_b.png", True)

      Dim h As XElement = <html><![CDATA[
<div class="content-container">
  <div class="back-form"><img src="]]><%= arrowBackPath %><![CDATA[" onmouseover="changebackarrow(this);" onmouseout="changebackarrow(this);" onclick="window.external.CloseMe();" title="]]><%= ChangeLanguageForText("Back to Calendar") %><![CDATA[" /></div>
  <div class="tab-container" id="tab-container">
    <ul id="ul-tab">
      <li id="li_my_settings" class="active" onclick="selectmenu('my_settings');">]]><%= ChangeLanguageForText("Settings") %><![CDATA[</li>
      <li id="li_calendar_settings" onclick="selectmenu('calendar_settings');">]]><%= ChangeLanguageForText("Admin") %><![CDATA[</li>
    </ul>
  </div>
  <div id="calendar_settings" class="content-body" style='display:none;'>
    <div id="calendar-display-view" class="calendar-display-view">
      <div class="content-header float-left same-line">]]><%= ChangeLanguageForText("Admin Settings") %><![CDATA[</div>
      <div class="input-row edit-row p-top-20 float-left pl-20 same-line" onclick="javascript: editcalendar(this);">]]><%= ChangeLanguageForText("Edit") %><![CDATA[</div>
      <div class="input-row">
        <label class="caption calendar-caption">]]><%= ChangeLanguageForText("Office Start Time On") %><![CDATA[</label>
        <label id ='office-start-time' class="caption caption-bold caption-w"></label>
      </div>
      <div class="input-row">
        <label class="caption calendar-caption">]]><%= ChangeLanguageForText("Non Working Days") %><![CDATA[</label>
        <label id ='non-working-days' class="caption caption-bold caption-w"></label>
      </div>
      <div class="input-row p-top-4">
        <div class="ui toggle checkbox ">
          <input type="checkbox" id="chkdisplayleaveview" disabled="disabled">
          <label>]]><%= ChangeLanguageForText("User can view his/her department leave only") %><![CDATA[</label>
        </div>
      </div>
      <div class="input-row p-top-20">
        <label class="caption caption-bold caption-bold-700 p-bottom-10">]]><%= ChangeLanguageForText("Maintenance") %><![CDATA[</label><br>
        <div class="input-row">
          <label class="caption calendar-caption caption-200">]]><%= ChangeLanguageForText("Keep track of leave records for") %><![CDATA[</label>
          <label id="lbldeleteleave" class="caption caption-bold caption-w">1 Year</label>
        </div>
      </div>
      <div class="input-row p-top-10">
        <label class="caption caption-bold caption-bold-700 p-bottom-10">]]><%= ChangeLanguageForText("Holidays") %><![CDATA[</label><br />
        <table id = "holidays-display-table" cellspacing="0" cellpadding="10">
          <tbody>
          </tbody>
        </table>
      </div>
    </div>
    <div id="calendar-detail-view" class="calendar-detail-view" style="display:none;">
      <div class="content-header float-left same-line">]]><%= ChangeLanguageForText("Edit Calendar Settings") %><![CDATA[</div>
      <div class="input-row buttons p-top-10 pr-20 float-right same-line">
        <img class="load" src="]]><%= imgLoad %><![CDATA[">
        <input class="btn btn-xs btn-success pull-right" id="savecalendar" onclick="javascript: savecalendarsettings(this);" type="button" value="]]><%= ChangeLanguageForText("Save") %><![CDATA[">
        <input class="btn btn-xs btn-secondary pull-right ml-5" id="cancelcalendar" onclick="javascript: showdisplaycalendar();" type="button" value="]]><%= ChangeLanguageForText("Cancel") %><![CDATA[">
      </div>
      <div class="input-row">
        <label class="caption">]]><%= ChangeLanguageForText("Office Start Time On") %><![CDATA[</label>
        <input class="text-input" id="txtcalendartime" type="text">
      </div>
      <div class="non-working-days-container input-row">
        <label class="caption">]]><%= ChangeLanguageForText("Non Working Days") %><![CDATA[</label>
        <div class="non-working-days-box">
          <ul id='ul-non-working-days' class="non-working-days" onclick='javascript: showackusers("nonworkingday", 25); selectnonworkingdays();'>
            <li class="noborder">
              <input class="add-non-working-day" id="addnonworkingday" onkeyup="javascript: onnonworkingdaykeyup(this, event);" onkeypress="onnonworkingdaykeypress(this, event)" onkeydown="onnonworkingdaykeydown(this, event)" type="text">
            </li>
          </ul>
          <div class="popover-container">
            <div class="popover" id="au_nonworkingday" style="display: none;">
              <div class="popover-content">
                <ul class="popover-list">
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Sunday", 1);'>Sunday</a></li>
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Monday", 1);'>Monday</a></li>
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Tuesday", 1);'>Tuesday</a></li>
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Wednesday", 1);'>Wednesday</a></li>
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Thursday", 1);'>Thursday</a></li>
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Friday", 1);'>Friday</a></li>
                  <li class="popover-item"><a href='javascript:addnonworkingdayhtml("Saturday", 1);'>Saturday</a></li>
                </ul>
              </div>
            </div>
          </div>
        </div>
      </div>
      <div class="input-row p-top-4">
        <div class="ui toggle checkbox">
          <input type="checkbox" name="chkleaveview" id="chkleaveview">
          <label for="chkleaveview">]]><%= ChangeLanguageForText("User can view his/her department leave only") %><![CDATA[</label>
        </div>
      </div>
      <div class="input-row p-top-20 w-100">
        <label class="caption caption-bold caption-bold-700 p-bottom-10">]]><%= ChangeLanguageForText("Maintenance") %><![CDATA[</label><br>
        <div class="input-row">
          <label class="caption caption-200">]]><%= ChangeLanguageForText("Keep track of leave records for") %><![CDATA[</label>
          <select id="cbodeleteleave" class="cbox" style="min-width:110px;">
            <option value="]]><%= CShort(3) %><![CDATA[">3 Months</option>
            <option value="]]><%= CShort(6) %><![CDATA[">6 Months</option>
            <option value="]]><%= CShort(12) %><![CDATA[">1 Year</option>
            <option value="]]><%= CShort(24) %><![CDATA[">2 Years</option>
          </select>
        </div>
      </div>
      <div class="input-row p-top-10 w-100">
        <label class="caption caption-bold caption-bold-700 p-bottom-10">]]><%= ChangeLanguageForText("Holidays") %><![CDATA[</label><br />
        <div class="holidays p-top-10 pr-20 w-100" id="holidays">
          <div class="holidays-container">
            <table id = "holidays-table" cellspacing="0" cellpadding="5" class="w-100">
              <tbody>
              </tbody>
            </table>
          </div>
        </div>
      </div>
    </div>
  </div>
  <div id="my_settings" class="content-body">
    <div class="content-header float-left same-line">]]><%= ChangeLanguageForText("Settings") %><![CDATA[</div>
    <div class="input-row buttons p-top-10 pr-20 float-right same-line">
      <input class="btn btn-xs btn-success pull-right" id="savecalendar" onclick="javascript: savemysettings(this, ']]><%= ChangeLanguageForText("Saved") %><![CDATA[');" type="button" value="]]><%= ChangeLanguageForText("Save") %><![CDATA[">
      <input class="btn btn-xs btn-secondary pull-right ml-5" id="cancelcalendar" onclick="window.external.CloseMe();" type="button" value="]]><%= ChangeLanguageForText("Cancel") %><![CDATA[">
    </div>
    <div class="input-row">
      <span class="caption caption-bold">]]><%= ChangeLanguageForText("Integrate Calendar") %><![CDATA[</span>
      <div class="integrate-calendar">
        <div class="input-row">
          <label class="caption p-top-4">]]><%= ChangeLanguageForText("iCal Address") %><![CDATA[</label>
          <input class="text-input input-max-width" id="txticaladdress" type="text" readonly="readonly">
          <img class="copy-clipboard" src="]]><%= copyGrayPath %><![CDATA[" title="]]><%= ChangeLanguageForText("Copy to clipboard") %><![CDATA[" onmouseover="changecopyclipboardicon(this)" onmouseout="changecopyclipboardicon(this)" onclick="copytoclipboard(']]><%= ChangeLanguageForText("Copied to clipboard") %><![CDATA[');"  />
          <br />
          <div class="info">
            ]]><%= ChangeLanguageForText("Use this address to access the below selected calendar events from other applications.") %><![CDATA[<br />
            ]]><%= ChangeLanguageForText("You can reset this address any time to make the current one invalid.") %><![CDATA[
          </div>
          <div class="input-row edit-row" onclick="javascript: reseturl();">]]><%= ChangeLanguageForText("Reset") %><![CDATA[</div>
          <ul class="ul-events">
            <li><input type="checkbox" id="chktask" /><label for="chktask">]]><%= ChangeLanguageForText("Tasks") %><![CDATA[</label></li>
            <li><input type="checkbox" id="chkmeeting" /><label for="chkmeeting">]]><%= ChangeLanguageForText("Meeting") %><![CDATA[</label></li>
            <li><input type="checkbox" id="chkreminder" /><label for="chkreminder">]]><%= ChangeLanguageForText("Reminder") %><![CDATA[</label></li>
            <li><input type="checkbox" id="chkleave" /><label for="chkleave">]]><%= ChangeLanguageForText("Leave") %><![CDATA[</label></li>
          </ul>
        </div>
      </div>
    </div>
    <div class="sep-line"></div>
    <div class="input-row p-top-10 p-left-1">
      <div class="ui toggle checkbox">
        <input name="chkleaveacceptnotify" id="chkleaveacceptnotify" type="checkbox">
        <label for="chkleaveacceptnotify">]]><%= ChangeLanguageForText("Allow Visibility of Leave Requests Before Approval") %><![CDATA[</label>
      </div>
    </div>
    <div id="tooltip" class="tooltip"></div>
    <div id='row-departments' class='input-row p-top-20'>
      <div class='control-box no-height padding-top' onclick=""focustocontrol('fsearch')"">
        <label id='lblattendees' class='caption caption-bold'>]]><%= ChangeLanguageForText("Select applicable departments (Only selected department users's leave can be synced)") %><![CDATA[</label><br />
        <ul id='follower' class='search-user followers lfollowers' onclick=""document.getElementById('fsearch').focus();"">
          <li class='noborder'>
           <input class='form-control text-input search-input' id='fsearch' tabindex='7' onkeyup='javascript: searchfollowers(this, event);' onkeydown='javascript: selectfollower(this, event);' ondblclick='javascript: dblclickfocus(this.parentElement.parentElement);'  onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'>
           <input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion' type='text'>
           <div id='follower-search-list'></div>
          </li>
        </ul>
      </div>
     </div>
       
     <div id="calendarContainer" class='input-row p-top-10'>
      <div class="sep-line2"></div>
      <label id='lblcalendar' class='caption caption-bold' >Month Calendar:</label>
      <select id="calendarType" class="cbox" style="min-width:110px; name="calendarType">
        <option value="gregorian">Gregorian Calendar</option>
        <option value="persian" selected>Persian Calendar</option>
      </select>
  </div>
  <div id="tooltip" class="tooltip"></div>
  
  </div>
 
  
 
</div>
           ]]></html>

      Return h.Value
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Formats a holiday date with the current culture. The 7th of March yields "Mar 07" for a yearly
  ''' holiday, and ", " plus the four-digit year is appended otherwise.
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
  ''' Renders the read-only admin view. Only 3, 6 and 24 months have their own label; 12, 0 and any
  ''' other stored value show "1 Year".
  ''' </summary>
  Private Sub LoadCalendarSettings()
    Try
      Dim sDeleteLeave As String
      Select Case CalendarSettings.DeleteLeave
        Case 3 : sDeleteLeave = "3 Months"
        Case 6 : sDeleteLeave = "6 Months"
        Case 24 : sDeleteLeave = "2 Years"
        Case Else : sDeleteLeave = "1 Year"
      End Select

      ' Non-working days are joined into a single ", "-separated string for one label, unlike the
      ' edit view, which adds them one by one.
      webCalendar.Document.InvokeScript("updatedisplaycalendar", New String() {CalendarSettings.OfficeStartTime, String.Join(", ", CalendarSettings.NonWorkingDays), Func.CBit(CalendarSettings.IsViewDepartmentLeaveOnly), sDeleteLeave})
      webCalendar.Document.InvokeScript("cleardisplayholiday")
      If CalendarSettings.Holidays.Count > 0 Then
        For Each g In CalendarSettings.Holidays
          ' The stored holiday date string is parsed with the converter's culture before it is
          ' formatted for display.
          webCalendar.Document.InvokeScript("adddisplayholiday", New String() {g.Name, ConvertDateToDisplay(ConvertDateString(DATE_CONVERTOR.GetCultureInfo, g.HolidayDate), g.IsEveryYear)})
        Next
      End If
      ' Sends "0" to toggledepartments only when settings restrict users to their own department's
      ' leave and the current user is not a manager for all.
      If CalendarSettings.IsViewDepartmentLeaveOnly AndAlso Not PHost.IsAmManagerForAll() Then
        webCalendar.Document.InvokeScript("toggledepartments", New String() {CType(0, String)})
      End If
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the current page body markup to the console.
  ''' </summary>
  Private Sub PrintTask()
    Console.WriteLine(webCalendar.Document.Body.InnerHtml)
  End Sub

  ''' <summary>
  ''' Handles the ADDCALENDARSETTINGS reply. Unlike ProcessCalendarSettings, the body here is the
  ''' calendar settings object itself, not one wrapped in LeaveSettings, and it is not cached
  ''' locally.
  ''' </summary>
  Public Sub ProcessAddCalendarSettings(ByVal msg As Message)
    Try
      ' The page is switched back to the display view before the new values are rendered.
      webCalendar.Document.InvokeScript("showdisplaycalendar")
      CalendarSettings = ModRemind.ToClassObject(Of BELREDOR.Plugin.CalendarSettings)(msg.Body)
      LoadCalendarSettings()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The order matters. The document must exist before any DOM or script call. The script must be
  ''' injected before the first InvokeScript. The message handler must be attached before the
  ''' request is sent, so a quick reply is not missed.
  ''' </summary>
  Private Sub CalendarSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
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

  ''' <summary>
  ''' documentinit runs after the script is injected and the settings request has been sent.
  ''' </summary>
  Private Sub Init()
    Try
      webCalendar.Document.InvokeScript("documentinit")
      Me.MinimumSize = New Size(500, 500)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Both events are raised from outside this form, so the matching RemoveHandlers on close is
  ''' needed to stop them from calling a closed window.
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
      RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
      RemoveHandler CalendarSettingsEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Adds a new theme stylesheet and recolours the frame; the page markup itself is not rebuilt.
  ''' </summary>
  Private Sub OnThemeChange()
    Try
      AppendStyleSheet(webCalendar)
      SetBackgroundColor()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Sends a LEAVE_REQUEST notification in SETTINGS mode, carrying the locally cached sync date.
  ''' </summary>
  Public Sub RequestCalendarSettings()
    Try
      Dim lstSettings As List(Of OTSettingArgs) = New OTSettings().GetSettingValues(OTDB, New String() {"leave_sync_date", "calendar_settings"})
      Dim syncDate As String = lstSettings.Where(Function(s) s.Type = "leave_sync_date").Select(Function(s) s.Value).FirstOrDefault()
      Dim calSettingsStr As String = lstSettings.Where(Function(s) s.Type = "calendar_settings").Select(Function(s) s.Value).FirstOrDefault()
      ' When no calendar settings are cached, the sync date is sent empty, so a stored date is
      ' never sent without the settings it belongs to.
      If String.IsNullOrEmpty(calSettingsStr) Then
        syncDate = String.Empty
      End If
      Dim msg As New Message
      msg.Type = MessageType.XMPP
      msg.Id = Func.GetUniqueAlphaNumericID
      msg.From = UserServices.GetCurrentUser.JKey
      msg.SetAttribute("mt", CInt(EnumMessageType.notification))
      msg.SetAttribute("cmd", CInt(CAD.LEAVE_REQUEST))
      msg.SetAttribute("pluginid", PLUGIN_ID)
      msg.SetAttribute("leavemode", "SETTINGS")
      msg.SetAttribute("syncdate", syncDate)
      UserServices.SendMessage(msg)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The event can be raised off the UI thread, and BeginInvoke queues the work on the form's
  ''' thread. The Created check skips messages before the window handle exists, when BeginInvoke
  ''' would throw.
  ''' </summary>
  Private Sub OnThreadMessageReceived(ByVal msg As Message)
    Try
      If Not MyBase.Created Then Exit Sub
      Me.BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(msg)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Caches the reply's sync date, and caches the body when it is not empty. An empty body means
  ''' the locally cached settings string is used instead, and the result is rendered from that.
  ''' </summary>
  Private Sub ProcessCalendarSettings(msg As Message)
    Try
      Dim syncDate As String = msg.GetAttribute("syncdate")
      Dim otSetings As OTSettings = New OTSettings
      otSetings.AddSetting(OTDB, "leave_sync_date", syncDate)


      Dim calSettingsStr As String = msg.Body
      If String.IsNullOrEmpty(calSettingsStr) Then
        calSettingsStr = otSetings.GetSettingValue(OTDB, "calendar_settings")
      Else
        otSetings.AddSetting(OTDB, "calendar_settings", calSettingsStr)
      End If
      Dim lvSettings As LeaveSettings = ModRemind.ToClassObject(Of LeaveSettings)(calSettingsStr)
      CalendarSettings = lvSettings.Calendar
      ' A reply with no Calendar part leaves the field Nothing and the page unchanged.
      If CalendarSettings Is Nothing Then Return
      LoadCalendarSettings()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' A message without a cmd attribute leaves cmd at its default of 0 and matches no case. Unknown
  ''' leave modes are ignored the same way.
  ''' </summary>
  Public Sub OnMessageReceived(msg As Message)
    Try
      Dim leaveMode As String
      Dim cmd As Commands.CAD
      If msg.HasAttribute("cmd") Then cmd = msg.GetAttribute("cmd")

      Select Case cmd
        Case Commands.CAD.LEAVE_REQUEST
          leaveMode = msg.GetAttribute("leavemode")
          Select Case leaveMode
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
  ''' The base calendar CSS goes into a stylesheet at index 0, so the theme sheets appended later
  ''' take precedence. The settings script is added to the head as a script element, and this
  ''' defines the functions that every later InvokeScript calls.
  ''' </summary>
  Private Sub AssignStyleSheet()
    Try
      CType(webCalendar.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0).cssText = HtmlHelperCalendarSettings.GetCalendarStyles
      Dim head = webCalendar.Document.GetElementsByTagName("head")(0)
      Dim sc = webCalendar.Document.CreateElement("script")
      CType(sc.DomElement, mshtml.IHTMLScriptElement).text = HtmlHelperCalendarSettings.GetCalendarSettingsJS
      head.AppendChild(sc)
      AppendStyleSheet(webCalendar)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Each call appends a new, last stylesheet, so it overrides everything before it. In the light
  ''' theme the new sheet stays empty.
  ''' </summary>
  Private Sub AppendStyleSheet(wBrowser As WebBrowser)
    Try
      ' The early returns cover a theme change that arrives after the browser is disposed or
      ' before it has a document.
      If wBrowser.IsDisposed Then Return
      If wBrowser.Document Is Nothing Then Return
      SetBodyClassName()
      Dim d24 As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
      Dim mysheet As mshtml.IHTMLStyleSheet2 = d24.createStyleSheet("", d24.styleSheets.length)
      If Template.IS_DARK_THEME Then
        mysheet.cssText = HtmlHelperCalendarSettings.GetLeaveDarkThemeCss() & vbCrLf & HtmlHelper.GetRomeDarkThemeCss()
      End If
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Combines the theme, the window mode and the role into one body class. A dark, child, manager
  ''' window gets "dark-theme child manager"; a light, top-level non-manager gets an empty string.
  ''' </summary>
  Private Sub SetBodyClassName()
    Try
      Dim className As String = String.Empty
      If Template.IS_DARK_THEME Then
        className = "dark-theme"
      End If
      If Not Me.TopLevel Then
        className &= " child"
      End If
      If PHost.IsAmManagerForAll Then
        className &= " manager"
      End If
      webCalendar.Document.InvokeScript("setbodyclassname", New String() {className})
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Private Sub BrowserControlDocumentWrite()
    Try
      ' Load the document structure into the browser, first time only.

      If webCalendar.Document Is Nothing Then
        ' Everything after this in Load uses the DOM in the same call. The blank page supplies a
        ' document at once, and the markup is written straight into it.
        Dim html As String = $"<html><body>{GetHtml()}</body></html>"
        webCalendar.Navigate("about:blank")
        webCalendar.Document.Write(html)
      End If

      ' The scripting object is assigned once, so repeated calls keep the same helper.
      If webCalendar.ObjectForScripting Is Nothing Then
        webCalendar.ObjectForScripting = _calendarScript
      End If
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Non-managers lose the tab bar. Since the Settings tab is active in the markup, they see only
  ''' their own settings.
  ''' </summary>
  Private Sub HideTabContainer()
    Try
      If Not PHost.IsAmManagerForAll Then
        webCalendar.Document.InvokeScript("hidetabcontainer")
      End If
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The page's back arrow and Cancel button call window.external.CloseMe, which goes to the
  ''' scripting helper built with a reference to this form.
  ''' </summary>
  Public Sub CloseMe()
    Try
      Close()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Detaches the event handlers that were attached in Load, when the window closes.
  ''' </summary>
  Private Sub CalendarSetting_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
    RemoveHandlers()
  End Sub

  ''' <summary>
  ''' Loads the user's own calendar settings into the Settings tab. The calendar type selector is
  ''' shown only when the interface language is Persian.
  ''' </summary>
  Private Sub LoadMySettings()
    Try
      If ModRemind.IsPersianLanguage() Then
        webCalendar.Document.InvokeScript("showCalendarOptions")
      Else
        webCalendar.Document.InvokeScript("hideCalendarOptions")
      End If
      Dim sCalSettings As String = New OTSettings().GetSettingValue(OTDB, "user_calendars")
      Dim setting As UserCalendarSettings = Nothing
      If Not String.IsNullOrEmpty(sCalSettings) Then
        setting = ToClassObject(Of UserCalendarSettings)(sCalSettings)
      End If
      If setting Is Nothing Then
        setting = New UserCalendarSettings()
      End If
      ' An empty feed URL marks first use. Defaults are filled in and saved straight away, so
      ' later openings read the stored values instead.
      If String.IsNullOrEmpty(setting.ICal.URL) Then
        setting.ICal.URL = ReminderActions.GetICalUrl()
        setting.ICal.Events = New String() {"TA", "ME", "RE", "LE"}
        setting.ICal.LeaveAcceptNotify = True
        ' CInt(-1) is converted to the string "-1" when it is stored in the string array. The
        ' department loop below treats "-1" as the all-departments entry.
        setting.Departments = New String() {CInt(-1)}
        setting.CalendarType = "persian"
        ReminderActions.SaveMySettings(setting.ICal.URL, setting.ICal.Events, setting.Departments, setting.ICal.LeaveAcceptNotify, setting.CalendarType)
      End If
      ' The stored URL is shown prefixed with the server address and port.
      Dim calURL As String = String.Format("{0}{1}", PHost.GetServerIpPort, setting.ICal.URL)
      Dim sEvents As String = String.Empty
      If setting.ICal.Events IsNot Nothing Then
        ' Event codes reach the page as one "||"-separated string, so the script has to split on
        ' the same separator.
        sEvents = String.Join("||", setting.ICal.Events)
      End If

      If setting.CalendarType IsNot Nothing Then
        webCalendar.Document.InvokeScript("updatecalendartype", New String() {setting.CalendarType})
      End If

      webCalendar.Document.InvokeScript("loadicalsettings", New String() {calURL, sEvents, Func.CBit(setting.ICal.LeaveAcceptNotify)})

      If setting.Departments IsNot Nothing AndAlso setting.Departments.Count > 0 Then
        For Each dept As String In setting.Departments
          ' Reaching "-1" adds a single localized "ALL Departments" entry and ends the loop, so
          ' any departments listed after it are not shown.
          If dept = "-1" Then
            webCalendar.Document.InvokeScript("addfollowertolist", New String() {ModRemind.ChangeLanguageForText("ALL Departments"), "-1"})
            Exit For
          Else
            webCalendar.Document.InvokeScript("addfollowertolist", New String() {dept, dept})
          End If
        Next

      End If

    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub
End Class
