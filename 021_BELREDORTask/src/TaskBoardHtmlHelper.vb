''' <summary>
''' Style sheets and script of the task board page (TaskBoard.GetTaskBoardMainNewHtml): columns of cards by due
''' date (OverDue, Today, Tomorrow, Later, Closed) or by status, and a list view. TaskBoard.vb fills and moves the
''' cards through the script functions; the page calls back through TaskBoardScriptHelper.
''' </summary>
Public NotInheritable Class TaskBoardHtmlHelper
    Public Shared Function GetStyles() As String
        Return <css><![CDATA[
body { margin: 0; font-family: 'Segoe UI', Arial, sans-serif; font-size: 13px; color: #333; overflow: hidden; }
.header { padding: 8px 12px; border-bottom: 1px solid #e5e5e5; }
.header-left { float: left; } .header-right { float: right; } .clear { clear: both; }
.header-title { font-size: 16px; font-weight: 600; margin-right: 12px; vertical-align: middle; }
.tabs { display: inline-block; vertical-align: middle; }
.tab { display: inline-block; padding: 4px 10px; cursor: pointer; border-bottom: 2px solid transparent; }
.tab.active { border-bottom-color: #1e88e5; color: #1e88e5; }
.combo-wrap { position: relative; display: inline-block; min-width: 140px; padding: 3px 8px; border: 1px solid #ddd; border-radius: 3px; cursor: pointer; }
.combo-chev { float: right; margin-left: 6px; border: 4px solid transparent; border-top-color: #888; margin-top: 7px; }
.combo-drop { display: none; position: absolute; left: 0; top: 100%; z-index: 10; min-width: 100%; max-height: 300px; overflow-y: auto; background: #fff; border: 1px solid #ddd; }
.combo-drop.open { display: block; } .combo-item { padding: 4px 8px; white-space: nowrap; } .combo-item:hover { background: #e8f0fe; }
.add-btn, .icon-btn { margin-left: 8px; cursor: pointer; border: 0; background: transparent; font-size: 18px; vertical-align: middle; }
.sync-status { display: inline-block; color: #888; font-size: 11px; }
.board { white-space: nowrap; overflow-x: auto; padding: 8px; }
.column { display: inline-block; vertical-align: top; white-space: normal; width: 240px; margin-right: 8px; background: #f4f5f7; border-radius: 4px; }
.column-header { padding: 8px; font-weight: 600; } .column-count { color: #888; font-weight: normal; margin-left: 4px; }
.column-body { padding: 0 8px 8px 8px; overflow-y: auto; }
.card { background: #fff; border-radius: 3px; box-shadow: 0 1px 2px rgba(0,0,0,.15); padding: 6px 8px; margin-bottom: 6px; cursor: pointer; }
.card.new { border-left: 3px solid #1e88e5; } .card .due { color: #888; font-size: 11px; } .card .status { font-size: 11px; margin-left: 6px; }
.card .priority-0 { color: #e53935; } .card .priority-2 { color: #43a047; }
.no-tasks { color: #aaa; text-align: center; padding: 10px; }
.loader { display: none; color: #1e88e5; text-align: center; padding: 4px; cursor: pointer; } .loader.show { display: block; }
.list-view-container { display: none; overflow-y: auto; padding: 8px; } .list-view-container.show { display: block; }
.list-row { padding: 6px 4px; border-bottom: 1px solid #eee; cursor: pointer; } .list-row span { display: inline-block; margin-right: 10px; }
.list-row .photo { width: 20px; height: 20px; border-radius: 50%; vertical-align: middle; }
]]></css>.Value & GetSlimScrollBarCSS()
    End Function

    Public Shared Function GetSlimScrollBarCSS() As String
        Return <css><![CDATA[
.column-body, .list-view-container, .board { scrollbar-width: thin; scrollbar-face-color: #c1c1c1; scrollbar-track-color: #f4f5f7; }
]]></css>.Value
    End Function

    Public Shared Function GetTaskBoardNewDarkThemeCss() As String
        Return <css><![CDATA[
body.dark-theme, .dark-theme .combo-drop { background: #2b2b2b; color: #ddd; }
.dark-theme .header { border-bottom-color: #444; } .dark-theme .column { background: #333; }
.dark-theme .card { background: #3c3c3c; box-shadow: none; } .dark-theme .combo-wrap { border-color: #555; }
]]></css>.Value
    End Function

    Public Shared Function GetTaskListDarkThemeCss() As String
        Return <css><![CDATA[
.dark-theme .list-row { border-bottom-color: #444; } .dark-theme .combo-item:hover { background: #444; }
]]></css>.Value
    End Function

    Public Shared Function GetJS() As String
        Return <js><![CDATA[
var DUE_COLUMNS = ['OverDue', 'Today', 'Tomorrow', 'Later', 'Closed'];
var VIEW = 'D';
function el(id) { return document.getElementById(id); }
function cardid(id, rsid) { return 'card_' + id + '_' + (rsid || 0); }
function esc(s) { return String(s == null ? '' : s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/'/g, '&#39;').replace(/"/g, '&quot;'); }
function setactivetab(id) {
  var tabs = ['duedate', 'statustask', 'listtask'];
  for (var i = 0; i < tabs.length; i++) { var t = el(tabs[i]); if (t) t.className = (tabs[i] == id) ? 'tab active' : 'tab'; }
}
function buildcolumns(names) {
  var board = el('board_container');
  board.innerHTML = '';
  board.style.display = '';
  el('list-view-container').className = 'list-view-container';
  for (var i = 0; i < names.length; i++) { if (names[i] != '') column(names[i]); }
  setscreenheight();
}
function column(name) {
  var c = el('col_' + name);
  if (c) return c;
  c = document.createElement('div');
  c.id = 'col_' + name; c.className = 'column';
  c.innerHTML = "<div class='column-header'>" + esc(name) + "<span class='column-count' id='count_" + esc(name) + "'></span></div>" +
    "<div class='column-body' id='body_" + esc(name) + "'></div>" +
    "<div class='loader' id='loader_" + esc(name) + "' onclick='window.external.ShowMoreTask(\"" + esc(name) + "\")'>...</div>";
  el('board_container').appendChild(c);
  return c;
}
function columnbody(name) { column(name); return el('body_' + name); }
function duedatetask(statuses) { VIEW = 'D'; setactivetab('duedate'); buildcolumns(DUE_COLUMNS); window.external.ShowView('D'); }
function statustask(statuses) { VIEW = 'S'; setactivetab('statustask'); buildcolumns(String(statuses || 'Open,Hold,Closed').split(',')); window.external.ShowView('S'); }
function listtask(statuses) {
  VIEW = 'L'; setactivetab('listtask');
  el('board_container').style.display = 'none';
  el('list-view-container').className = 'list-view-container show';
  window.external.ShowView('L');
}
function cardhtml(id, name, due, status, priority, source, rsid) {
  return "<div class='title priority-" + esc(priority) + "'>" + name + "</div><span class='due'>" + esc(due) + "</span><span class='status'>" + esc(status) + "</span>";
}
function appendtaskboard(id, name, col, due, status, priority, source, isnew, rsid, cls) {
  var card = document.createElement('div');
  card.id = cardid(id, rsid);
  card.className = 'card ' + (cls || '') + (isnew == 'True' ? ' new' : '');
  card.setAttribute('col', col); card.setAttribute('tid', id); card.setAttribute('source', source); card.setAttribute('rsid', rsid);
  card.innerHTML = cardhtml(id, name, due, status, priority, source, rsid);
  card.onclick = function () { window.external.OpenTask(id, source, rsid); };
  card.oncontextmenu = function () { window.external.ShowContextMenu(id, source, rsid); return false; };
  var body = columnbody(col);
  var empty = body.getElementsByTagName('p');
  if (empty.length > 0) body.innerHTML = '';
  body.appendChild(card);
}
function edittaskboard(id, name, col, due, status, priority, source, rsid, cls) {
  var card = el(cardid(id, rsid));
  if (!card) { appendtaskboard(id, name, col, due, status, priority, source, 'False', rsid, cls); return; }
  card.className = 'card ' + (cls || '');
  card.innerHTML = cardhtml(id, name, due, status, priority, source, rsid);
  if (card.getAttribute('col') != col) { card.setAttribute('col', col); columnbody(col).appendChild(card); }
}
function deletetaskboard(ids, rsid) {
  var list = String(ids).split(',');
  for (var i = 0; i < list.length; i++) {
    var card = el(cardid(list[i], rsid)); if (card) card.parentNode.removeChild(card);
    var row = el('row_' + list[i] + '_' + (rsid || 0)); if (row) row.parentNode.removeChild(row);
  }
}
function checktaskboardexists(id, rsid) { return el(cardid(id, rsid)) != null; }
function getprevtaskstatusdue(id, rsid) { var card = el(cardid(id, rsid)); return card ? card.getAttribute('col') : ''; }
function changetaskcount(count, col) { var c = el('count_' + col); if (c) c.innerHTML = '(' + count + ')'; }
function loadnotasks(col) { var b = el('body_' + col); if (b && b.children.length == 0) b.innerHTML = "<p class='no-tasks'>No tasks</p>"; }
function clearduedatetasks() { buildcolumns(DUE_COLUMNS); }
function clearstatustasks(statuses) { buildcolumns(String(statuses || 'Open,Hold,Closed').split(',')); }
function clearlisttasks() { el('list-view-container').innerHTML = ''; }
function appendlisttask(id, name, status, assignee, project, percent, color, rsid, priority, start, finish, source, isnew, photo) {
  var row = document.createElement('div');
  row.id = 'row_' + id + '_' + (rsid || 0); row.className = 'list-row';
  row.innerHTML = "<span class='name'>" + name + "</span><span style='color:" + esc(color) + "'>" + esc(status) + "</span>" +
    "<span><img class='photo' src='" + esc(photo) + "'> " + esc(assignee) + "</span><span>" + esc(project) + "</span><span>" + esc(percent) + "%</span>" +
    "<span>" + esc(priority) + "</span><span>" + esc(start) + " - " + esc(finish) + "</span>";
  row.onclick = function () { window.external.OpenTask(id, source, rsid); };
  var list = el('list-view-container');
  if (isnew == 'True') list.insertBefore(row, list.firstChild); else list.appendChild(row);
}
function setScrollListener() {
  var list = el('list-view-container');
  list.onscroll = function () { if (VIEW == 'L' && list.scrollTop + list.clientHeight >= list.scrollHeight - 5) window.external.LoadMoreListTasks(); };
}
function showmoretask(col) { var l = el('loader_' + col); if (l) l.innerHTML = '...'; }
function showprevmsgloaderimg(col) { var l = el('loader_' + col); if (l) { l.innerHTML = 'Loading...'; l.className = 'loader show'; } }
function showprevmsgloaderinfo(col) { var l = el('loader_' + col); if (l) { l.innerHTML = 'Show more'; l.className = 'loader show'; } }
function hideprevmsgloader(col) { var l = el('loader_' + col); if (l) l.className = 'loader'; }
function hidelistloader() { }
function setsettings(separate) { var b = el('btnshownewwindow'); if (b) b.setAttribute('enabled', separate); }
function showinnewwindow(that) { var on = that.getAttribute('enabled') == '1' ? '0' : '1'; that.setAttribute('enabled', on); window.external.SetSeparateWindow(on); }
function updatesyncstatus(status) { el('sync_status').innerHTML = esc(status); }
function setbodyclassname(name) { document.body.className = name; }
function setscreenheight() {
  var h = document.documentElement.clientHeight - 60;
  var bodies = document.getElementsByTagName('div');
  for (var i = 0; i < bodies.length; i++) { if (bodies[i].className == 'column-body') bodies[i].style.maxHeight = h + 'px'; }
  el('list-view-container').style.height = h + 'px';
}
window.onresize = setscreenheight;
function initChatroomCombo() {
  var sel = el('cbochatroom'), drop = el('chatroom-drop');
  drop.innerHTML = '';
  for (var i = 0; i < sel.options.length; i++) {
    var item = document.createElement('div');
    item.className = 'combo-item'; item.innerHTML = sel.options[i].innerHTML; item.setAttribute('key', sel.options[i].value);
    item.onclick = function () { changeselectchatroom(this.getAttribute('key'), this.getAttribute('key')); };
    drop.appendChild(item);
  }
  setlabel();
}
function setlabel() { var sel = el('cbochatroom'); if (sel.selectedIndex >= 0) el('chatroom-label').innerHTML = sel.options[sel.selectedIndex].innerHTML; }
function toggleChatroomMenu(e) { var d = el('chatroom-drop'); d.className = (d.className.indexOf('open') > -1) ? 'combo-drop' : 'combo-drop open'; }
function setvaluetochatroom(key) { var sel = el('cbochatroom'); for (var i = 0; i < sel.options.length; i++) { if (sel.options[i].value == key) sel.selectedIndex = i; } setlabel(); }
function changeselectchatroom(key, value) { setvaluetochatroom(key); selectchatroom(el('cbochatroom')); }
function selectchatroom(sel) { setlabel(); window.external.SelectChatRoom(sel.value); }
]]></js>.Value
    End Function
End Class
