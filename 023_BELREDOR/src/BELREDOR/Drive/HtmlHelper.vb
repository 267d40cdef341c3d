' The drive pages' builders (styles, scripts, icons) that the list and the notification call; none stands in the first commit.
Imports System.Text.RegularExpressions

Namespace BELREDOR.Drive
Public Class HtmlHelper
    ''' <summary>Saves the image into the app's temp folder once and returns its file:// URI for the page.</summary>
    Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String) As String
        Return BELREDOR.Plugin.HtmlHelper.EmbedImageToSourcePath(APP_TEMP_PATH, img, fileName)
    End Function

    Public Shared Function GetExtensionImgString(fileName As String) As String
        Return EmbedImageToSourcePath(My.Resources.shared_file, "shared_file.png")
    End Function

    ''' <summary>The local (file://) images a row of the list shows.</summary>
    Public Shared Function GetLocalImagPath(html As String) As String()
        If String.IsNullOrEmpty(html) Then Return Nothing
        Return Regex.Matches(html, "src=['""](file:///[^'""]+)['""]").Cast(Of Match)().Select(Function(m) New Uri(m.Groups(1).Value).LocalPath).ToArray()
    End Function

    Public Shared Function GetStyles() As String
        Return "body{margin:0;font-family:Segoe UI,Arial,sans-serif;font-size:13px;color:#333;background:#fff}" &
               ".circle-photo{width:24px;height:24px;border-radius:50%}.hide{display:none}" &
               ".file-row{padding:4px 8px;cursor:default}.file-row.selected{background:#e5f1fb}" &
               ".file-versions,.sub-title,#libackarrow,#move-buttons,#file-search,.file-status,.loading,.popover{display:none}" &
               "body.versions .file-versions,body.trash .sub-title,body.trash #libackarrow,body.move #move-buttons{display:block}" &
               ".alert-container{position:fixed;top:20%;left:10%;right:10%;background:#fff;border:1px solid #ccc}.status{display:none;color:#c00}"
    End Function

    Public Shared Function GetThemeCss() As String
        Return "body.dark-theme{color:#ddd;background:#1e1e1e}"
    End Function

    ''' <summary>The helpers both pages' scripts use.</summary>
    Private Shared Function GetCommonJS() As String
        Dim js = New Xml.Linq.XElement("js")
        js.Add(New Xml.Linq.XCData("
function byid(id) { return id ? document.getElementById(id) : null; }
function hasclass(el, c) { return el && (' ' + el.className + ' ').indexOf(' ' + c + ' ') > -1; }
function addclass(el, c) { if (el && !hasclass(el, c)) el.className = (el.className + ' ' + c).replace(/^\s+/, ''); }
function removeclass(el, c) { if (el) el.className = (' ' + el.className + ' ').replace(' ' + c + ' ', ' ').replace(/^\s+|\s+$/g, ''); }
function showel(id, show) { var el = byid(id); if (el) el.style.display = show ? 'block' : 'none'; }
function bytag(el, tag, cls) {
  var all = el ? el.getElementsByTagName(tag) : [], res = [];
  for (var i = 0; i < all.length; i++) if (!cls || hasclass(all[i], cls)) res.push(all[i]);
  return res;
}
function closestli(that) { while (that && that.tagName != 'LI') that = that.parentNode; return that; }
function removeel(el) { if (el && el.parentNode) el.parentNode.removeChild(el); }
function setbodyclassname(classname) { document.body.className = classname; }
"))
        Return js.Value
    End Function

    ''' <summary>
    ''' The list page's script: what the VB side invokes (InvokeScript) and what the page's own handlers call; the
    ''' work on the server goes through window.external (DriveFileScriptHelper).
    ''' </summary>
    Public Shared Function GetJS() As String
        Dim js = New Xml.Linq.XElement("js")
        js.Add(New Xml.Linq.XCData("
var ACTIVE_FILE_ID = '', LOADING = false, DRAGGING = false, SCROLL_TIMEOUT, RENAME = {};
function filelist() { return byid('file-list'); }
function filerows() { return bytag(filelist(), 'div', 'file-row'); }
function rowattr(key, name) { var r = byid(key); return r && r.getAttribute(name) ? r.getAttribute(name) : ''; }
function fieldtext(el, cls) { var f = bytag(el, 'span', cls)[0]; return f ? f.innerText : ''; }
function setfield(el, cls, text) { var f = bytag(el, 'span', cls)[0]; if (f) f.innerHTML = text; }
function setcustomscrollbar(theme) { var c = byid('file-container'); if (c) c.setAttribute('scrolltheme', theme); }
function changecustomscrollbartheme(theme) { setcustomscrollbar(theme); }
function mouseoveroutdotimage(that, nimg) { that.src = nimg; }
function changeimagebyid(id, nimg) { var el = byid(id); if (el) el.src = nimg; }
function stopbubble() { if (window.event) window.event.cancelBubble = true; }
function hidecontentmenu() {
  var pops = bytag(document.body, 'div', 'popover');
  for (var i = 0; i < pops.length; i++) pops[i].style.display = 'none';
  showel('search-content-box', false);
}
function togglecontextmenu(mid, adjusttop) {
  var pop = byid('au_' + mid);
  if (!pop) return;
  var show = pop.style.display == 'none';
  hidecontentmenu();
  if (show) { pop.style.display = 'block'; pop.style.top = adjusttop + 'px'; }
  stopbubble();
}
function selectmenuonly(mode, key) {
  var li = byid('li_' + key);
  if (!li) return;
  var items = bytag(li.parentNode, 'li', 'popover-item');
  for (var i = 0; i < items.length; i++) removeclass(items[i], 'active');
  addclass(li, 'active');
  var name = bytag(byid('lismenu'), 'span', 'menu-name')[0];
  if (name) name.innerHTML = li.innerHTML;
}
function selectmenu(that, mode, key) {
  selectmenuonly(mode, key);
  hidecontentmenu();
  stopbubble();
  toggleloading('1');
  window.external.ChangeRoom(mode, key);
}
function selectmenubyid(mode, key) { selectmenu(byid('li_' + key), mode, key); }
function showfiletitle(type) { var t = bytag(document.body, 'div', 'file-title')[0]; if (t) t.style.display = type == 'h' ? 'none' : 'block'; }
function setsearchmenu(html) { var m = byid('search-menu'); if (m) m.innerHTML = html; showel('search-content-box', html != ''); }
function setsearchmessage(text) { var b = byid('file-search-box'); if (b) b.value = text; showel('search-content-box', false); }
function onsearchkeyup(that, e) {
  if (e.keyCode == 13) return;
  if (e.keyCode == 27) { togglesearchfile('c'); return; }
  if (that.value == '') { setsearchmenu(''); return; }
  window.external.SearchMessage(that.value);
}
function onsearchkeypress(that, e) {
  if (e.keyCode != 13) return true;
  var item = bytag(byid('search-menu'), 'li', 'active')[0];
  if (item) { searchfile(item); } else { hidecontentmenu(); toggleloading('1'); window.external.SearchFileWithoutType(that.value); }
  return false;
}
function onsearchfocus() { addclass(byid('file-search'), 'focus'); }
function onsearchblur() { removeclass(byid('file-search'), 'focus'); setTimeout(function () { showel('search-content-box', false); }, 200); }
function searchfile(that) {
  hidecontentmenu();
  toggleloading('1');
  window.external.SearchFile(fieldtext(that, 'search-val'), that.getAttribute('sval'));
}
function searchkeypress(that, e) { if (e && e.keyCode == 13) searchfile(that); }
function havefocusintextbox() { var a = document.activeElement; return a && (a.tagName == 'INPUT' || a.tagName == 'TEXTAREA') ? '1' : '0'; }
function customsearchdrive(ch) { showel('file-search', true); var b = byid('file-search-box'); b.value = ch; b.focus(); window.external.SearchMessage(ch); }
function togglesearchfile(type, folder, that) {
  hidecontentmenu();
  switch (type) {
    case 't':
      var show = byid('file-search').style.display != 'block';
      showel('file-search', show);
      if (show) byid('file-search-box').focus();
      break;
    case 'c':
      byid('file-search-box').value = '';
      showel('file-search', false);
      setsearchmenu('');
      window.external.ClearSearchMessage();
      toggleloading('1');
      window.external.RefreshFile();
      break;
    case 'r':
      toggleloading('1');
      window.external.RefreshFile();
      break;
    default:
      var uid = '', rkey = '';
      if (that) { uid = that.getAttribute('uid') || ''; rkey = that.getAttribute('rkey') || ''; }
      toggleloading('1');
      window.external.OpenSubFolder(folder, uid, rkey);
  }
}
function toggletrashfile(show) { if (show == 0) { removeclass(document.body, 'trash'); togglesearchfile('r'); } }
function showtrashfiles(title) { addclass(document.body, 'trash'); byid('subtitle').innerHTML = title; clearfiles(); toggleloading('1'); }
function toggleversions(show) {
  if (show == 1) {
    var r = bytag(filelist(), 'div', 'selected')[0], rows = filerows();
    ACTIVE_FILE_ID = r ? r.id : '';
    for (var i = 0; i < rows.length; i++) addclass(rows[i], 'hide');
    addclass(document.body, 'versions');
    toggleloading('1');
  } else {
    removeclass(document.body, 'versions');
    removeclass(document.body, 'move');
    ACTIVE_FILE_ID = '';
    togglesearchfile('r');
  }
}
function getactivefileid() { return ACTIVE_FILE_ID; }
function getversionfilename() { var r = bytag(filelist(), 'div', 'selected')[0]; return r ? (r.getAttribute('fpath') || '').split('\\').pop() : ''; }
function isfileexists(key) { return byid(key) ? '1' : '0'; }
function getversionkey(key) { return rowattr(key, 'vkey'); }
function setversionkey(key, vkey) { var r = byid(key); if (r) r.setAttribute('vkey', vkey); }
function getfileanme(key) { return rowattr(key, 'fpath').split('\\').pop(); }
function getsubfolder(key) { return fieldtext(byid(key), 'sub-folder'); }
function getyearmonth(key) { return rowattr(key, 'yearmonth'); }
function getcreateduserid(key) { return rowattr(key, 'cuid'); }
function clearfiles() { filelist().innerHTML = ''; }
function appendfiles(html) { filelist().insertAdjacentHTML('beforeend', html); updatestatus(''); }
function updatestatus(msg) { var s = byid('file-status'); s.innerHTML = msg; s.style.display = msg != '' && filerows().length == 0 ? 'block' : 'none'; }
function showloadmore(show) { showel('previous_message', show == '1'); }
function toggleloading(show) { LOADING = show == '1'; showel('loading', LOADING); }
function setbreadcrumbhtml(html) { byid('breadcrumb').innerHTML = html; showel('breadcrumb-container', html != ''); }
function enablemovebutton(enable, msg) {
  byid('btnmove').disabled = enable == '0';
  if (bytag(filelist(), 'div', 'folder-row').length == 0) updatestatus(msg);
}
function removedrivefile(key) { removeel(byid(key)); }
function removefirstdrivefolder(key) { removeel(byid(key)); }
function removedrivefolder(folder) {
  var rows = filerows();
  for (var i = 0; i < rows.length; i++) if (rows[i].getAttribute('folder') == folder) removeel(rows[i]);
}
function togglesharedusericon(key, show) {
  var r = byid(key);
  if (!r) return;
  r.setAttribute('ucnt', show);
  var photo = bytag(r, 'img', 'circle-photo')[0];
  if (show == 1) removeclass(photo, 'hide'); else addclass(photo, 'hide');
}
function setuserrole(key, role) { var r = byid(key); if (r) r.setAttribute('role', role); }
function setsharedallfile(key, shared) { var r = byid(key); if (r) r.setAttribute('sharedall', shared); }
function overwritefile(key, dt, size) { var r = byid(key); setfield(r, 'modified-time', dt); setfield(r, 'file-size', size); }
function updatefilename(key, name, folder, hash) {
  var r = byid(folder ? hash : key);
  if (!r) return;
  setfield(r, 'file-name', name);
  var attr = folder ? 'folder' : 'fpath', path = r.getAttribute(attr).split('\\');
  path[path.length - 1] = name;
  r.setAttribute(attr, path.join('\\'));
  if (folder) r.id = name.replace(/ /g, '').toLowerCase();
}
function addimageforupload(path, cls, show) {
  var img = document.createElement('img');
  img.src = path;
  img.className = cls;
  img.style.display = show ? 'inline' : 'none';
  document.body.appendChild(img);
}
function insertDirectory(row, folder, ismove) {
  var tmp = document.createElement('div');
  tmp.innerHTML = row;
  if (tmp.firstChild && byid(tmp.firstChild.id)) return;
  filelist().insertAdjacentHTML('afterbegin', row);
  updatestatus('');
}
function insertFile(row, folder) {
  var rows = filerows();
  for (var i = 0; i < rows.length; i++) {
    if (!hasclass(rows[i], 'folder-row')) { rows[i].insertAdjacentHTML('beforebegin', row); updatestatus(''); return; }
  }
  appendfiles(row);
}
function deselectallfiles() { var rows = filerows(); for (var i = 0; i < rows.length; i++) removeclass(rows[i], 'selected'); }
function selectfile(key) { deselectallfiles(); addclass(byid(key), 'selected'); }
function selectfolder(folder) {
  deselectallfiles();
  folder = folder.replace(/\\\\/g, '\\');
  var rows = filerows();
  for (var i = 0; i < rows.length; i++) if (rows[i].getAttribute('folder') == folder) addclass(rows[i], 'selected');
}
function windowonresize() { var c = byid('file-container'); if (c) c.style.height = Math.max(0, document.documentElement.clientHeight - c.offsetTop) + 'px'; }
function loadmorefiles() { showel('previous_message', false); toggleloading('1'); window.external.LoadMoreFiles(); }
function onscrolltoloadmorefiles() {
  var c = byid('file-container');
  if (!LOADING && byid('previous_message').style.display != 'none' && c.scrollTop + c.clientHeight >= c.scrollHeight - 5) loadmorefiles();
}
function togglehidescroll(showtype, that, interval) {
  if (DRAGGING && showtype == 's') return;
  clearTimeout(SCROLL_TIMEOUT);
  SCROLL_TIMEOUT = setTimeout(function () {
    var d = bytag(that, 'div', 'hidescrolltask')[0];
    if (d) d.style.display = showtype == 's' && that.scrollHeight > that.clientHeight ? 'block' : 'none';
  }, interval);
}
function dragStartHandler(e) {
  DRAGGING = true;
  var r = e.target || e.srcElement;
  while (r && !hasclass(r, 'file-row')) r = r.parentNode;
  if (r && e.dataTransfer) e.dataTransfer.setData('Text', r.getAttribute('fpath') || '');
}
function showstatus(containerid, show) { var s = bytag(byid(containerid), 'span', 'status')[0]; if (s) s.style.display = show ? 'block' : 'none'; }
function trimmed(id) { return byid(id).value.replace(/^\s+|\s+$/g, ''); }
function showcreatefolder() {
  hidecontentmenu();
  showstatus('create-folder-container', false);
  showel('create-folder-container', true);
  byid('txtfoldername').value = '';
  byid('txtfoldername').focus();
}
function hidecreatefolder() { showel('create-folder-container', false); }
function createfolder() {
  var name = trimmed('txtfoldername');
  if (name == '') { showstatus('create-folder-container', true); return; }
  hidecreatefolder();
  window.external.CreateFolder(name);
}
function oncreatefolderkeypress(that, e) { if (e.keyCode == 13) { createfolder(); return false; } return true; }
function oncreatefolderkeydown(that, e) { if (e.keyCode == 27) hidecreatefolder(); }
function showrenamebox(key, name, ext, isfolder, folder) {
  RENAME = { key: key, ext: ext, isfolder: String(isfolder), folder: folder };
  showstatus('rename-container', false);
  byid('txtrenamefile').value = name;
  byid('lblextension').innerHTML = ext;
  showel('rename-container', true);
  byid('txtrenamefile').focus();
}
function hiderenamebox() { showel('rename-container', false); }
function dorenamefile() {
  var name = trimmed('txtrenamefile');
  if (name == '') { showstatus('rename-container', true); return; }
  hiderenamebox();
  window.external.RenameFile(RENAME.key, name + RENAME.ext, RENAME.isfolder, RENAME.folder);
}
function onrenamekeypress(that, e) { if (e.keyCode == 13) { dorenamefile(); return false; } return true; }
function onrenamekeydown(that, e) { if (e.keyCode == 27) hiderenamebox(); }
function showmovefiles(title) { addclass(document.body, 'move'); byid('btnmove').innerHTML = title; clearfiles(); toggleloading('1'); }
function domovefile() { removeclass(document.body, 'move'); window.external.MoveFile(); }
function addexistingfile(html, title) {
  var c = byid('file-alert-container');
  bytag(c, 'ul')[0].insertAdjacentHTML('beforeend', html);
  bytag(c, 'span', 'title')[0].innerHTML = title;
  c.style.display = 'block';
}
function removeexistingfile(that) {
  var c = byid('file-alert-container');
  removeel(closestli(that));
  if (bytag(c, 'li').length == 0) c.style.display = 'none';
}
function existingfileaction(that, key, hash, type, rsid) {
  var li = closestli(that);
  window.external.ActionExistingfile(key, hash, type, li.getAttribute('nfname') || fieldtext(li, 'file-name'), li.getAttribute('fkey'), String(rsid));
  removeexistingfile(that);
}
function actionexistingfile(that, hash, type, rsid) { existingfileaction(that, closestli(that).id, hash, type, rsid); }
function trashactionexistingfile(that, hash, type, key, rsid) { existingfileaction(that, key, hash, type, rsid); }
function showfileprogress(key) { addclass(byid(key), 'progress'); }
function setsendingfile(key, text) { setfield(byid(key), 'file-name', text); }
function updatefileprogress(key, val) {
  var r = byid(key);
  setfield(r, 'file-progress', val < 100 ? val + '%' : '');
  if (val >= 100) removeclass(r, 'progress');
}
"))
        Return GetCommonJS() & js.Value
    End Function

    Public Shared Function GetNotificationStyles() As String
        Return GetStyles()
    End Function

    ''' <summary>The changed-files notification's script (DriveFileNotification; window.external is its helper).</summary>
    Public Shared Function GetNotificationJS() As String
        Dim js = New Xml.Linq.XElement("js")
        js.Add(New Xml.Linq.XCData("
function addtolist(containerid, html) {
  var c = byid(containerid);
  bytag(c, 'ul')[0].insertAdjacentHTML('beforeend', html);
  c.style.display = 'block';
}
function addexistingfile(key, html, title) {
  if (byid(key)) return;
  addtolist('file-alert-container', html);
  bytag(byid('file-alert-container'), 'span', 'title')[0].innerHTML = title;
}
function addoverwritefile(key, html) { if (!byid('o_' + key)) addtolist('overwrite-alert-container', html); }
function gettotalheight() { return String(document.body.scrollHeight); }
function collectallfilekeys() {
  var lis = bytag(byid('file-alert-container'), 'li'), keys = [];
  for (var i = 0; i < lis.length; i++) keys.push(lis[i].id);
  return keys.join(';');
}
function removeitem(that) {
  removeel(closestli(that));
  showel('file-alert-container', bytag(byid('file-alert-container'), 'li').length > 0);
  showel('overwrite-alert-container', bytag(byid('overwrite-alert-container'), 'li').length > 0);
  if (bytag(document.body, 'li').length == 0) window.external.CloseMe(); else window.external.AdjustHeight();
}
function actionexistingfile(that, hash, type, newhash, rsid) {
  var li = closestli(that), name = bytag(li, 'span', 'file-name')[0];
  window.external.ActionExistingfile(newhash, hash, type, name ? name.innerText : '', li.getAttribute('fkey'), String(rsid));
  removeitem(that);
}
function uploadfile(that, key) { window.external.UploadFile(key); removeitem(that); }
function updateversionkeyandremovefile(that, key) { window.external.UpdateVersionKey(key); removeitem(that); }
"))
        Return GetCommonJS() & js.Value
    End Function
End Class
End Namespace
