Imports Newtonsoft.Json
Imports BELREDOR.DynamicControls
Imports BELREDOR.OMDB
Partial Public Class HtmlHelper
  ''' <summary>
  ''' Builds the whole script for the admin page as a string on every call. The page calls back
  ''' through window.external into members named AddNewHoliDayRow, GetDateDisplay,
  ''' SaveCalendarSettings, AddNewLeaveTypeRow, EditLeaveTypes, SaveLeaveTypes, EditCalendar,
  ''' EditApprover, DeleteApprover, UpdateLeaveStatusAndComments, LoadLeaveReport, AdvancedSearch,
  ''' ChangeDate, ApplyCustomDate, DoUpDate, DoDownDate and SaveSelfApproval, so renaming any of
  ''' them means changing the matching call in this script too.
  ''' </summary>
  Public Shared Function GetMainJS() As String
    ' Each embedded source is spliced verbatim into a src="..." attribute that sits inside a
    ' single-quoted JavaScript string, so the value must contain neither a single nor a double
    ' quote. jsimgclosegc feeds the remove icon of a non-working-day tag, and jsimgtrash_14 feeds
    ' the delete icon of a non-default approver row.
    Dim jsimgclosegc = EmbedImageToSourcePath(My.Resources.closegc, "closegc.png")
    ' The trash image is added only when adddisplayapprover creates a new row and isdefault is the
    ' string '0'. If a row with the same aid_ id already exists, only its users cell is rewritten,
    ' so that row's icon is left alone. A click on the trash cell stops the event from reaching
    ' the row's showapproverdetails handler. It then asks for confirmation, deletes the row and
    ' calls DeleteApprover with the row id minus its 'aid_' prefix, so 'aid_42' sends '42'.
    Dim jsimgtrash_14 = EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png")
    ' On hover, changetrashicon does not load another image. It rewrites the src text, replacing
    ' 'trash_14.png' with 'trash_14_red.png' or the reverse, and it tests for the red name first.
    ' The icon therefore changes only if the current src contains one of those two file names. If
    ' it contains neither, both replace calls leave src as it was.
    Dim jsimgtrash_14_red = EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png")

    ' Each "]]><%= ... %><![CDATA[" pair closes the CDATA section, inserts a Visual Basic
    ' expression as element text and reopens the section. This is how the image sources reach the
    ' script. The literal text "]]>" must not appear anywhere else in the script, or the CDATA
    ' section ends early and the XML literal no longer compiles.
    Dim script = <js><![CDATA[
function rgb2hex(rgb) {
  if (rgb.search("rgb") == -1) {
    return rgb;
  }
  else if (rgb == 'rgba(0, 0, 0, 0)') {
    return 'transparent';
  }
  else {
    rgb = rgb.match(/^rgba?\((\d+),\s*(\d+),\s*(\d+)(?:,\s*(\d+))?\)$/);
    function hex(x) {
      return ("0" + parseInt(x).toString(16)).slice(-2);
    }
    return "#" + hex(rgb[1]) + hex(rgb[2]) + hex(rgb[3]);
  }
}
function onkeyupholidayevent(that) {
  var par = document.getElementById('holidays-table');
  var rowscount = par.getElementsByTagName('tbody')[0].rows.length;
  var tr = that.parentNode.parentNode;
  var holidayname = getElementsByClassName(tr, "holiday-name")[0];
  if (holidayname.value == '') return;
  if (rowscount - 1 == tr.rowIndex) {
    addholidaynewrow();
  }
}
function addholidayrow(td1html, td2html, td3html, td4html) {
  var par = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  var row = par.insertRow(par.rows.length);
  var cell1 = row.insertCell(-1);
  cell1.innerHTML = td1html;
  /*cell1.className = 'p-left-0';*/
  cell1.width = 250;

  var cell2 = row.insertCell(-1);
  cell2.innerHTML = td2html;

  var cell3 = row.insertCell(-1);
  cell3.innerHTML = td3html;
  cell3.width = 150;

  var cell4 = row.insertCell(-1);
  cell4.innerHTML = td4html;
  cell4.width = 20;

  initializenewrowholidaydatepicker(row);
}
function addholidaynewrow() {
  window.external.AddNewHoliDayRow();
}
function onholidaydatechange(that){
  var par = that.parentNode;
  var span = par.getElementsByTagName('span')[0];
  var row = par.parentNode.parentNode;  
  var chkbox = getElementsByClassName(row, 'holiday-year')[0];
  var iseveryyear=0;
  if(chkbox.checked) iseveryyear=1;
  span.innerHTML = window.external.GetDateDisplay(that.value, iseveryyear);
}
function onholidaycheckboxchange(that) {
  var par = that.parentNode.parentNode.parentNode;
  var tbox = getElementsByClassName(par, 'holiday-date')[0];
  onholidaydatechange(tbox);
}
function removeholidayrow(that) {
  var par = document.getElementById('holidays-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
}
function clearholidayrows() {
  var table = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  table.innerHTML='';
  destroyholidaydatepicker();
}
function collectholidays() {
  var table = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  var row;
  var holidays = '';
  var dt, name, everyyear;

  for (var i = 0; i < table.rows.length; i++) {
    row = table.rows[i];
    name = getElementsByClassName(row, 'holiday-name')[0].value;
    if(name == '') continue;
    dt = getElementsByClassName(row, 'holiday-date')[0].value;
    everyyear = 0;
    if (getElementsByClassName(row, 'holiday-year')[0].checked) everyyear = 1;
    holidays += dt + '||' + name + '||' + everyyear + ';';
  }
  if (holidays != '') {
    holidays = holidays.substring(0, holidays.length - 1);
  }
  return holidays;
}
function togglecalendarbuttonenabled(val) {
  var btn = document.getElementById('savecalendar');
  if (val == 0) {
    btn.disabled = true;
    btn.className += ' disabled';
  } else {
    btn.disabled = false;
    btn.className = btn.className.replace(/disabled/g, '');
  }
}
function savecalendarsettings(that) {
  var starttime = document.getElementById("txtcalendartime").value;
  var nonworkingdays = collectnonworkingdays();
  var holidays = collectholidays();
  showcalendarloadicon(1);
  togglecalendarbuttonenabled(0);
  window.external.SaveCalendarSettings(starttime, nonworkingdays, holidays);
}
function onleavetypekeyupevent(that) {
  var par = document.getElementById('leave-type-table');
  var rowscount = par.getElementsByTagName('tbody')[0].rows.length;
  var tr = that.parentNode.parentNode;
  if (rowscount - 1 == tr.rowIndex) {
    addleavetypenewrow();
  }
}
function clearleavetyperows() {
  document.getElementById('leave-type-table').getElementsByTagName('tbody')[0].innerHTML="";
}
function addleavetyperow(id, td1html, td2html, td3html) {
  var ftable = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var newRow = ftable.insertRow(ftable.rows.length);
  newRow.setAttribute("typeid", id);

  var cell1 = newRow.insertCell(-1);
  cell1.innerHTML = td1html;

  var cell2 = newRow.insertCell(-1);
  cell2.setAttribute("width", 30);
  cell2.innerHTML = td2html;

  var cell3 = newRow.insertCell(-1);
  cell3.setAttribute("width", 30);
  cell3.innerHTML = td3html;
}
function addleavetypenewrow() {
  window.external.AddNewLeaveTypeRow();
}
function removeleavetyperow(that) {
  var par = document.getElementById('leave-type-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
}
function focusleavetypelastrow() {
  var par = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var row =par.rows[ par.rows.length-1];
  getElementsByClassName(row, "ltype-name")[0].focus();
}
function focusholiydayslastrow() {
  var par = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  var row = par.rows[par.rows.length - 1];
  getElementsByClassName(row, "holiday-name")[0].focus();
}
function showcolorpicker(that, e) {
  var td = that.parentNode;
  var tr = td.parentNode;
  var par = document.getElementById('edit-type');
  var editcontainer = getElementsByClassName(par, "edit-type-container")[0];
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.setAttribute("pindx", tr.rowIndex);
  colorpicker.style.display = 'block';
  colorpicker.style.left = e.clientX - colorpicker.offsetWidth;
  colorpicker.style.top = e.clientY - colorpicker.offsetHeight + 20;
}
function oneditscroll() {
  hidecolorpicker();
}
function hidecolorpicker() {
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.style.display = 'none';
}
function selectcolor(that) {
  var colorpicker = document.getElementById('color-picker-ddl');
  var rowindex = colorpicker.getAttribute("pindx");
  var par = document.getElementById('leave-type-table');
  var tr = par.getElementsByTagName('tbody')[0].rows[rowindex];
  var span = getElementsByClassName(tr, "color-picker")[0];
  span.style.backgroundColor = '#' + that.parentNode.id;
  hidecolorpicker();
}
function editleavetype() {
  var btnsave = document.getElementById('saveleavetype');
  var btncancel = document.getElementById('canceleavetype');
  var displaystatus = document.getElementById('display-type');
  var editstatus = document.getElementById('edit-type');

  btnsave.style.display = 'inline';
  btncancel.style.display = 'inline';

  displaystatus.style.display = 'none';
  editstatus.style.display = 'block';
  window.external.EditLeaveTypes();
}
function canceleavetype() {
  showleavetypeloadicon(0);
  toggleleavetypebuttonenabled(1);
  //var btnedit = document.getElementById('editleavetype');
  var btnsave = document.getElementById('saveleavetype');
  var btncancel = document.getElementById('canceleavetype');
  var displaystatus = document.getElementById('display-type');
  var editstatus = document.getElementById('edit-type');

  //btnedit.style.display = 'inline';
  btnsave.style.display = 'none';
  btncancel.style.display = 'none';

  displaystatus.style.display = 'block';
  editstatus.style.display = 'none';
}
function toggleleavetypebuttonenabled(val) {
  var btn = document.getElementById('saveleavetype');
  if (val == 0) {
    btn.disabled = true;
    btn.className += ' disabled';
  } else {
    btn.disabled = false;
    btn.className = btn.className.replace(/disabled/g, '');
  }
}
function saveleavetype() {
  showleavetypeloadicon(1);
  toggleleavetypebuttonenabled(0);
  var leavetypes = collectleavetypes();
  leavetypes = leavetypes.substring(0, leavetypes.length - 1);
  window.external.SaveLeaveTypes(leavetypes);
}
function editcalendar() {
  document.getElementById("calendar-display-view").style.display = 'none';
  document.getElementById("calendar-detail-view").style.display = 'block';
  window.external.EditCalendar();
}
function showdisplaycalendar() {
  showcalendarloadicon(0);
  togglecalendarbuttonenabled(1);
  document.getElementById("calendar-display-view").style.display = 'block';
  document.getElementById("calendar-detail-view").style.display = 'none';
}
function assigndisplayleavetype(html) {
  var par = document.getElementById('display-type');
  var container = getElementsByClassName(par, "dtype-container")[0];
  container.innerHTML = html;
}
function adddisplayleavetype(html) {
  var par = document.getElementById('display-type');
  var container = getElementsByClassName(par, "dtype-container")[0];
  container.innerHTML += html;
}
function collectleavetypes() {
  var par = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var rowcount = par.rows.length;
  var taskname;
  var taskcolor;
  var fullstatus = '';
  var ltypeid = 0;
  var row;

  for (var i = 0; i < rowcount; i++) {
    ltypeid = 0;
    taskname = '';
    taskcolor = '';
    row = par.rows[i];
    ltypeid = row.getAttribute("typeid");
    taskname = getElementsByClassName(row, "ltype-name")[0].value;
    if (taskname == '') continue;
    taskcolor = getElementsByClassName(row, "color-picker")[0].style.backgroundColor;
    fullstatus += ltypeid + '||' + taskname + '||' + rgb2hex(taskcolor) + ';';
  }
  return fullstatus;
}
function showleavetypeloadicon(val) {
  var par = getElementsByClassName(document, "edit-type")[0];
  var img = getElementsByClassName(par, "load")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showcalendarloadicon(val) {
  var par = document.getElementById('calendar-detail-view');
  var img = getElementsByClassName(par, "load")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showapproverloadicon(val) {
  var par = document.getElementById('approver-details');
  var img = getElementsByClassName(par, "load")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function deselectallmenu() {
  document.getElementById('leave_approve').style.display = 'none';
  document.getElementById('leave_approvers').style.display = 'none';
  document.getElementById('leave_calendar').style.display = 'none';
  document.getElementById('leave_types').style.display = 'none';
  document.getElementById('leave_report').style.display = 'none';

  var ul = document.getElementById('ul-tab');
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    lis[i].className = lis[i].className.replace(/active/g,'');
  }
}
function selectmenu(contentid) {
  deselectallmenu();
  var li = document.getElementById('li_' + contentid);
  li.className = li.className + ' active';
  document.getElementById(contentid).style.display = 'block';
  if(contentid == 'leave_report'){
    var img = document.getElementById('report-zoom');
    img.src = img.src.replace('zoom_out.png', 'zoom_in.png');
    loadleavereport(1);
  }
}
var STARTIMETPICKER, STARTDATEPICKER, ENDDATEPICKER;
var ARRAYHOLIDAYDATEPICKER = [];
function documentinit() {
  STARTDATEPICKER = rome(txtstartdate, { time: false, weekStart: 1 });
  ENDDATEPICKER = rome(txtenddate, { time: false, weekStart: 1 });
  STARTIMETPICKER = rome(txtcalendartime, { date: false });
  initializeholidaydatepicker();
  hideMsClearButton();
}
/* Inject a stylesheet at runtime to hide IE's auto-rendered ::-ms-clear
   (the X clear icon) inside text inputs. Done via JS so the rule is added
   directly to the document's stylesheets after load, bypassing any earlier
   stylesheet/cascade issues that prevented the CSS-only rule from sticking. */
function hideMsClearButton() {
  try {
    var style = document.createElement('style');
    style.type = 'text/css';
    var rule = 'input::-ms-clear,input::-ms-reveal{display:none !important;width:0 !important;height:0 !important;visibility:hidden !important;}';
    if (style.styleSheet) {
      style.styleSheet.cssText = rule;
    } else {
      style.appendChild(document.createTextNode(rule));
    }
    document.getElementsByTagName('head')[0].appendChild(style);
  } catch (e) {}
}
function initializeholidaydatepicker() {
  var par = document.getElementById('holidays-table');
  var trows = par.getElementsByTagName('tbody')[0].rows;
  var trow, tbox;

  ARRAYHOLIDAYDATEPICKER = [];
  for (i = 0; i < trows.length; i++) {
    trow = trows[i];
    tbox = getElementsByClassName(trow, 'holiday-date')[0];
    ARRAYHOLIDAYDATEPICKER[ARRAYHOLIDAYDATEPICKER.length] = rome(tbox, { time: false, weekStart: 1 });
  }
}
function initializenewrowholidaydatepicker(trow) {
  var tbox = getElementsByClassName(trow, 'holiday-date')[0];
  ARRAYHOLIDAYDATEPICKER[ARRAYHOLIDAYDATEPICKER.length] = rome(tbox, { time: false, weekStart: 1 });
}
function destroyholidaydatepicker() {
  if (ARRAYHOLIDAYDATEPICKER.length == 0) return;
  for (i = 0; i < ARRAYHOLIDAYDATEPICKER.length; i++) {
    ARRAYHOLIDAYDATEPICKER[i].destroy();
  }
  ARRAYHOLIDAYDATEPICKER = [];
}
function onnonworkingdaykeypress(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 13: //enter
      selectactivenonworkingday();
      break;
  }
}
function onnonworkingdaykeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 8: //backspace
      var svalue = that.value.toLowerCase();
      if (svalue == '') {
        removelastnonworkingday();
      }
      return;
    case 9: //tab
      document.getElementById('au_nonworkingday').style.display='none';
      break;
  }
}
function selectactivenonworkingday() {
  var par = document.getElementById("au_nonworkingday");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    if (lis[i].style.display != 'none' && lis[i].className.indexOf('active') > -1) {
      addnonworkingdayhtml(lis[i].innerText, 1);
      par.style.display = 'none';
      break;
    }
  }
}
function appendleavepending(html) {
  var par = document.getElementById("pending-leaves");
  par.innerHTML += html;
  checkleavesavailable();
}
function checkandaddleavepending(id, html) {
  var par = document.getElementById("pending-leaves");
  var leave = document.getElementById("la_" + id);
  if(leave){
    leave.outerHTML = html;
  }else{
    par.innerHTML += html;
  }
  rearrangeheight();
}
function resetnonworkingdaymenus() {
  var par = document.getElementById("au_nonworkingday");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    lis[i].style.display = 'block';
    lis[i].className = lis[i].className.replace(/active/g, '');
  }
  lis[0].className += ' active';
}
function keydownnonworkingdaymenu() {
  var par = document.getElementById("au_nonworkingday");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var ismatched = false;
  var nextindx = 0;

  for (i = 0; i < lis.length; i++) {
    if (lis[i].style.display != 'none') {
      if (ismatched) {
        nextindx = i;
        break;
      }
      if (lis[i].className.indexOf('active') > -1) {
        lis[i].className = lis[i].className.replace(/active/g, '');
        ismatched = true;
      }
    }
  }
  lis[nextindx].className += ' active';
}
function keyupnonworkingdaymenu() {
  var par = document.getElementById("au_nonworkingday");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var ismatched = false;
  var nextindx = lis.length -1;

  for (i = lis.length - 1; i >= 0; i--) {
    if (lis[i].style.display != 'none') {
      if (ismatched) {
        nextindx = i;
        break;
      }
      if (lis[i].className.indexOf('active') > -1) {
        lis[i].className = lis[i].className.replace(/active/g, '');
        ismatched = true;
      }
    }
  }
  lis[nextindx].className += ' active';
}
function removelastnonworkingday() {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName("li");

  if (lis.length > 1) {
    lis[lis.length - 2].remove();
    selectnonworkingdays();
  }
}
function onnonworkingdaykeyup(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  var svalue = that.value.toLowerCase();

  switch (keypressed) {
    case 13: //enter
      return;
    case 38: //up arrow
      keyupnonworkingdaymenu();
      return;
    case 40: //down arrow
      keydownnonworkingdaymenu();
      return;
  }
  var par = document.getElementById("au_nonworkingday");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var ismatched = false;

  if (svalue == '') {
    ismatched = true;
    resetnonworkingdaymenus();
  }else{
    for (i = 0; i < lis.length; i++) {
      if (lis[i].innerText.toLowerCase().indexOf(svalue,0) >-1 ) {
        lis[i].style.display = 'block';
        if (ismatched == false) lis[i].className += ' active';
        ismatched = true;
      } else {
        lis[i].style.display = 'none';
      }
    }
  }
  par.style.display = 'block';
  if (ismatched == false) {
    par.style.display = 'none';
    resetnonworkingdaymenus();
  }
}
function addnonworkingday(that, e) {
  if (e.keyCode == 13) {
    if (that.value == '') return;
    var tag = that.value;
    addnonworkingdayhtml(tag, 1);
    that.value = '';
    //window.external.AddContactTag(tag);
  }
}
function checknonworkingdayexists(value) {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName("li");

  for (var i = 0; i < lis.length; i++) {
    if (lis[i].innerText == value) {
      return true;
    }
  }
  return false;
}
function addnonworkingdayhtml(value, isfocus) {
  var ul = document.getElementById('ul-non-working-days');

  if (checknonworkingdayexists(value) == false) {
    var li = document.createElement("li");
    li.innerHTML = value + '<img src="]]><%= jsimgclosegc %><![CDATA[" onclick="javascript:removenonworkingday(this);" onmouseover ="javascript:mouseovercloseimage(this);" onmouseout ="javascript:mouseoutcloseimage(this);"  />';
    li.setAttribute("onmouseover", "javascript: toggleimage(this, true);");
    li.setAttribute("onmouseout", "javascript: toggleimage(this, false);");
    //ul.appendChild(li);
    var lis = ul.getElementsByTagName('li');
    ul.insertBefore(li, lis[lis.length - 1]);
  }
  var tbox = document.getElementById('addnonworkingday');
  tbox.value = '';
  if(isfocus==1){
    tbox.focus();
  }
  resetnonworkingdaymenus();
}
function removenonworkingdayhtmltag(value) {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName("li");
  for (var i = lis.length - 1; i >= 0 ; i--) {
    if (lis[i].innerText == value) {
      lis[i].remove();
      return;
    }
  }
}
function removenonworkingday(that) {
  var par = that.parentElement;
  par.remove();
  //window.external.RemoveContactTag(par.innerText);
}
function clearnonworkingday() {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName("li");
  for (var i = lis.length - 2; i >= 0 ; i--) {
    lis[i].remove();
  }
}
function collectnonworkingdays() {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName("li");
  var nwdays = '';

  for (var i = 0; i < lis.length-1; i++) {
    if(lis[i].innerText =='') continue;
    nwdays  = nwdays +  lis[i].innerText + ',';
  }
  if(nwdays!=''){
    nwdays = nwdays.substring(0, nwdays.length - 1);
  }
  return nwdays;
}
function arrayincludes(arr, k) {
  for (var i = 0; i < arr.length; i++) {
    if (arr[i] === k || (arr[i] !== arr[i] && k !== k)) {
      return true;
    }
  }
  return false;
}
function selectnonworkingdays() {
  var nwdays = collectnonworkingdays();
  var anwdays = nwdays.split(",");
  var par = document.getElementById("au_nonworkingday");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    if (arrayincludes(anwdays,lis[i].innerText)) {
      lis[i].className += ' selected';
    } else {
      lis[i].className = lis[i].className.replace(/selected/g,'');
    }
  }
}
function toggleimage(that, val) {
  var img = that.getElementsByTagName('img')[0];
  if (val) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
 function changeimgonmouseover(that) {
  var img = that.getElementsByTagName('img')[0];
  var mouseinimg = img.getAttribute('mouseinimg');
  var mouseoutimg = img.getAttribute('mouseoutimg');

  if (img.src.indexOf(mouseinimg) > -1) {
    img.src = img.src.replace(mouseinimg, mouseoutimg);
  } else {
    img.src = img.src.replace(mouseoutimg, mouseinimg);
  }
}
function changeaddapprovericon(that) {
  if (that.src.indexOf('plus_icon_b.png') > -1) {
    that.src = that.src.replace('plus_icon_b.png', 'plus_icon.png');
  } else {
    that.src = that.src.replace('plus_icon.png', 'plus_icon_b.png');
  }
}
function changemoremenu(that) {
  if (that.src.indexOf('more_menu_b_16.png') > -1) {
    that.src = that.src.replace('more_menu_b_16.png', 'more_menu_16.png');
  } else {
    that.src = that.src.replace('more_menu_16.png', 'more_menu_b_16.png');
  }
}
function changetrashicon(that) {
  if (that.src.indexOf('trash_14_red.png') > -1) {
    that.src = that.src.replace('trash_14_red.png', 'trash_14.png');
  } else {
    that.src = that.src.replace('trash_14.png', 'trash_14_red.png');
  }
}
function changeupdateicon(that) {
  if (that.src.indexOf('sort_up_blue_16.png') > -1) {
    that.src = that.src.replace('sort_up_blue_16.png', 'sort_up_16.png');
  } else {
    that.src = that.src.replace('sort_up_16.png', 'sort_up_blue_16.png');
  }
}
function changedowndateicon(that) {
  if (that.src.indexOf('sort_down_blue_16.png') > -1) {
    that.src = that.src.replace('sort_down_blue_16.png', 'sort_down_16.png');
  } else {
    that.src = that.src.replace('sort_down_16.png', 'sort_down_blue_16.png');
  }
}
function showapproverdetails(approverid) {
  var list = document.getElementById("approver-list");
  var detail = document.getElementById("approver-details");
  var header = document.getElementById("approver-details-header");

  list.style.display = 'none';
  detail.style.display = 'block';
  if(parseInt(approverid) > 0){
    header.innerHTML = header.getAttribute('header2');
    document.getElementById('fsearch').focus();
  }else{
    header.innerHTML = header.getAttribute('header1');
    var ul = document.getElementById('ui-approver');
    var li = getElementsByClassName(ul, 'noborder')[0];
    li.style.display = 'inline-block';
    document.getElementById('asearch').focus();
  }
  updatestatus('');
  window.external.EditApprover(approverid);
}
function showapproverlist() {
  var list = document.getElementById("approver-list");
  var detail = document.getElementById("approver-details");
  list.style.display = 'block';
  detail.style.display = 'none';
  showapproverloadicon(0);
  toggleapproverbuttonenabled(1);
}
function removedisplayapprover(that, e) {
  e.stopPropagation();
  var result = confirm("Are you sure to delete?");
  if(result == false) return;
  var par = document.getElementById('approvers-table');
  var tr = that.parentNode;
  var approverid = tr.id.replace('aid_','');
  par.deleteRow(tr.rowIndex);
  window.external.DeleteApprover(approverid);
}
function removeuser(that) {
  var par = that.parentElement;
  if (par) par.remove();
}
function adddisplayapprover(approverid, username, users, isdefault) {
  var tr = document.getElementById('aid_' + approverid);
  if (tr) {
    var alltd = tr.getElementsByTagName("td");
    alltd[1].innerHTML = users;
  } else {
    var ftable = document.getElementById('approvers-table').getElementsByTagName('tbody')[0];
    var newRow = ftable.insertRow(ftable.rows.length);
    newRow.id = 'aid_' + approverid;
    newRow.setAttribute('onclick', 'showapproverdetails(' + approverid + ')');

    var cell1 = newRow.insertCell(-1);
    cell1.innerHTML = username;

    var cell2 = newRow.insertCell(-1);
    cell2.innerHTML = users;

    var cell3 = newRow.insertCell(-1);
    cell3.width = 20;
    if(isdefault=='0'){
      cell3.setAttribute('onclick', 'removedisplayapprover(this, event)');
      cell3.innerHTML = '<img src="]]><%= jsimgtrash_14 %><![CDATA[" onmouseover="changetrashicon(this)" onmouseout="changetrashicon(this)" />';
    }
  }
}
function updatedisplaycalendar(starttime, nonworkingdays) {
  var par = document.getElementById('calendar-display-view');
  document.getElementById('office-start-time').innerHTML = starttime;
  document.getElementById('non-working-days').innerHTML = nonworkingdays;
}
function editcalendarstarttime(starttime) {
  document.getElementById('txtcalendartime').value = starttime;
}
function cleardisplayholiday() {
  var ftable = document.getElementById('holidays-display-table').getElementsByTagName('tbody')[0];
  ftable.innerHTML = '';
}
function adddisplayholiday(name, dt) {
  var ftable = document.getElementById('holidays-display-table').getElementsByTagName('tbody')[0];
  var newRow = ftable.insertRow(ftable.rows.length);

  var cell1 = newRow.insertCell(-1);
  /*cell1.className = 'p-left-0';*/
  cell1.innerHTML = dt;
  cell1.width = 150;

  var cell2 = newRow.insertCell(-1);
  cell2.className = 'caption-bold caption-w';
  cell2.innerHTML = name;
}
function deleteleavependings(eventids) {
  var aeventid = eventids.split(',');
  for (var i=0; i<aeventid.length; i++){
    deleteleavepending(aeventid[i]);
  }
  rearrangeheight();
}
function deleteleavepending(eventid) {
  var par = document.getElementById('la_' + eventid);
  if(par) par.remove();
}
function updateleavestatus(eventid, statusid, rsid) {
  var par = document.getElementById('la_' + eventid);
  var comments = getElementsByClassName(par, 'approver-comments')[0].innerText;
  deleteleavepending(eventid);
  checkleavesavailable();
  window.external.UpdateLeaveStatusAndComments(eventid, statusid, comments, rsid);
  rearrangeheight();
}
function checkleavesavailable() {
  var par = document.getElementById('leave_approve');
  var leaves = getElementsByClassName(par, 'col-3');
  var notfound = document.getElementById('not-found');
  if (leaves.length > 0) {
    notfound.style.display = 'none';
  } else {
    notfound.style.display = 'block';
  }
}
function onfocusctrl(that) {
  switch (that.id) {
    case "asearch":
    case "fsearch":
    case "fsearch-notifyuser":
      that = that.parentElement.parentElement;
      break;
  }
  var el = that.parentElement;
  if (el) {
    if (el.className.indexOf('active') == -1) {
      el.className = el.className + ' active';
    }
  }
}
function onblurctrl(that) {
  switch (that.id) {
    case "asearch":
    case "fsearch":
    case "fsearch-notifyuser":
      that = that.parentElement.parentElement;
      break;
  }
  var el = that.parentElement;
  if (el) {
    that.parentElement.className = that.parentElement.className.replace(/active/g, '');
  }
}
function updatestatus(msg) {
  var status = document.getElementById('status');
  status.innerHTML = msg;
}

//Leave Report
function changereportzoomicon(that) {
  if (that.src.indexOf('zoom_in') > -1) {
    if (that.src.indexOf('zoom_in_b.png') > -1) {
      that.src = that.src.replace('zoom_in_b.png', 'zoom_in.png');
    } else {
      that.src = that.src.replace('zoom_in.png', 'zoom_in_b.png');
    }
  } else {
    if (that.src.indexOf('zoom_out_b.png') > -1) {
      that.src = that.src.replace('zoom_out_b.png', 'zoom_out.png');
    } else {
      that.src = that.src.replace('zoom_out.png', 'zoom_out_b.png');
    }
  }
}
function changereportexport(that) {
  if (that.src.indexOf('export_csv_b.png') > -1) {
    that.src = that.src.replace('export_csv_b.png', 'export_csv.png');
  } else {
    that.src = that.src.replace('export_csv.png', 'export_csv_b.png');
  }
}
function showreportzoom(that) {
  var type;
  if (that.src.indexOf('zoom_in') > -1) {
    that.src = that.src.replace('zoom_in.png', 'zoom_out.png');
    that.src = that.src.replace('zoom_in_b.png', 'zoom_out_b.png');
    type ='2';
  } else {
    that.src = that.src.replace('zoom_out.png', 'zoom_in.png');
    that.src = that.src.replace('zoom_out_b.png', 'zoom_in_b.png');
    type ='1';
  }
  loadleavereport(type);
}
function showdetailreport() {
  var img = document.getElementById('report-zoom');
  showreportzoom(img);
}
function loadleavereport(type){
  loadreporttable('');
  togglewaitload(1);
  window.external.LoadLeaveReport(type);
}
function loadreporttable(html) {
  var exportimg = document.getElementById('export-report');
  if(html != ''){
    togglewaitload(0);
    exportimg.style.display ='inline';
  }else{
    exportimg.style.display ='none';
  }
  var par = document.getElementById('leave_report_container');
  par.innerHTML = html;
  setreporttableheight();
}
function addleavesummary(userid, displayname, leavecnt, permissioncnt, pendingcnt, declinedcnt, cancelledcnt, totcnt) {
  var tr = document.getElementById('lsuid_' + userid);
  if (tr) {
    var alltd = tr.getElementsByTagName("td");
    alltd[1].innerHTML = zerotoempty(leavecnt);
    alltd[2].innerHTML = zerotoempty(permissioncnt);
    alltd[3].innerHTML = zerotoempty(pendingcnt);
    alltd[4].innerHTML = zerotoempty(declinedcnt);
    alltd[5].innerHTML = zerotoempty(cancelledcnt);
    alltd[6].innerHTML = zerotoempty(totcnt);
  } else {
    var ftable = document.getElementById('summary-report-table').getElementsByTagName('tbody')[0];
    var newRow = ftable.insertRow(ftable.rows.length);
    newRow.id = 'lsuid_' + userid;
    //newRow.setAttribute('onclick', 'showapproverdetails(' + approverid + ')');
    var cell0 = newRow.insertCell(-1);
    cell0.innerHTML = displayname;
    var cell1 = newRow.insertCell(-1);
    cell1.innerHTML = zerotoempty(leavecnt);
    var cell2 = newRow.insertCell(-1);
    cell2.innerHTML = zerotoempty(permissioncnt);
    var cell3 = newRow.insertCell(-1);
    cell3.innerHTML = zerotoempty(pendingcnt);
    var cell4 = newRow.insertCell(-1);
    cell4.innerHTML = zerotoempty(declinedcnt);
    var cell5 = newRow.insertCell(-1);
    cell5.innerHTML = zerotoempty(cancelledcnt);
    var cell6 = newRow.insertCell(-1);
    cell6.innerHTML = zerotoempty(totcnt);
  }
}
function zerotoempty(val){
  return (parseInt(val) > 0? val : "");
}
function togglewaitload(val) {
  var img = document.getElementById('wait-load');
  if (parseInt(val) == 1) {
    img.style.display = 'block';
  } else {
    img.style.display = 'none';
  }
}
function loadreportselectbox(id, options) {
  var cbo = document.getElementById(id);
  cbo.innerHTML = '';
  var drop = document.getElementById(id + '-drop');
  if (drop) drop.innerHTML = '';

  var aoptions = options.split(";");
  var soption, option, displayText;
  for (var i = 0; i < aoptions.length; i++) {
    soption = aoptions[i].split("^");
    displayText = soption[1];
    if (!displayText || displayText.length === 0) displayText = 'All';
    option = document.createElement("option");
    option.text = displayText;
    option.value = soption[0];
    cbo.add(option);
    if (drop) {
      var optDiv = document.createElement('div');
      optDiv.className = 'select-option' + (i === 0 ? ' active' : '');
      optDiv.setAttribute('data-val', soption[0]);
      optDiv.setAttribute('data-text', displayText);
      optDiv.innerHTML = displayText;
      optDiv.onclick = (function(id, val, text) {
        return function(ev) { if (ev) ev.stopPropagation(); selectComboOption(id, val, text); };
      })(id, soption[0], displayText);
      drop.appendChild(optDiv);
    }
  }
  syncSelectLabel(id);
  attachSelectComboGlobalClick();
}
function syncSelectLabel(id) {
  var cbo = document.getElementById(id);
  var lbl = document.getElementById(id + '-label');
  if (cbo && lbl && cbo.selectedIndex >= 0 && cbo.options.length > 0) {
    var t = cbo.options[cbo.selectedIndex].text;
    if (!t || t.length === 0) t = 'All';
    lbl.innerHTML = t;
  }
}
function toggleSelectCombo(evt, id) {
  if (evt) evt.stopPropagation();
  var wrap = document.getElementById(id + '-wrap');
  var drop = document.getElementById(id + '-drop');
  if (!drop || !wrap) return;
  var isOpen = drop.className.indexOf('open') > -1;
  closeAllSelectCombos();
  if (isOpen) return;
  if (drop.parentNode !== document.body) document.body.appendChild(drop);
  var r = wrap.getBoundingClientRect();
  var sLeft = document.documentElement.scrollLeft || document.body.scrollLeft || 0;
  var sTop = document.documentElement.scrollTop || document.body.scrollTop || 0;
  drop.style.left = Math.round(r.left + sLeft) + 'px';
  drop.style.top = Math.round(r.bottom + sTop + 2) + 'px';
  drop.style.minWidth = Math.round(r.width) + 'px';
  drop.className = 'select-drop open';
}
function selectComboOption(id, val, text) {
  var cbo = document.getElementById(id);
  var lbl = document.getElementById(id + '-label');
  if (lbl) lbl.innerHTML = text;
  if (cbo) {
    cbo.value = val;
    var opts = document.querySelectorAll('#' + id + '-drop .select-option');
    for (var i = 0; i < opts.length; i++) {
      opts[i].className = opts[i].getAttribute('data-val') === val ? 'select-option active' : 'select-option';
    }
    var drop = document.getElementById(id + '-drop');
    if (drop) drop.className = 'select-drop';
    if (typeof cbo.onchange === 'function') cbo.onchange();
  }
}
function closeAllSelectCombos() {
  var drops = document.querySelectorAll('.select-drop.open');
  for (var i = 0; i < drops.length; i++) drops[i].className = 'select-drop';
}
function attachSelectComboGlobalClick() {
  if (window._selectComboClickAttached) return;
  window._selectComboClickAttached = true;
  if (document.addEventListener) {
    document.addEventListener('click', function() { closeAllSelectCombos(); });
  } else {
    document.onclick = function() { closeAllSelectCombos(); };
  }
}
function advancedsearch() {
  var sdate = document.getElementById('txtstartdate').value;
  var edate = document.getElementById('txtenddate').value;
  var cboleavetype = document.getElementById('cboleavetype');
  //var letype = document.getElementById('cboleavetype').value;
  var letype = cboleavetype.options[cboleavetype.selectedIndex].text;
  var duration = document.getElementById('cboduration').value;
  var lestatus = document.getElementById('cboleavestatus').value;
  var followers = getfollowers('-report');

  window.external.AdvancedSearch(sdate, edate, letype, duration, lestatus, followers);
}
function updateeventdetails(id, typename, eventon, days, totpermission, approvedname) {
  var tr = document.getElementById('le_' + id);
  if(!tr) return;
  var alltds = tr.getElementsByTagName("td");
  alltds[1].innerHTML = typename;
  alltds[2].innerHTML = eventon;
  alltds[3].innerHTML = days;
  alltds[4].innerHTML = totpermission;
  alltds[5].innerHTML = approvedname;
}
function updateeventstatus(id, approvedcaption) {
  var tr = document.getElementById('le_' + id);
  if(!tr) return;
  var alltds = tr.getElementsByTagName("td");
  alltds[7].innerHTML = approvedcaption;
}
function changedate(dtype) {
  var txtsdate = document.getElementById('txtstartdate');
  var txtedate = document.getElementById('txtenddate');
  var spndtcaption = document.getElementById('spndtcaption');

  var fulldate = window.external.ChangeDate(dtype);
  var afulldate = fulldate.split('||');
  txtsdate.value = afulldate[0];
  STARTDATEPICKER.setValue(txtsdate.value);

  txtedate.value = afulldate[1];
  ENDDATEPICKER.setValue(txtedate.value);

  document.getElementById('spndisplaydate').innerHTML = afulldate[2];
  spndtcaption.innerHTML = afulldate[3];
  spndtcaption.setAttribute('dtype', dtype);
  advancedsearch();
}
function applycustomdate(dtype) {
  var txtsdate = document.getElementById('txtstartdate');
  var txtedate = document.getElementById('txtenddate');
  var spndtcaption = document.getElementById('spndtcaption');
  
  var fulldate = window.external.ApplyCustomDate(txtsdate.value, txtedate.value);
  var afulldate = fulldate.split('||');

  document.getElementById('spndisplaydate').innerHTML = afulldate[0];
  spndtcaption.innerHTML = afulldate[1];
  spndtcaption.setAttribute('dtype', dtype);
  advancedsearch();
}
function doupdate() {
  var txtsdate = document.getElementById('txtstartdate');
  var txtedate = document.getElementById('txtenddate');
  var spndtcaption = document.getElementById('spndtcaption');

  var fulldate = window.external.DoUpDate(spndtcaption.getAttribute('dtype'), txtsdate.value, txtedate.value);
  var afulldate = fulldate.split('||');
  txtsdate.value = afulldate[0];
  STARTDATEPICKER.setValue(txtsdate.value);

  txtedate.value = afulldate[1];
  ENDDATEPICKER.setValue(txtedate.value);

  document.getElementById('spndisplaydate').innerHTML = afulldate[2];
  spndtcaption.innerHTML = afulldate[3];
  advancedsearch();
}
function dodowndate() {
  var txtsdate = document.getElementById('txtstartdate');
  var txtedate = document.getElementById('txtenddate');
  var spndtcaption = document.getElementById('spndtcaption');

  var fulldate = window.external.DoDownDate(spndtcaption.getAttribute('dtype'), txtsdate.value, txtedate.value);
  var afulldate = fulldate.split('||');
  txtsdate.value = afulldate[0];
  STARTDATEPICKER.setValue(txtsdate.value);

  txtedate.value = afulldate[1];
  ENDDATEPICKER.setValue(txtedate.value);

  document.getElementById('spndisplaydate').innerHTML = afulldate[2];
  spndtcaption.innerHTML = afulldate[3];
  advancedsearch();
}
//End Leave Report
function changebackarrow(that) {
  if (that.src.indexOf('arrow_back3_blue.png') > -1) {
    that.src = that.src.replace('arrow_back3_blue.png', 'arrow_back3.png');
  } else {
    that.src = that.src.replace('arrow_back3.png', 'arrow_back3_blue.png');
  }
}
function rearrangeheight() {
  var par = document.getElementById('leave_approve');
  var leaves = getElementsByClassName(par, 'col-3');
  if (leaves.length == 0) return;
  var box, box2;

  for (i = 0; i < leaves.length; i++) {
    leaves[i].style.height='auto';
  }
  var defualtoffsetleft = par.offsetLeft + 20;
  var maxh = 0;
  for (i = 0; i < leaves.length; i++) {
    box = leaves[i];
    if (box.offsetLeft == defualtoffsetleft) {
      if (maxh > 0){
        for (j = i - 1; j >= 0; j--) {
          if (j < 0) break;
          box2 = leaves[j];
          if (!box2) break;
          box2.style.height = maxh + 'px';
          if (box2.offsetLeft == defualtoffsetleft) {
            break;
          }
        }
      }
      maxh = 0;
    }
    if (maxh < box.offsetHeight){
      maxh=box.offsetHeight + 20;
    }
  }
  if (maxh>0){
    for (j = i - 1; j >= 0; j--) {
      if (j < 0) break;
      box2 = leaves[j];
      if (!box2) break;
      box2.style.height = maxh + 'px';
      if (box2.offsetLeft == defualtoffsetleft) {
        break;
      }
    }
  }
}
function oncotenteditabledivkeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 13: //enter
      rearrangeheight();
      break;
  }
}
function showapprovercomments(that) {
  var par = that.parentNode;
  getElementsByClassName(par, 'approver-comments-box')[0].style.display = 'block';
  that.style.display = 'none';
  getElementsByClassName(par, 'approver-comments')[0].focus();
  rearrangeheight();
}
function hidemoremenu() {
  var par = document.getElementById('tab-container');
  par.style.display = 'none';
}
function assignnoapproval(val){
  var chknoapproval = document.getElementById('chknoapproval');
  if(val== "1"){
    chknoapproval.checked = true;
  }else{
    chknoapproval.checked = false;
  }
  setnoapproval(val);
}
function setnoapproval(val){
  var coverapprover = document.getElementById('cover-approver');
  var approveradd = document.getElementById('approver-add');
  if(val== "1"){
    coverapprover.style.display = 'block';
    approveradd.style.display = 'none';
  }else{
    coverapprover.style.display = 'none';
    approveradd.style.display = 'block';
  }
}
function noapprovalchange(that){
  var val="0";
  if(that.checked) val="1";
  setnoapproval(val);
  window.external.SaveSelfApproval(that.checked);
}
function scrollwindow() {
return;
window.external.DebugPrint('scrollwindow');
  var that = document.getElementById("leave_report_container");
  var hasVScroll = false;
  if (that.clientHeight > 0) {
    hasVScroll = that.scrollHeight > that.clientHeight;
  }
  if (detectIE() == 7) { //version 7
    hasVScroll = that.scrollHeight > that.clientHeight;
  }
  if (hasVScroll == false) return;
  var headers = getElementsByClassName(that, "caption-bold");
  var headerlength = headers.length;
  var nextheader;
  var nextelemtop;
  var scrollTop = that.scrollTop;
  var scrollHeight = that.scrollHeight;
  var clientHeight = that.clientHeight;

  for (i = 0; i < headerlength; i++) {
    var sElem = headers[i];
    if (sElem.className.indexOf('caption-sticky') > -1) {
      sElem.className = sElem.className.replace(/caption-sticky/ig, '');
    }
  }

  scrollTop = scrollTop + 42;
  var sElem;
  for (i = 0; i < headerlength; i++) {
    sElem = headers[i];
    nextelemtop = 0;
    if (i + 1 < headerlength) {
      for (var j = i + 1; j < headerlength; j++) {
        nextheader = headers[j];
        if (nextheader.style.display != 'none') {
          nextelemtop = nextheader.offsetTop;
          break;
        }
      }
    }
    window.external.DebugPrint('scrollTop: ' + scrollTop + ',' + (sElem.offsetTop + sElem.offsetHeight) + ',' + (nextelemtop - sElem.offsetHeight) + ',' + nextelemtop);
    if (scrollTop > (sElem.offsetTop + sElem.offsetHeight) && (scrollTop < (nextelemtop - sElem.offsetHeight) || nextelemtop == 0)) {
      sElem.className = sElem.className + ' caption-sticky';
      window.external.DebugPrint('sElem.className: ' + sElem.className);
      return;
    }
  }
}
function setreporttableheight() {
  var leavereport = document.getElementById('leave_report');
  if(leavereport.style.display =='none') return;
  var par = getElementsByClassName(document.body, "report-box")[0];
  var reportcontainer = document.getElementById('leave_report_container');
  var table = getElementsByClassName(reportcontainer, "event-table")[0];
  if(!table) return;
  var bodyheight = gettotalheight();
  reportcontainer.style.height = (bodyheight - par.offsetTop - leavereport.offsetTop) + 'px';
  //settableheadcolwidth();
}
function gettotalheight() {
  var body = document.body, html = document.documentElement;
  //return Math.max(body.scrollHeight, body.offsetHeight, html.clientHeight, html.scrollHeight, html.offsetHeight);
  return Math.max(body.offsetHeight, html.offsetHeight);
}
function settableheadcolwidth() {
  var reportcontainer = document.getElementById('leave_report_container');
  var table = getElementsByClassName(reportcontainer, "event-table")[0];
  if(!table) return;
  var tablebody = table.tBodies[0];
  var tableHeader = table.getElementsByTagName('thead')[0];
  var headers = tableHeader.getElementsByTagName('td');

  var tablefirstrow = tablebody.rows[0];
  for (var i = 0; i < tablefirstrow.cells.length; i++) {
    headers[i].style.width = (tablefirstrow.cells[i].offsetWidth - 0) + 'px';
  }
}
//window.onresize = setreporttableheight;

window.onclick = function (e) {
  e = window.event || e;

  var target = e.target || e.srcElement;
  if (target) {
    var par = target.parentNode;
    var parentclass='';
    if (par) {
      parentclass = target.parentNode.className;
    }
    var classname = target.className;
    if (classname.indexOf('more-img') > -1 || classname.indexOf('dropdown-toggle') > -1 || parentclass.indexOf('dropdown-toggle') > -1 || classname.indexOf('popover-item') > -1 ||
      classname.indexOf('add-non-working-day') > -1 || classname.indexOf('non-working-days') > -1 || classname.indexOf('color-picker') > -1 || classname.indexOf('scolor') > -1 || classname.indexOf('leadvancedate') > -1 || parentclass.indexOf('leadvancedate') > -1 || classname.indexOf('start-date') > -1 ||
      classname.indexOf('end-date') > -1 || classname.indexOf('rd-day-body') > -1 || parentclass.indexOf('rd-days-row') > -1 || parentclass.indexOf('rd-month') > -1 || classname.indexOf('rd-container') > -1) {
      return;
    }
  }
  hidepopovermenu();
  hidecolorpicker();
};
]]></js>
    ' Value joins the text and CDATA content of the element, embedded strings included, and drops
    ' the js tags, so the caller gets plain script. An ampersand or angle bracket in an embedded
    ' value comes back unescaped.
    Return script.Value
  End Function

End Class
