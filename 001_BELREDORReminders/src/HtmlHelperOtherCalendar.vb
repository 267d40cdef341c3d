Imports System.Xml.Linq
Imports BELREDOR.Common

''' <summary>
''' Style sheets and script of the "other calendar" page (AddOtherCalendar.GetHtml): name and
''' iCal address, colour picker, delete, save through window.external.SaveUserCalendar.
''' </summary>
Partial Public Class HtmlHelper

    Public Shared Function GetOtherCalendarStyles() As String
        Return <css><![CDATA[
body { margin: 0; padding: 12px 16px; font-family: 'Segoe UI', Arial, sans-serif; font-size: 12px; color: #333; background: #fff; overflow: hidden; }
.input-row { position: relative; padding: 6px 0; }
.input-row.b-border { border-bottom: 1px solid #ddd; }
.input-row.b-border.focus { border-bottom-color: #2196F3; }
.input-row.nomargin { margin: 0; }
.input-row.info { color: #888; font-size: 11px; }
.caption { color: #888; font-size: 11px; }
.text-input { width: 100%; border: 0; outline: none; padding: 4px 0; font-size: 13px; background: transparent; color: inherit; }
.buttons { position: relative; height: 28px; }
.p-top-10 { padding-top: 10px; }
.color-picker { display: inline-block; width: 20px; height: 20px; border-radius: 50%; cursor: pointer; vertical-align: middle; }
.delete { margin-left: 10px; cursor: pointer; vertical-align: middle; display: none; }
.delete.show { display: inline-block; }
.load { margin-left: 10px; vertical-align: middle; display: none; }
.load.show { display: inline-block; }
.alert { margin-left: 8px; color: #e53935; vertical-align: middle; }
.pull-right { float: right; margin-left: 6px; }
#color-picker-ddl { display: none; position: absolute; left: 10px; bottom: 50px; width: 196px; padding: 6px; background: #fff; border: 1px solid #ccc; box-shadow: 0 2px 6px rgba(0,0,0,.2); z-index: 10; }
#color-picker-ddl.show { display: block; }
#color-picker-ddl ul { list-style: none; margin: 0; padding: 0; max-height: 120px; overflow: hidden; }
#color-picker-ddl li { float: left; margin: 3px; }
#color-picker-ddl li.selected .scolor { box-shadow: 0 0 0 2px #333; }
.scolor { display: block; width: 20px; height: 20px; border-radius: 50%; cursor: pointer; }
]]></css>.Value
    End Function

    Public Shared Function GetOtherCalendarThemeCss() As String
        Return <css><![CDATA[
body.dark-theme { color: #ddd; background: #2b2b2b; }
body.dark-theme .input-row.b-border { border-bottom-color: #555; }
body.dark-theme .caption, body.dark-theme .input-row.info { color: #aaa; }
body.dark-theme #color-picker-ddl { background: #333; border-color: #555; }
body.dark-theme #color-picker-ddl li.selected .scolor { box-shadow: 0 0 0 2px #eee; }
]]></css>.Value
    End Function

    Public Shared Function GetOtherCalendarSlimScrollBarCSS() As String
        Return SlimScrollBarHtml.GetCSS("#color-picker-ddl ul", "#color-picker-ddl ul:hover ~ .slim-rail.on")
    End Function

    Public Shared Function GetOtherCalendarSlimScrollBarJS() As String
        Return SlimScrollBarHtml.GetJS()
    End Function

    Public Shared Function GetOtherCalendarJS() As String
        Dim trashIcon As String = EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png", True)
        Dim trashRedIcon As String = EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png", True)
        Dim js As String = <js><![CDATA[
var TRASH_ICON = '{0}', TRASH_RED_ICON = '{1}';
function setbodyclassname(classname) { document.body.className = classname; }
function namefocus() { var t = document.getElementById('txtname'); if (t) t.focus(); }
function showdeleteicon(val) {
  var img = document.getElementById('imgdelete');
  img.className = (val == '1') ? 'delete show' : 'delete';
}
function loadothercalendar(name, url, color) {
  document.getElementById('txtname').value = name;
  document.getElementById('txturl').value = url;
  setcolor(color);
  namefocus();
}
function setcolor(color) {
  if (!color) return;
  document.getElementById('colorpicker').style.backgroundColor = color;
  var lis = document.getElementById('color-picker-ddl').getElementsByTagName('li');
  for (var i = 0; i < lis.length; i++) {
    lis[i].className = ('#' + lis[i].id).toLowerCase() == color.toLowerCase() ? 'selected' : '';
  }
}
function getcolor() {
  var lis = document.getElementById('color-picker-ddl').getElementsByTagName('li');
  for (var i = 0; i < lis.length; i++) { if (lis[i].className == 'selected') return '#' + lis[i].id; }
  return '#de6800';
}
function dblclickfocus(row) { var t = row.getElementsByTagName('input'); if (t.length) t[0].select(); }
function onfocusctrl(ctrl) { ctrl.parentElement.className += ' focus'; }
function onblurctrl(ctrl) { ctrl.parentElement.className = ctrl.parentElement.className.replace(' focus', ''); }
function changedeleteimg(img) { img.src = (img.src.indexOf('trash_14_red') >= 0) ? TRASH_ICON : TRASH_RED_ICON; }
function showcolorpicker(that, e) {
  var ddl = document.getElementById('color-picker-ddl');
  ddl.className = (ddl.className.indexOf('show') >= 0) ? 'bottom' : 'bottom show';
  if (e) { e.cancelBubble = true; if (e.stopPropagation) e.stopPropagation(); }
}
function selectcolor(span) {
  setcolor('#' + span.parentElement.id);
  document.getElementById('color-picker-ddl').className = 'bottom';
}
document.onclick = function () { var ddl = document.getElementById('color-picker-ddl'); if (ddl) ddl.className = 'bottom'; };
function saveothercalendar(btn) {
  var name = document.getElementById('txtname').value.replace(/^\s+|\s+$/g, '');
  var url = document.getElementById('txturl').value.replace(/^\s+|\s+$/g, '');
  var status = document.getElementById('status');
  if (name == '') { status.innerText = 'Please enter a name'; namefocus(); return; }
  if (url == '') { status.innerText = 'Please enter the calendar address'; document.getElementById('txturl').focus(); return; }
  status.innerText = '';
  document.getElementById('imgload').className = 'load show';
  btn.disabled = true;
  window.external.SaveUserCalendar(name, url, getcolor());
}
]]></js>.Value
        Return js.Replace("{0}", trashIcon).Replace("{1}", trashRedIcon)
    End Function
End Class
