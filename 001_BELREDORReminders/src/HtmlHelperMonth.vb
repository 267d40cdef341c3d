Imports System.Xml.Linq
Imports BELREDOR.Common

''' <summary>
''' Style sheets and script of the month view page (CalendarMonthView.GetCalendarHtml): a six-week
''' grid in #calendar that shows the events the form sends with addallevents, the filter boxes
''' and the other-calendar list of the left panel. Everything the user does goes back through
''' window.external (MeetingScriptHelper).
''' </summary>
Public Class HtmlHelperMonth

    Public Shared Function GetCalendarMonthStyles() As String
        Return <css><![CDATA[
html, body { margin: 0; padding: 0; height: 100%; overflow: hidden; font-family: 'Segoe UI', Arial, sans-serif; font-size: 12px; color: #333; background: #fff; }
.split { position: absolute; top: 0; bottom: 0; }
.leftcontainer { left: 0; width: 200px; bottom: 70px; overflow: hidden; border-right: 1px solid #e5e5e5; padding: 8px; box-sizing: border-box; }
.rightcontainer { left: 200px; right: 0; padding: 8px; box-sizing: border-box; }
.left-bottom { position: absolute; left: 0; bottom: 0; width: 200px; height: 70px; border-right: 1px solid #e5e5e5; box-sizing: border-box; }
.left-bottom ul { list-style: none; margin: 0; padding: 0 8px; }
.left-bottom li { cursor: pointer; padding: 3px 0; position: relative; }
.left-bottom li.hide { display: none; }
.lb-add { display: inline-block; width: 22px; height: 22px; margin: 4px 8px; cursor: pointer; background: #3aa981; border-radius: 50%; }
.tab-badge { display: none; position: absolute; right: 4px; top: 3px; min-width: 16px; height: 16px; border-radius: 8px; background: #e53935; color: #fff; text-align: center; font-size: 10px; line-height: 16px; }
.tab-badge.show { display: block; }
.control-box, .control-box-task { padding: 4px 0; cursor: pointer; }
.control-box select { width: 100%; }
.taskcaption { margin-left: 4px; cursor: pointer; }
.holiday-arrow { display: inline-block; width: 10px; height: 10px; margin-left: 6px; border: solid #888; border-width: 0 2px 2px 0; transform: rotate(45deg); cursor: pointer; }
#holiday-list div { padding: 2px 0 2px 20px; color: #666; }
.sub-header { margin-top: 10px; padding: 4px 0; font-weight: 600; color: #666; border-top: 1px solid #eee; }
.oc-add { float: right; width: 14px; height: 14px; cursor: pointer; background: #ccc; border-radius: 2px; }
.chkboxoverimg { display: none; width: 13px; height: 13px; margin-right: 4px; }
.hand { cursor: pointer; }
.other-calendars-icons { float: right; visibility: hidden; }
.other-calendars-icons img { cursor: pointer; margin-left: 4px; }
.calendar-loading { display: none; position: absolute; right: 16px; top: 12px; }
.calendar-loading.show { display: block; }
.fc-toolbar { height: 32px; }
.fc-toolbar h2 { display: inline-block; margin: 0 12px; font-size: 16px; font-weight: 600; vertical-align: middle; }
.fc-button { padding: 3px 10px; border: 1px solid #ccc; background: #f5f5f5; cursor: pointer; }
.fc-button.hover, .fc-button:hover { background: #e8e8e8; }
.fc-grid { position: absolute; top: 48px; left: 8px; right: 8px; bottom: 8px; }
.fc-head, .fc-week { display: table; table-layout: fixed; width: 100%; }
.fc-week { height: 16.6%; }
.fc-head div, .fc-day { display: table-cell; border: 1px solid #e5e5e5; vertical-align: top; }
.fc-head div { text-align: center; padding: 3px 0; color: #888; border-width: 0 0 1px 0; }
.fc-day { overflow: hidden; padding: 2px; }
.fc-day.fc-other-month { background: #fafafa; color: #bbb; }
.fc-day.fc-today .fc-day-number { background: #2196F3; color: #fff; border-radius: 10px; padding: 0 5px; }
.fc-day.nonworking { background: #f7f7f7; }
.fc-day.holiday { background: #fff3e0; }
.fc-day-number { float: right; }
.fc-holiday-name { clear: both; color: #e65100; font-size: 11px; }
.fc-event { clear: both; margin-top: 2px; padding: 1px 3px; border-radius: 2px; cursor: pointer; white-space: nowrap; overflow: hidden; text-overflow: ellipsis; background: #3aa981; color: #fff; }
.fc-event.timeevent { background: transparent; color: inherit; }
.fc-event.selected { box-shadow: 0 0 0 2px #2196F3 inset; }
.fc-event .bullet { display: inline-block; width: 8px; height: 8px; margin-right: 4px; border-radius: 50%; background: #3aa981; }
.fc-event.type-7 { background: #2196F3; } .fc-event.type-7 .bullet { background: #2196F3; }
.fc-event.type-8, .fc-event.type-9 { background: #d99b30; } .fc-event.type-8 .bullet, .fc-event.type-9 .bullet { background: #d99b30; }
.fc-event.type-10 { background: #9b6fd0; } .fc-event.type-10 .bullet { background: #9b6fd0; }
.fc-event.type-11 { background: #8aa6c4; } .fc-event.type-11 .bullet { background: #8aa6c4; }
.fc-event.timeevent { background: transparent; }
.fc-title.finished, .fc-title.strike { text-decoration: line-through; opacity: .7; }
.separate-window { position: absolute; right: 40px; top: 8px; }
.more-settings { position: absolute; right: 10px; top: 10px; width: 18px; height: 18px; cursor: pointer; background: #ccc; border-radius: 2px; }
]]></css>.Value
    End Function

    Public Shared Function GetMonthlyDarkThemeCss() As String
        Return <css><![CDATA[
body.dark-theme { color: #ddd; background: #2b2b2b; }
body.dark-theme .leftcontainer, body.dark-theme .left-bottom { border-color: #444; }
body.dark-theme .fc-head div, body.dark-theme .fc-day { border-color: #444; }
body.dark-theme .fc-day.fc-other-month { background: #333; color: #777; }
body.dark-theme .fc-day.nonworking { background: #303030; }
body.dark-theme .fc-day.holiday { background: #4e3b22; }
body.dark-theme .fc-button { background: #3a3a3a; border-color: #555; color: #ddd; }
body.dark-theme .sub-header { border-color: #444; color: #aaa; }
]]></css>.Value
    End Function

    Public Shared Function GetSlimScrollBarCSS() As String
        Return SlimScrollBarHtml.GetCSS("#leftcontainer", "#leftcontainer:hover ~ .slim-rail.on")
    End Function

    Public Shared Function GetCalendarMonthViewJS() As String
        Dim js As String = <js><![CDATA[
var CAL = { date: null, events: [], holidays: {}, nonworking: {}, selected: null };
var DAY_NAMES = ['sunday', 'monday', 'tuesday', 'wednesday', 'thursday', 'friday', 'saturday'];
function pad(n) { return (n < 10 ? '0' : '') + n; }
function ymd(d) { return d.getFullYear() + '-' + pad(d.getMonth() + 1) + '-' + pad(d.getDate()); }
function parsedate(s) {
  var m = /^(\d{4})-(\d{2})-(\d{2})(?: (\d{2}):(\d{2}))?/.exec(s || '');
  if (!m) return null;
  return new Date(+m[1], +m[2] - 1, +m[3], m[4] ? +m[4] : 0, m[5] ? +m[5] : 0);
}
function setbodyclassname(classname) { document.body.className = classname; }
function gridstart() {
  var first = new Date(CAL.date.getFullYear(), CAL.date.getMonth(), 1);
  var back = (first.getDay() + 6) % 7;
  return new Date(first.getFullYear(), first.getMonth(), 1 - back);
}
function calendarready() {
  var now = new Date();
  CAL.date = new Date(now.getFullYear(), now.getMonth(), 1);
  rendercalendar();
}
function changemonth(step) {
  CAL.date = step == 0 ? new Date(new Date().getFullYear(), new Date().getMonth(), 1) : new Date(CAL.date.getFullYear(), CAL.date.getMonth() + step, 1);
  CAL.events = [];
  rendercalendar();
  window.external.ChangeCalendarEvents(ymd(CAL.date), 'M');
}
function rendercalendar() {
  var cal = document.getElementById('calendar');
  if (!cal || !CAL.date) return;
  var title = CAL.date.toLocaleString ? CAL.date.toLocaleString('default', { month: 'long', year: 'numeric' }) : ymd(CAL.date);
  var h = "<div class='fc-toolbar'><button class='fc-button' onclick='changemonth(-1)'>&lt;</button><button class='fc-button' onclick='changemonth(0)'>Today</button><button class='fc-button' onclick='changemonth(1)'>&gt;</button><h2>" + title + "</h2></div>";
  h += "<div class='fc-grid'><div class='fc-head'><div>Mon</div><div>Tue</div><div>Wed</div><div>Thu</div><div>Fri</div><div>Sat</div><div>Sun</div></div>";
  var d = gridstart(), today = ymd(new Date());
  for (var w = 0; w < 6; w++) {
    h += "<div class='fc-week'>";
    for (var i = 0; i < 7; i++) {
      var key = ymd(d), cls = 'fc-day';
      if (d.getMonth() != CAL.date.getMonth()) cls += ' fc-other-month';
      if (key == today) cls += ' fc-today';
      if (CAL.nonworking[DAY_NAMES[d.getDay()]]) cls += ' nonworking';
      if (CAL.holidays[key]) cls += ' holiday';
      h += "<div class='" + cls + "' id='day-" + key + "' ondblclick=\"window.external.OpenNewEventMonthView('" + key + "')\" oncontextmenu=\"window.external.ShowDayContextMenu('" + key + "'); return false;\">";
      h += "<span class='fc-day-number'>" + d.getDate() + "</span>";
      if (CAL.holidays[key]) h += "<div class='fc-holiday-name'>" + CAL.holidays[key] + "</div>";
      h += "</div>";
      d = new Date(d.getFullYear(), d.getMonth(), d.getDate() + 1);
    }
    h += "</div>";
  }
  cal.innerHTML = h + "</div>";
  for (var k = 0; k < CAL.events.length; k++) drawevent(CAL.events[k]);
}
function drawevent(e) {
  var s = parsedate(e.start), f = parsedate(e.end) || s;
  if (!s) return;
  if (/24:00/.test(e.end)) f = new Date(f.getFullYear(), f.getMonth(), f.getDate());
  for (var d = new Date(s.getFullYear(), s.getMonth(), s.getDate()), n = 0; d <= f && n < 42; d = new Date(d.getFullYear(), d.getMonth(), d.getDate() + 1), n++) {
    var cell = document.getElementById('day-' + ymd(d));
    if (!cell) continue;
    var div = document.createElement('div');
    div.className = 'fc-event type-' + e.type + ' ' + (e.bgclass || '') + (CAL.selected == e.id ? ' selected' : '');
    div.setAttribute('data-id', e.id);
    div.title = e.title;
    div.innerHTML = "<span class='bullet " + (e.bulletclass || '') + "'></span><span class='" + (e.cname || 'fc-title') + "'></span>";
    div.lastChild.appendChild(document.createTextNode(e.title));
    div.onclick = (function (ev) { return function () { selectevent(ev); }; })(e);
    div.ondblclick = (function (ev) { return function () { window.external.OpenMonthEvent(ev.eid, ev.type, ev.title, ev.rsid, ev.permission, ev.selfapproval); }; })(e);
    cell.appendChild(div);
  }
}
function selectevent(e) {
  CAL.selected = e.id;
  var all = document.getElementById('calendar').getElementsByTagName('div');
  for (var i = 0; i < all.length; i++) {
    if (all[i].className.indexOf('fc-event') == 0) all[i].className = all[i].className.replace(' selected', '') + (all[i].getAttribute('data-id') == e.id ? ' selected' : '');
  }
  window.external.ChangeCurrentValue(e.eid, e.type, e.title, e.created_by, e.rsid, e.permission, e.selfapproval);
}
function findevent(id) { for (var i = 0; i < CAL.events.length; i++) if (CAL.events[i].id == id) return i; return -1; }
function addallevents(json) {
  var list = JSON.parse(json);
  for (var i = 0; i < list.length; i++) { var k = findevent(list[i].id); if (k >= 0) CAL.events[k] = list[i]; else CAL.events.push(list[i]); }
  rendercalendar();
}
function clearevents() { CAL.events = []; CAL.holidays = {}; rendercalendar(); }
function updatecalevent(id, type, title, start, end) {
  var k = findevent(id);
  if (k < 0) return '0';
  var e = CAL.events[k];
  e.type = type; e.title = title; e.start = start; e.end = end;
  rendercalendar();
  return '1';
}
function removecalevent(id) { var k = findevent(id); if (k >= 0) { CAL.events.splice(k, 1); rendercalendar(); } }
function dismisscalevent(eid, type, cname) {
  for (var i = 0; i < CAL.events.length; i++) if (CAL.events[i].eid == eid && CAL.events[i].type == type) CAL.events[i].cname = cname;
  rendercalendar();
}
function changecolorforholiday(date, name) { CAL.holidays[date.substr(0, 10)] = name; rendercalendar(); }
function changedefaultcolorforholiday(date, name) { delete CAL.holidays[date.substr(0, 10)]; rendercalendar(); }
function changecolorfornonworkingdays(day, flag) { CAL.nonworking[day] = true; rendercalendar(); }
function showcalendarloading() { document.getElementById('calendar-loading').className = 'calendar-loading show'; }
function hidecalendarloading() { document.getElementById('calendar-loading').className = 'calendar-loading'; }
function windowresize() { rendercalendar(); }
function setvaluetochatroom(key) { var c = document.getElementById('cbochatroom'); if (c) c.value = key; }
function selectchatroom(that) { window.external.SetCalendarMonthProjectModeAndKey(that.options[that.selectedIndex].text, that.value); }
function focustocontrol(id) { var c = document.getElementById(id); if (c) c.focus(); }
function setcheck(id, val) { var c = document.getElementById(id); if (c) c.checked = (val == 'true' || val == '1' || val === true); }
function setsettings(task, reminder, meeting, leave, holiday, sepwin, timeoff) {
  setcheck('chktask', task); setcheck('chkreminder', reminder); setcheck('chkmeeting', meeting);
  setcheck('chkleave', leave); setcheck('chkholiday', holiday); setcheck('chktimeoff', timeoff);
  var b = document.getElementById('btnshownewwindow'); if (b) b.className = b.className.replace(' active', '') + (sepwin == '1' ? ' active' : '');
}
function settaskchange(val) { setcheck('chktask', val); }
function setmeetingchange(val) { setcheck('chkmeeting', val); }
function setreminderchange(val) { setcheck('chkreminder', val); }
function setleavechange(val) { setcheck('chkleave', val); }
function settimeoffchange(val) { setcheck('chktimeoff', val); }
function bit(that) { return that.checked ? '1' : '0'; }
function raisecheckboxchangeevent(id) { var c = document.getElementById(id); c.checked = !c.checked; c.onchange(); }
function taskchange(that) { window.external.SetTaskChange(bit(that)); }
function meetingchange(that) { window.external.SetMeetingChange(bit(that)); }
function reminderchange(that) { window.external.SetReminderChange(bit(that)); }
function leavechange(that) { window.external.SetLeaveChange(bit(that)); }
function timeoffchange(that) { window.external.SetTimeOffChange(bit(that)); }
function holidaychange(that) { window.external.SetHolidayChange(bit(that)); }
function toggleholidays(that) {
  var l = document.getElementById('holiday-list');
  if (l.style.display == 'none') { l.innerHTML = window.external.GetHolidaysHtml(); l.style.display = 'block'; } else l.style.display = 'none';
}
function addhoverclass(that, on) { that.className = that.className.replace(' hover', '') + (on ? ' hover' : ''); }
function showinnewwindow(that) {
  var on = that.className.indexOf(' active') < 0;
  that.className = that.className.replace(' active', '') + (on ? ' active' : '');
  window.external.ShowInNewWindow(on ? '1' : '0');
}
function toggleleavemanagement(val) { var l = document.getElementById('leave-management'); if (l) l.className = (val == '1') ? '' : 'hide'; }
function setalerleavemanagment(cnt, img, isapprover) {
  var b = document.getElementById('leave-badge');
  if (!b) return;
  b.className = 'tab-badge tab-badge-new' + (cnt > 0 ? ' show' : '');
  b.firstChild.innerText = cnt > 0 ? cnt : '';
  toggleleavemanagement(isapprover == '1' || cnt > 0 ? '1' : '0');
}
function loadothercalendars(html) { document.getElementById('other-calendars-holder').innerHTML = html; }
function addothercalendar(key, html, name, colorclass) {
  var el = document.getElementById('dv_' + key);
  if (el) { el.outerHTML = html; return; }
  document.getElementById('other-calendars-holder').insertAdjacentHTML('beforeend', html);
}
function deleteothercalendar(key) { var el = document.getElementById('dv_' + key); if (el) el.parentNode.removeChild(el); }
function toggleothercalendarimgload(key, val, err) {
  var img = document.getElementById('img_' + key), ex = document.getElementById('exmimg_' + key);
  if (img) img.style.display = (val == '1') ? 'inline' : 'none';
  if (ex) { ex.style.display = err ? 'inline' : 'none'; ex.setAttribute('errormsg', err || ''); }
}
function displayerrormsg(that) { alert(that.getAttribute('errormsg')); }
function othercalendarchange(that, key, url) { window.external.OtherCalendarChange(key, bit(that), url); }
function toggleothercalendaricons(that, on) {
  var icons = that.getElementsByTagName('div');
  for (var i = 0; i < icons.length; i++) if (icons[i].className == 'other-calendars-icons') icons[i].style.visibility = on ? 'visible' : 'hidden';
}
function swapimg(that, a, b) { that.src = that.src.indexOf(a) >= 0 ? that.src.replace(a, b) : that.src.replace(b, a); }
function changeeditimg(that) { swapimg(that, 'edit_g.png', 'edit_b.png'); }
function changerefreshimg(that) { swapimg(that, 'refresh_g.png', 'refresh_b.png'); }
]]></js>.Value
        Return SlimScrollBarHtml.GetJS() & vbCrLf & js
    End Function
End Class
