Imports System.Xml.Linq
Imports BELREDOR.Common

''' <summary>
''' Script and extra styles of the event page (AddMeeting.GetMeetingHTML): GetDetailJS joins the
''' leave, activity and context-menu scripts with the page functions the form calls through
''' InvokeScript (people lists, actions, dates, attachments, save).
''' </summary>
Partial Public Class HtmlHelper

    Public Shared Function GetDetailJS() As String
        Return GetCommonJS() & vbCrLf & GetRomeJS() & vbCrLf & GetLeaveJS() & vbCrLf & GetActivityJS() & vbCrLf &
            GetContextMenuJS() & vbCrLf & GetEventDetailJS() & vbCrLf & SlimScrollBarHtml.GetJS()
    End Function

    ''' <summary>Helpers shared by the event and settings pages.</summary>
    Public Shared Function GetCommonJS() As String
        Return <js><![CDATA[
function byid(id) { return document.getElementById(id); }
function setbodyclassname(classname) { document.body.className = classname; }
function focustocontrol(id) { var c = byid(id); if (c) c.focus(); }
function dblclickfocus(row) { var t = row.getElementsByTagName('input'); if (t.length) t[0].select(); }
function onfocusctrl(ctrl) { if (ctrl.className.indexOf(' focus') < 0) ctrl.className += ' focus'; }
function onblurctrl(ctrl) { ctrl.className = ctrl.className.replace(' focus', ''); }
function mouseovercloseimage(img) { img.style.opacity = '1'; }
function mouseoutcloseimage(img) { img.style.opacity = '.6'; }
function pmouseoveroutimage(that, src) { var i = that.getElementsByTagName('img')[0]; if (i) { var o = i.src; i.src = src; that.setAttribute('onmouseout', "pmouseoveroutimage(this,'" + o + "')"); } }
function changeimgonmouseover(img) {
  var a = img.getAttribute('mouseoutimg'), b = img.getAttribute('mouseoverimg');
  if (a && b) img.src = img.src.indexOf(a) >= 0 ? img.src.replace(a, b) : img.src.replace(b, a);
}
function trim(s) { return (s || '').replace(/^\s+|\s+$/g, ''); }
]]></js>.Value
    End Function

    Public Shared Function GetActivityCSS() As String
        Return <css><![CDATA[
.calendar-display-view .ev-title { font-size: 15px; font-weight: 600; margin: 4px 0; }
.calendar-display-view .ev-when { color: #777; margin-bottom: 8px; }
.calendar-display-view .ev-detail { margin: 8px 0; }
.calendar-display-view .ev-who { margin: 4px 0; }
.white-space-pre { white-space: pre-wrap; }
.attachemnt-list { list-style: none; margin: 0; padding: 0; }
.attachemnt-list li { padding: 2px 0; }
.attachemnt-list .progress { color: #888; margin-left: 6px; }
.download-all { display: none; cursor: pointer; color: #2196F3; }
.download-all.show { display: inline-block; }
]]></css>.Value
    End Function

    Public Shared Function GetDetailSlimScrollBarCSS() As String
        Return SlimScrollBarHtml.GetCSS("#main-inner, #event_display, .search-user", "#main-inner:hover ~ .slim-rail.on, #event_display:hover ~ .slim-rail.on, .search-user:hover ~ .slim-rail.on")
    End Function

    Private Shared Function GetEventDetailJS() As String
        Return <js><![CDATA[
var PAGE = { remindertype: 7, rsid: 0, usertype: '', defaultdates: null };
function ondocumentready() { tasknamefocus(); }
function getbodyheight() { return document.body.scrollHeight; }
function repaintbody() { document.body.className = document.body.className; }
function windowonresize() { repaintbody(); }
function tasknamefocus() { focustocontrol('txttaskname'); }
function timeoutcalltasknametexarearow() { setTimeout(function () { var t = byid('txttaskname'); if (t) t.rows = Math.min(4, Math.max(1, Math.ceil(t.value.length / 60))); }, 10); }
function clearselection(id) { var t = byid(id); if (t && t.setSelectionRange) t.setSelectionRange(t.value.length, t.value.length); }
function containscontent() { return (trim(byid('txttaskname').value) != '' || trim(byid('txtdescription').value) != '') ? '1' : '0'; }
function updatestatus(msg) { byid('status').innerText = msg; var b = byid('savetask'); if (b) b.disabled = false; }
function setheadertitle(t) { byid('header-title').innerText = t; }
function setheaderimg(src) { byid('imgheader').src = src; }
function setmovetabclassname(cls, count) { var e = byid('content-header'); if (e) e.setAttribute('data-tabs', count); }
function setremindertitle(msg) { var e = byid('lblreminder'); if (e) e.innerText = msg; }
function settasknameanddescription(type, name, desc) { byid('txttaskname').value = name; byid('txtdescription').value = desc; timeoutcalltasknametexarearow(); }
function setprojectheader(a, name, img, adminonly) {
  var h = byid('project-header'); if (!h) return;
  h.getElementsByTagName('span')[0].innerText = name || '';
  var i = h.getElementsByTagName('img')[0]; if (img) i.src = img;
  h.setAttribute('data-key', a || '');
  h.style.display = name ? 'block' : 'none';
}
function showprojectheader(type) { var h = byid('project-header'); if (h) h.style.display = (type == 7 || type == 8) && h.getElementsByTagName('span')[0].innerText != '' ? 'block' : 'none'; }
function showmorefields(type, downimg, upimg) { var m = byid('more-fields'); if (m) m.style.display = 'inline'; }
function setactionshtml(html, disable) { var r = byid('row-action'); r.innerHTML = html; if (disable == '1') { var c = byid('cboactions'); if (c) c.disabled = true; } }
function setactionvalue(type, rsid) { PAGE.remindertype = parseInt(type); PAGE.rsid = rsid; var c = byid('cboactions'); if (c) c.value = type; selectaction(c); }
function getactionvalue() { var c = byid('cboactions'); return c ? c.value : PAGE.remindertype; }
function getremindertype() { return PAGE.remindertype; }
function selectaction(that) {
  if (that) PAGE.remindertype = parseInt(that.value);
  var t = PAGE.remindertype, isleave = (t == 10), isreminder = (t < 7);
  showrow('row-leavetype', isleave); showrow('row-duration', isleave); showrow('row-halfday', isleave);
  showrow('row-attendees', !isreminder); showrow('row-organizer', !isreminder || t == 1);
  showrow('row-otheraction', isreminder && t > 1); showrow('row-runapplication', t == 2);
  showrow('row-repeat', !isleave); showrow('row-percentage', t == 8 || t == 9); showrow('row-status', t == 8 || t == 9);
  window.external.ValueChanged();
}
function showrow(id, show) { var r = byid(id); if (r) r.style.display = show ? '' : 'none'; }
function toggleactionrow(val) { showrow('row-action', val == '1'); }
function toggleapprover(val) { showrow('row-organizer', val == '1'); }
function togglesave(val) { var b = byid('savetask'); if (b) b.style.display = (val == '1') ? '' : 'none'; }
function toggleremindercontainer(type, id) { showrow('reminder-box', parseInt(type) != 10); }
function toggleusertype(tag) { PAGE.usertype = tag; }
function displayreminder(rdate, rtime) { byid('txtreminderdate').value = rdate; byid('txtremindertime').value = rtime; }
function setdefaultdates(type, sdate, edate, etime, duration) {
  byid('txtstartdate').value = sdate; byid('txtenddate').value = edate;
  if (etime) byid('txtenddatetime').value = etime;
  if (duration && byid('cboduration')) byid('cboduration').value = duration;
}
function resettimecontrols() { byid('txtstartdatetime').value = ''; byid('txtenddatetime').value = ''; }
function assignrunfile(path) { byid('txtrunapplication').value = path; }
/* people lists: li elements before the search box, each with uid, name and type attributes */
function listitems(ulid) { var out = [], lis = byid(ulid).getElementsByTagName('li'); for (var i = 0; i < lis.length - 1; i++) out.push(lis[i]); return out; }
function adduser(ulid, name, uid, photo, type, deletable) {
  var ul = byid(ulid), items = listitems(ulid);
  for (var i = 0; i < items.length; i++) if (items[i].getAttribute('uid') == uid) return;
  var li = document.createElement('li');
  li.setAttribute('uid', uid); li.setAttribute('utype', type || ''); li.setAttribute('uname', name);
  li.innerHTML = "<img class='user-photo' src='" + (photo || '') + "' /><span></span><a class='remove'>x</a>";
  li.getElementsByTagName('span')[0].innerText = name;
  li.lastChild.onclick = function () { li.parentNode.removeChild(li); window.external.ValueChanged(); };
  if (deletable == '1') li.lastChild.style.display = 'none';
  var lis = ul.getElementsByTagName('li'); ul.insertBefore(li, lis[lis.length - 1]);
}
function addassigneetolist(name, uid, photo) { clearassignee(); adduser('assignee', name, uid, photo, '', '0'); }
function addfollowertolist(name, uid, photo, type, fixed) { adduser('follower', name, uid, photo, type, fixed); }
function addmeetingattendee(name, uid, photo) { adduser('follower', name, uid, photo, '', '0'); }
function clearlist(ulid) { var items = listitems(ulid); for (var i = 0; i < items.length; i++) items[i].parentNode.removeChild(items[i]); }
function clearassignee() { clearlist('assignee'); }
function removeoldassignee() { clearlist('assignee'); }
function clearfollowers() { clearlist('follower'); }
function clearassigneefollowers() { clearassignee(); clearfollowers(); }
function disabledeleteassigneefollowers() { var a = document.getElementsByTagName('a'); for (var i = 0; i < a.length; i++) if (a[i].className == 'remove') a[i].style.display = 'none'; }
function getassignee() { var i = listitems('assignee'); return i.length ? i[0].getAttribute('uid') : ''; }
function getfollowers() { var s = '', i = listitems('follower'); for (var k = 0; k < i.length; k++) s += (s ? ',' : '') + i[k].getAttribute('uid') + '||' + i[k].getAttribute('utype'); return s; }
function excludeusers(ulid) { var s = '', i = listitems(ulid); for (var k = 0; k < i.length; k++) s += i[k].getAttribute('uid') + ','; return s; }
/* suggestion lists filled by the host (add...searchusertolist), picked with Enter */
var SUGGEST = { assignee: [], follower: [] };
function clearassigneeuserlist() { SUGGEST.assignee = []; byid('asuggestion').value = ''; }
function clearfolloweruserlist() { SUGGEST.follower = []; byid('fsuggestion').value = ''; }
function addassigneesearchusertolist(name, uid, photo) { SUGGEST.assignee.push([name, uid, photo]); if (SUGGEST.assignee.length == 1) byid('asuggestion').value = name; }
function addfollowersearchusertolist(name, uid, photo, type) { SUGGEST.follower.push([name, uid, photo, type]); if (SUGGEST.follower.length == 1) byid('fsuggestion').value = name; }
function projectname() { var h = byid('project-header'); return h ? h.getElementsByTagName('span')[0].innerText : ''; }
function searchassignee(that, e) { if (e.keyCode == 13 || e.keyCode == 9) return; clearassigneeuserlist(); if (trim(that.value) != '') window.external.SearchAssigneeUser(PAGE.remindertype, that.value, excludeusers('assignee'), projectname()); }
function searchfollowers(that, e) { if (e.keyCode == 13 || e.keyCode == 9) return; clearfolloweruserlist(); if (trim(that.value) != '') window.external.SearchFollowerUser(PAGE.remindertype, that.value, excludeusers('follower'), projectname()); }
function selectassignee(that, e) { if (e.keyCode == 13 && SUGGEST.assignee.length) { var s = SUGGEST.assignee[0]; addassigneetolist(s[0], s[1], s[2]); that.value = ''; clearassigneeuserlist(); window.external.ValueChanged(); } }
function selectfollower(that, e) { if (e.keyCode == 13 && SUGGEST.follower.length) { var s = SUGGEST.follower[0]; addfollowertolist(s[0], s[1], s[2], s[3], '0'); that.value = ''; clearfolloweruserlist(); window.external.ValueChanged(); } }
/* attachments: li with the file path in data-path; new ones are marked data-new */
function addattachment(html) { var ul = byid('file-attach').getElementsByTagName('ul')[0]; ul.insertAdjacentHTML('beforeend', html); enabledownloadall('1'); }
function attachclick(e) { window.external.OpenAttachment(); }
function removeattachment(that, name) { var li = that.parentNode; li.parentNode.removeChild(li); window.external.DeleteAttachment(name); }
function collectattachments() { var s = '', lis = byid('file-attach').getElementsByTagName('li'); for (var i = 0; i < lis.length; i++) s += (s ? '|' : '') + (lis[i].getAttribute('data-path') || lis[i].innerText); return s; }
function newattachments() { var s = '', lis = byid('file-attach').getElementsByTagName('li'); for (var i = 0; i < lis.length; i++) if (lis[i].getAttribute('data-new')) s += (s ? '|' : '') + lis[i].getAttribute('data-path'); return s; }
function updatefileprogress(name, val) { var lis = byid('file-attach').getElementsByTagName('li'); for (var i = 0; i < lis.length; i++) if (lis[i].getAttribute('data-name') == name) lis[i].setAttribute('data-progress', val); }
function enabledownloadall(val) { var d = byid('download-all'); if (d) d.className = (val == '1') ? 'download-all show' : 'download-all'; }
function downloadallattachments() { window.external.DownloadAllAttachments(collectattachments()); }
/* the created-by and approver lines of the read-only view */
function seteventcreatedbyhtml(name, html) { var e = byid('calendar-display-view'); if (e) e.insertAdjacentHTML('beforeend', "<div class='ev-who'>" + html + "</div>"); }
function addeventdisplayapprover(html) { seteventcreatedbyhtml('', html); }
function addeventdisplaycreatedby(html) { seteventcreatedbyhtml('', html); }
function appendeventdisplayfollower(html) { seteventcreatedbyhtml('', html); }
function value(id) { var e = byid(id); return e ? e.value : ''; }
function checked(id) { var e = byid(id); return e && e.checked ? '1' : '0'; }
function savetask() { addtask(byid('savetask')); }
function assigntaskvalues() { savetask(); }
function addtask(btn) {
  if (btn) btn.disabled = true;
  byid('status').innerText = '';
  var assignee = listitems('assignee');
  window.external.AddTask(value('txttaskname'), value('txtstartdate'), value('txtstartdatetime'), value('txtenddate'), value('txtenddatetime'),
    getassignee(), getfollowers(), value('cbostatus'), value('cbopercentage'), value('cbopriority'), projectname(), value('txtdescription'),
    '0', assignee.length ? assignee[0].getAttribute('uname') : '', value('txtremindertime'), PAGE.remindertype, checked('chkrepeat'),
    value('cborepeat'), collectattachments(), newattachments(), checked('chkallday'), '0', value('cboduration'), value('txtnotifymsg'),
    value('txtsubmissioncomment'), '');
}
]]></js>.Value
    End Function
End Class
