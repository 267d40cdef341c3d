Imports System.Xml.Linq

Partial Public Class HtmlHelper

    Private Shared Function GetMainJS() As String
        ' The element is only a carrier: the script goes in as a CDATA child, and xel.Value hands
        ' back that text unchanged, so the script's angle brackets and ampersands need no
        ' escaping. Each doubled quote in the Visual Basic literal becomes a single double quote
        ' in the returned script.
        Dim xel As New XElement(XName.Get("js", ""))
        '*===============================================javascript==================================================*
        xel.Add(New XCData("
/*function scrolltoelement(id){
  var ele =document.getElementById(id);
  if(ele){
    ele.scrollIntoView();
  }
}*/
function scrollelementintoview(ele, val) {
  if (ele) {
    ele.scrollIntoView(val);
  }
}
function scrolltobottom() {
  var ele = getElementsByClassName(document, 'ticket-chats')[0];
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
  }
}
function scrolltotop(classname) {
  var ele = getElementsByClassName(document, classname)[0];
  if (ele) {
    ele.scrollTop = 0;
  }
}
function clearsearchvalue() {
  //var box = document.getElementById('task-search-box');
  //if(box.value != ''){
  //  box.value = '';
  //  searchcr(box);
  //}
  document.getElementById('task-search-box').value = '';
  //document.getElementById('task-search-list').innerHTML = '';
  clearuserlist();
  //toggletasksearchlist(0);
}
function toggletasksearchlist(val) {
  var searchlist = document.getElementById('task-search-list');
  if (val == 1) {
    searchlist.style.display = 'block';
  } else {
    searchlist.style.display = 'none';
  }
}
function focussearchbox(){
  var box = document.getElementById('task-search-box');
  box.focus();
}

function mouseoveroutdotimage(that,nimg){
 that.src = nimg;
}
function mouseoveroutboardimage(that,nimg){
 that.src = nimg;
}
function clearuserlist() {
  var searchlist = document.getElementById('task-search-list');
  searchlist.innerHTML = '';
  searchlist.style.display = 'none';
  //var elements = document.getElementsByClassName('user-list');
  //while(elements.length > 0){
  //elements[0].parentNode.removeChild(elements[0]);
  //}
}
   
function onsearchkeyup(that,e) {
    switch (e.keyCode){
    case 13: //enter
    case 16: //shift
    case 17: //ctrl
    case 35: //end
    case 36: //home
      return;
    case 38: //down arrow
      upsearchuserlist();
      return;
    case 40:  //up arrow
      downsearchuserlist();
      return;
  }
  setTimeout(function () {
    var st=that.value;
    if (st =='' ) {
      clearuserlist();
    }
    clearsearchboxattributes();
    if (st.lastIndexOf(""@"", 0) == 0){
      var suggestion = document.getElementById('task-search-box');
      window.external.SearchTaskUser(that.value.substring(1),'');
    } else if (st.lastIndexOf(""#"", 0) == 0) {
      var suggestion = document.getElementById('task-search-box');
      window.external.SearchTaskChatRoom(that.value.substring(1),'');
    } else {
      window.external.SearchTask(that.value);
    }
  }, 100);
}
function onsearchkeypress(that, e) {
  if (e.keyCode == 13) {
    setsearchactiveuser();
    searchtask();
  }
}
function customsearchtask(val) {
  var tbox = document.getElementById('task-search-box');
  tbox.value = val;
  clearsearchboxattributes();
  if(val != ''){
    showsearchbox();
		tbox.selectionStart = tbox.selectionEnd = tbox.value.length;
  }else{
    hidesearchbox();
  }
  searchtask();
  }
function searchtask(){
  clearuserlist();
  var tbox =  document.getElementById('task-search-box');
  var tmode = tbox.getAttribute('tmode');
  var key = tbox.getAttribute('key');
  var name = tbox.getAttribute('name');
  switch (tmode){
    case 'C':
      //tbox.value =""#"".concat(name);
      tbox.value ='';
      chooseandselectmenuonly(name, key, tmode);
      window.external.LoadTaskChatRoom(tbox.value, key, tmode);
      break;
    case 'U':
      //tbox.value =""@"".concat(name);
      //tbox.selectionStart = tbox.selectionEnd = tbox.value.length;
      tbox.value ='';
      chooseandselectmenuonly(name, key, tmode);
      window.external.SearchTaskUserGroup(tbox.value, key, tmode);
      break;
    default:
      window.external.SearchTask(tbox.value);
      break;
  }
}
function clearsearchboxattributes() {
  var par = document.getElementById('task-search-box');
  par.removeAttribute('key');
  par.removeAttribute('tmode');
  par.removeAttribute('name');
}
function onsearchuserclick(that, key, name, tmode) {
  var par =  document.getElementById('task-search-box');
  /*if (tmode == 'C'){
    par.value =""#"".concat(this.getAttribute('name'));
  } else {
    par.value =""@"".concat(this.getAttribute('name'));
  }*/
  par.setAttribute('key', key);
  par.setAttribute('tmode', tmode);
  par.setAttribute('name', name);
  //clearuserlist();
  par.focus();
  searchtask();
}
function addsearchusertolist(name, key, photopath, tmode) {
  var ul =  document.getElementById('task-search-list');
  var li = document.createElement(""div"");
  li.className='user-list';
  var photo = document.createElement(""img"");
  photo.className = 'circle-photo';
  photo.src = photopath;
  photo.title = name;
  var username = document.createElement(""span"");
  username.className = 'user-name';
  username.appendChild(document.createTextNode(name + ' '));
  li.appendChild(photo);
  li.appendChild(username);
  li.setAttribute('key', key);
  li.setAttribute('name', name);
  li.setAttribute('tmode', tmode);
  li.onclick = function () { onsearchuserclick(this, key, name, tmode); };
  var indx = ul.childNodes.length - 1;
  ul.appendChild(li);
  //ul.insertBefore(li, ul.childNodes[indx]);
  ul.style.display='block';
  var firstli = ul.childNodes[0];
  if (firstli.className.indexOf('active') == -1) {
    firstli.className = firstli.className + ' active';
  }
}
function searchfocus(that) {
  togglesearchicons(true);
}
function searchblur(that) {
  if (that.value == '') {
    //togglesearchicons(false);
  } else {
    togglesearchicons(true);
  }
}
function togglesearchicons(val) {
  var par = document.getElementById('task-search');
  var searchcloseicon = getElementsByClassName(par, 'search-close-icon')[0];
  if (val) {
    searchcloseicon.style.display = 'block';
  } else {
    searchcloseicon.style.display = 'none';
  }
}
function downsearchuserlist() {
  var par = document.getElementById('task-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i+ 1;
      user.className = user.className.replace(""active"", """");
      break;
    }
  }
  if (activeindx >= users.length) activeindx = 0;
  users[activeindx].className = user.className + ' active';
  scrollelementintoview(users[activeindx], false);
}
function upsearchuserlist() {
  var par = document.getElementById('task-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i - 1;
      user.className = user.className.replace(""active"", """");
      break;
    }
  }
  if (activeindx < 0) activeindx = users.length-1;
  users[activeindx].className = user.className + ' active';
  scrollelementintoview(users[activeindx], true);
}
function setsearchactiveuser() {
  var par = document.getElementById('task-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = -1;
  var user;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i;
      break;
    }
  }
  if (activeindx < 0 && users.length > 0) { activeindx = 0; }
  clearsearchboxattributes();
  if (activeindx > -1) {
    user = users[activeindx];
    var tbox =  document.getElementById('task-search-box');
    tbox.setAttribute('key', user.getAttribute('key'));
    tbox.setAttribute('tmode', user.getAttribute('tmode'));
    tbox.setAttribute('name', user.getAttribute('name'));
  }
}
function showsearchbox() {
  var par = document.getElementById('task-left');
  var tcontainer = getElementsByClassName(document, 'task-container')[0];
  var tbox = document.getElementById('task-search-box');
   var object = getElementsByClassName(document, 'hidescrolltask')[0];
  if (par.style.display == 'none') {
    tcontainer.style.top = '66px';
     if (object) {
    object.style.top = '65px';
    }
    par.style.display = 'block';
    tbox.focus();
  }
}
function hidesearchbox() {
  var par = document.getElementById('task-left');
  var tcontainer = getElementsByClassName(document, 'task-container')[0];
  //var tbox = document.getElementById('task-search-box');
     var object = getElementsByClassName(document, 'hidescrolltask')[0];
  if (par.style.display != 'none') {
    tcontainer.style.top='30px';
      if (object) {
      object.style.top = '30px';
      }
    par.style.display = 'none';
  }
}
function issearchboxfocus() {
  return document.activeElement.id == ""task-search-box"";
}
function togglesearchtask(val) {
  var par = document.getElementById('task-left');
  //var tcontainer = getElementsByClassName(document, 'task-container')[0];
  var tbox = document.getElementById('task-search-box');

  clearsearchvalue();
  if (par.style.display == 'none') {
    //tcontainer.style.top='60px';
    //par.style.display = 'block';
    //tbox.focus();
    showsearchbox();
  } else {
    clearuserlist();
    hidesearchbox();
    //tcontainer.style.top='30px';
    //par.style.display = 'none';
    val='c';
  }
  if (val == 'c'){
    //clearsearchvalue();
    //onsearchkeyup(tbox);
    tbox.value = '';
    window.external.SearchTask('');
  }
}
function showtasktitle(dis){
  var ele = getElementsByClassName(document, 'task-title')[0];
  if(!ele) return;
  if (dis=='h'){
    ele.style.display = 'none';
  } else {
    ele.style.display = 'block';
  }
}

function showtooltip(ele) {
  var tooltip = getElementsByClassName(ele, 'tooltip')[0];
  if (tooltip) {
    tooltip.style.display = 'block';
    var ul = getElementsByClassName(tooltip, 'tooltip-list')[0];
    var popwidth = ul.offsetWidth;
    var popheight = ul.offsetHeight;
    tooltip.style.top = (-1 * (popheight+6)) + 'px';
    tooltip.style.left =(-1* (popwidth / 2)) + 'px';
    
    var windowW = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
    var par = tooltip.parentNode.parentNode;
    var totW = par.offsetLeft + ele.offsetLeft + ul.offsetWidth;
    var tooltiparrow = getElementsByClassName(ele, 'tooltip-arrow')[0];
    var ticketinfo = document.getElementById('ticket-info')
    if (ticketinfo) {
      if (ticketinfo.className.indexOf('open') > -1) {
        windowW = windowW - ticketinfo.offsetWidth;
      }
    }
    if (totW > windowW) {
      tooltip.style.left = (-1 * (popwidth - 5)) + 'px';
      tooltiparrow.style.left = '92%';
    } else if ((par.offsetWidth + tooltip.offsetLeft) < 5) {
      tooltip.style.left = '-0px';
      tooltiparrow.style.left = '8%';
    }
  }
}
function hidetooltip(ele) {
  var tooltip = getElementsByClassName(ele, 'tooltip')[0];
  if (tooltip) {
    tooltip.style.display = 'none';
  }
}
function showprevmsgloaderinfo() {
  var par = document.getElementById('previous_message');
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'none';
  getElementsByClassName(par, 'info')[0].style.display = 'inline';
}
function showprevmsgloaderimg() {
  var par = document.getElementById('previous_message');
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'inline';
  getElementsByClassName(par, 'info')[0].style.display = 'none';
}
function hideprevmsgloader() {
  var par = document.getElementById('previous_message');
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'none';
  getElementsByClassName(par, 'info')[0].style.display = 'none';
}
function createtask(ul, taskid, taskname, source, isclosed, duedatehtml, rightsidehtml, imgpath, sortorder, taskdate, candrag, preimg, sdate, edate, tpriority, rsid, isrepeat, tasksystemtype, aid, cid, noedit, approvalhtml) {
  var li = document.createElement(""li"");
  li.id = 'task_' + taskid + '_' + rsid;
	li.setAttribute('onclick', 'javascript:selecttask(' + taskid + ','+ rsid +')');
  li.setAttribute('ondblclick', 'javascript:opentask(' + taskid + ',""' + source + '"",'+ rsid +')');
  //li.setAttribute('class','remove-list-style');
  li.setAttribute('source', source);
  li.setAttribute('tpriority', tpriority);
  li.setAttribute('sdate', sdate);
  li.setAttribute('edate', edate);
  li.setAttribute('rsid', rsid);
  li.setAttribute('aid', aid);
  li.setAttribute('cid', cid);
  if(source =='' && candrag=='1'){ //sortying only for oum tasks
    li.setAttribute('sortorder', sortorder);
    li.setAttribute('draggable', 'true');
    li.setAttribute('taskdate', taskdate);
  }
	var check = document.createElement(""INPUT"");
  check.name = 'omtask';
  check.id = 'chk_' + taskid + '_' + rsid;
	if(isclosed==1) {
    check.setAttribute('checked', 'checked');
  }
  check.setAttribute('type', 'checkbox');
  check.setAttribute('onclick', 'event.stopPropagation()');
  check.setAttribute('onchange', 'javascript:toggleclosedstatus(this, '+ taskid +','+ rsid +')');
  check.setAttribute('tid', taskid);
  var exclass = '';
  if(noedit == '1'){
    exclass = ' no-edit';
    check.setAttribute('disabled', 'disabled');
  }
	var checkboxdiv = document.createElement(""div"");
	checkboxdiv.setAttribute('class','task-status-chkbox task-status-' + tasksystemtype + exclass);
	checkboxdiv.setAttribute('onclick','javascript:toggleclosedcheckbox('+ taskid +','+ rsid +', event)');

  var pendingimghtml = '<span class=""status-icon pending"" title=""Submitted – awaiting approval"">' + String.fromCharCode(0x231B) + '</span>';
  var chkboxhtml ='<label class=""container container-checkbox"" onclick=""event.stopPropagation()"">'+ check.outerHTML +'<span class=""checkmark""></span></label>' + pendingimghtml;
	//checkboxdiv.innerHTML = check.outerHTML;
  checkboxdiv.innerHTML = chkboxhtml;

	li.appendChild(checkboxdiv);

  var div = document.createElement(""div"");
  div.setAttribute('class','taskName');
  div.setAttribute('tid', taskid);
  div.setAttribute('source', source);
  div.setAttribute('rsid', rsid);
  div.setAttribute('repeat', isrepeat);
  var priorityhtml='';
  if (imgpath != ''){
    var priorityimg = document.createElement(""img"");
    priorityimg.src=imgpath;
    priorityimg.setAttribute('class','priority');
    priorityhtml=priorityimg.outerHTML;
  }
  var prehtml='';
  if (preimg != ''){
    var pimg = document.createElement(""img"");
    pimg.src=preimg;
    pimg.setAttribute('class','meeting');
    prehtml=pimg.outerHTML;
  }

  var span = document.createElement(""div"");
  span.setAttribute('class','max-lines');
  span.innerHTML =  '<pre>' + priorityhtml + prehtml + taskname + '</pre>';
  if(isclosed==1) {
    //check.setAttribute('checked', 'checked');
    span.className= span.className + ' closed';
		li.className= li.className + ' task-closed';
  }
  //if(duedatehtml != '') duedatehtml = '<br />' + duedatehtml;
  //div.innerHTML += check.outerHTML + span.outerHTML + duedatehtml;
	div.innerHTML += span.outerHTML + duedatehtml;
  li.appendChild(div);
  li.innerHTML += rightsidehtml;
  if (approvalhtml != '') li.innerHTML += approvalhtml;
  return li;
}
function inserttask(taskid, taskname, source, isclosed, duedatehtml, rightsidehtml, photoimg, sortorder, taskdate, candrag, preimg, sdate, edate, tpriority, noneedsort, rsid, isrepeat, tasksystemtype, aid, cid, noedit, approvalhtml) {
  var ul = getElementsByClassName(document, 'task-list')[0];
  if (!ul) return;
  var li = document.getElementById('task_' + taskid + '_' + rsid);
  var newli= createtask(ul, taskid, taskname, source, isclosed, duedatehtml, rightsidehtml, photoimg, sortorder, taskdate, candrag, preimg, sdate, edate, tpriority, rsid, isrepeat, tasksystemtype, aid, cid, noedit, approvalhtml);
  if(li) {
    li.innerHTML = newli.innerHTML;
    if(source =='' && candrag=='1'){ //sortying only for oum tasks
      li.setAttribute('sortorder', sortorder);
      li.setAttribute('draggable', 'true');
    }
    li.setAttribute('taskdate', taskdate);
    li.setAttribute('sdate', sdate);
    li.setAttribute('edate', edate);
    li.setAttribute('tpriority', tpriority);
		li.className= newli.className;
    if(noneedsort != '1'){
      updatesortlist(taskid, rsid);
    }
  }else{
    //li = createtask(ul, taskid, taskname, duedatehtml);
    ul.insertBefore(newli, ul.firstChild);
    updatesortlist(taskid, rsid);
    li = newli;
  }
  selecttask(taskid, rsid);
  updatecirclepercentage(taskid);
  scrolltoelement(li);
}
var SCROLL_TIMEOUT = 0;
function togglehidescroll(showtype, that, interval) {
  if (DRAGGING && showtype == 's') return;
  clearInterval(SCROLL_TIMEOUT);
  SCROLL_TIMEOUT=setTimeout(function () {
    //mouseout = st;
    var scrolldv = getElementsByClassName(that, 'hidescrolltask')[0];
    if (!scrolldv) return;
    var contentHeight = $('.task-container').find("".mCSB_container"").height();
       var containerHeight = $('.task-container').find("".mCustomScrollBox"").height();
      //if (that.scrollHeight > that.clientHeight) {
    if (contentHeight > containerHeight) {
      scrolldv.setAttribute('showtype', showtype);
      if (showtype == 's') {
        scrolldv.style.display = 'block';
      } else {
        scrolldv.style.display = 'none';
      }
    }
  }, interval);
}
function checktasklistscroll() {
  var par = getElementsByClassName(document, 'task-container')[0];
  var scrolldv = getElementsByClassName(par, 'hidescrolltask')[0];
  var showtype = scrolldv.getAttribute('showtype');
  var contentHeight = $('.task-container').find("".mCSB_container"").height();
  var containerHeight = $('.task-container').find("".mCustomScrollBox"").height();

  //if (par.scrollHeight > par.clientHeight) {
  if (contentHeight > containerHeight) {
    if (showtype == 's') {
      scrolldv.style.display = 'block';
    } else {
      scrolldv.style.display = 'none';
    }
  } else {
    scrolldv.style.display = 'none';
  }
}
function appendtask(taskid, taskname, source, isclosed, duedatehtml, rightsidehtml, photoimg, sortorder, taskdate, candrag, preimg, sdate, edate, tpriority, rsid, isrepeat, tasksystemtype, aid, cid, noedit, approvalhtml) {
  var ul = getElementsByClassName(document, 'task-list')[0];
  if (!ul) return;
  var li = createtask(ul, taskid, taskname, source, isclosed, duedatehtml, rightsidehtml, photoimg, sortorder, taskdate, candrag, preimg, sdate, edate, tpriority, rsid, isrepeat, tasksystemtype, aid, cid, noedit, approvalhtml);
  ul.appendChild(li);
  updatecirclepercentage(taskid);
  var tc = getElementsByClassName(document, 'task-container')[0];
  var hd = getElementsByClassName(document, 'hidescrolltask')[0];
  var contentHeight = $('.task-container').find("".mCSB_container"").height();
  var containerHeight = $('.task-container').find("".mCustomScrollBox"").height();

  //if ((tc.scrollHeight > tc.clientHeight) && hd.style.display=='none' ) {
  if ((contentHeight > containerHeight) && hd.style.display=='none' ) {
    hd.style.display= 'block';
  }
  else if (contentHeight <= containerHeight) {
    hd.style.display= 'none';
  }
}
function cleartasks(){
  var ul = getElementsByClassName(document, 'task-list')[0];
  if (!ul) return;
  ul.innerHTML = '';
}
function collectselectedtasks() {
  var checkboxes = document.getElementsByName('omtask');
  var selectedtaskids = [];
  for (var i = 0; i < checkboxes.length; i++) {
    if (checkboxes[i].checked) {
      selectedtaskids.push(checkboxes[i].getAttribute('tid'));
    }
  }
  return selectedtaskids.toString();
}
function opentask(taskid, source, rsid) {
  window.external.OpenTask(taskid, source, rsid);
}
function updateselectedmenuhtml(that) {
  var li = document.getElementById('lismenu');
  var span = li.getElementsByTagName(""span"")[0];
	if(that.innerHTML.indexOf(""ot_16_g.png"") > -1){
		span.innerHTML = that.innerHTML.replace(""ot_16_g.png"", ""ot_16_w.png"");
	}else{
		span.innerHTML = that.innerHTML.replace(""ot_room_16_g.png"", ""ot_room_16_w.png"");
	}
}
function chooseandselectmenuonly(name, key, mode) {
  var li = document.getElementById('li_' + key);
  if (!li) {
    if(name !=''){
      updatetaskcount(name + '||' + key + '||' + mode);
      li = document.getElementById('li_' + key);
    }
  }
  if (li) {
    updateselectedmenuhtml(li);
    deselectmenus();
    li.className = li.className + ' active';
		replaceselectmenuimg(li);
  }
}
function replaceselectmenuimg(that) {
  that.innerHTML = that.innerHTML.replace(""ot_room_16_g.png"", ""ot_room_16_w.png"");
  that.innerHTML = that.innerHTML.replace(""ot_16_g.png"", ""ot_16_w.png"");
}
function chooseandselectmenu(name, key, mode) {
  var li = document.getElementById('li_' + key);
  if (!li) {
    updatetaskcount(name + '||' + key + '||' + mode);
    li = document.getElementById('li_' + key);
  }
  if (li) {
    selectmenu(li, mode, key);
  }
}
function selectmenu(that, mode, key) {
  //var li = document.getElementById('lismenu');
  //var span = li.getElementsByTagName(""span"")[0];
  //span.innerHTML = that.innerHTML;
  updateselectedmenuhtml(that);
  deselectmenus();
  that.className = that.className + ' active';
	replaceselectmenuimg(that);
  cleartasks();
  var box = document.getElementById('task-search-box');
  window.external.ChangeTaskType(mode, key, box.value);
  if (mode != 'D') {
    var ul = that.parentNode;
    var lielements = ul.getElementsByTagName(""li"");
    if(lielements.length > 2){
      ul.insertBefore(that, lielements[2]);
      if (mode != 'U') {
        deleteusermenu();
      }
    }
  }
  setprojectmenuwidth();
}
function deselectmenus() {
  //var ul = getElementsByClassName(document, 'task-menu')[0];
  var par = document.getElementById('au_menus');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lielements = ul.getElementsByTagName(""li"");
  for (var i = 0; i < lielements.length; i++) {
    //lielements[i].className = '';
    lielements[i].className = lielements[i].className.replace(""active"","""");
		lielements[i].innerHTML = lielements[i].innerHTML.replace(""ot_room_16_w.png"", ""ot_room_16_g.png"");
    lielements[i].innerHTML = lielements[i].innerHTML.replace(""ot_16_w.png"", ""ot_16_g.png"");
  }
}
function updatetaskcount2(mycount, followingcout) {
  //var limy = document.getElementById('limy');
  //var lifollowing = document.getElementById('lifollowing');
  var limy = document.getElementById('li_M');
  var lifollowing = document.getElementById('li_A');
  limy.innerHTML = mycount;
  lifollowing.innerHTML = followingcout;

  var par = document.getElementById('au_menus');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lielements = ul.getElementsByTagName(""li"");
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].className.indexOf('active') > 0) {
      //lielements[i].click();
      updateselectedmenuhtml(lielements[i]);
      return;
    }
  }
}
function updatetaskcount(counts) {
  var acounts = counts.split("";"");
  var acount;
  var li;
  for (var i = 0; i< acounts.length; i++) {
    if(acounts[i] =='') continue;
    acount = acounts[i].split(""||"");
    li = document.getElementById('li_' + acount[1]);
    if (li) {
      li.innerHTML = acount[0];
    } else {
      if (acount[2] == 'U') { //user
        deleteusermenu();
      }
      addprojecttomenu(acounts[i]); //add menu if not exists
    }
  }
  var par = document.getElementById('au_menus');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lielements = ul.getElementsByTagName(""li"");
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].className.indexOf('active') > 0) {
      updateselectedmenuhtml(lielements[i]);
      return;
    }
  }
}
function deleteusermenu() {
  var par = document.getElementById('au_menus');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lielements = ul.getElementsByTagName(""li"");
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].getAttribute('mode')=='U') {
      lielements[i].remove();
      return;
    }
  }
}
function toggleselectedmenu(val) {
  var li = document.getElementById('lismenu');
  var liclosesearch = document.getElementById('liclosesearch');
  var liaddtask = document.getElementById('liaddtask');
  if (val == 0) {
    li.style.display = 'none';
    liclosesearch.style.display ='inline-block';
    liaddtask.style.display ='none';
  } else {
    li.style.display = 'inline-block';
    liclosesearch.style.display ='none';
    liaddtask.style.display ='inline-block';
  }
}
function deletetasks(tasks, rsid) {
  var ataskids = tasks.split(',');
  var li;
  for (var i = 0; i < ataskids.length; i++) {
    li = document.getElementById('task_' + ataskids[i] + '_' + rsid);
    if (li) li.remove();
  }
}
function changecustomscrollbartheme(theme) {
  $("".task-container"").mCustomScrollbar(""destroy""); // Destroy the current instance
  $("".au_menu_popover"").mCustomScrollbar(""destroy"");
  setcustomscrollbar(theme);
}
function setcustomscrollbar(theme) {
  $("".task-container"").mCustomScrollbar({
    theme: theme,
    scrollInertia: 300,
    autoExpandScrollbar: false,
    live: ""one"",
    callbacks: {
        onScroll: function() {
            var scrollTop = this.mcs.top;
            var maxScrollTop = this.mcs.content.height() - $(this).height();

            if (Math.abs(scrollTop) >= maxScrollTop) {
              // Scroll has reached the bottom
              var pmsg = document.getElementById('previous_message');
              var span = getElementsByClassName(pmsg, 'info')[0];
              if (span && span.style.display != 'none') {
                span.click();
              }
            }
        }
    }
  });
  $("".au_menu_popover"").mCustomScrollbar({
    theme: theme,
    scrollInertia: 300
  });
}
function setScrollListener(theme) {
  //var par = getElementsByClassName(document, 'task-container')[0];
  //par.onscroll = onscrollwindow;
  setcustomscrollbar(theme);
}
/*var SCROLLED = false;
function onscrollwindow(event) {
  var that = event.target;
  if ((that.scrollHeight - that.scrollTop) <= (that.clientHeight + 100)) {
    if (SCROLLED == false) {
      SCROLLED = true;
      var pmsg = document.getElementById('previous_message');
      var span = getElementsByClassName(pmsg, 'info')[0];
      if (span && span.style.display != 'none') {
        span.click();
      }
    }
  } else {
    SCROLLED = false;
  }
}*/
//Percentage Cirle
//var PERCENTAGE_COLORS = [['#F4BCBF', '#D43A43'], ['#D3B6C6', '#4B253A'], ['#FCE6A4', '#EFB917'], ['#F8F9B6', '#D2D558'], ['#BEE3F7', '#45AEEA']]
var PERCENTAGE_COLORS = [['#D2D558', 'green'], ['#F4BCBF', '#D43A43']]
function createcirclepercentage() {
  var ul = getElementsByClassName(document, 'task-list')[0];
  var dvpercentages = getElementsByClassName(ul, 'circle-percentage');
  for (var i = 0; i < dvpercentages.length; i++) {
    Circles.create({
      id: dvpercentages[i].id,
      value: dvpercentages[i].getAttribute('percentage'),
      radius: 10,
      width: 2,
      duration: 1,
      colors: getpercentagecolor(dvpercentages[i].getAttribute('due'))
    });
  }
}
function getpercentagecolor(percentage) {
  //var aindx = Math.floor(percentage / 20);
  //if (aindx > 4) aindx = 4;
  //return PERCENTAGE_COLORS[aindx];
  return PERCENTAGE_COLORS[percentage];
}
function updatecirclepercentage(taskid) {
  var dvpercentage = document.getElementById('circle-p'+ taskid);
  if(!dvpercentage) return;
  var percentage= dvpercentage.getAttribute('percentage');
  var due= dvpercentage.getAttribute('due');
  dvpercentage.innerHTML = '';
  Circles.create({
    id: dvpercentage.id,
    value: percentage,
    radius: 10,
    width: 2,
    duration: 1,
    colors: getpercentagecolor(due)
  });
}
//End Percentage Cirle
function clearprojects() {
  var par = document.getElementById('au_menus');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  ul.innerHTML = '';
}
function addprojecttomenu(projectnames) {
  var aprojects = projectnames.split("";"");
  var par = document.getElementById('au_menus');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var aproject;

  for (var i = 0; i < aprojects.length; i++) {
    aproject = aprojects[i].split(""||"");
    var li = document.createElement('li');
    li.id = 'li_' + aproject[1];
    li.className = 'popover-item';
    if(aproject[1] == 'A' || aproject[2] == 'U'){
      li.className = li.className  + ' bottom-sep';
    }
    li.setAttribute(""mode"", aproject[2]);
    li.setAttribute(""onclick"", ""javascript: selectmenu(this, '""+ aproject[2] +""', '"" + aproject[1] + ""')"");
    if(aproject.length > 3){
      li.setAttribute(""source"", aproject[3]);
    }
    li.innerHTML = aproject[0];
    ul.appendChild(li);
  }
}
//function changeclosedstatus(id, eve) {
//  eve.stopPropagation();
//  var chkbox = document.getElementById('chk_' + id);
//  chkbox.checked =  !chkbox.checked;
//  toggleclosedstatus(chkbox, id);
//}
function toggleclosedcheckbox(taskid, rsid, event) {
	event.stopPropagation();
  var chkbox = document.getElementById('chk_' + taskid + '_' + rsid);
  if (chkbox.disabled) {
    //checkbox is disabled
    return;
  }
  chkbox.checked = !chkbox.checked;
  toggleclosedstatus(chkbox, taskid, rsid);
}
function toggleclosedstatus(that, tid, rsid) {
  var li = document.getElementById('task_' + tid + '_' + rsid);
  var dvstatuscheckbox = getElementsByClassName(li, 'task-status-chkbox')[0];
  //var dvtaskstatus = getElementsByClassName(li, 'task-status-P')[0];
  if(dvstatuscheckbox.className.indexOf('task-status-P') > -1){
    that.checked = !that.checked; //undo the tick toggleclosedcheckbox just applied, nothing is saved for a pending-approval row
    return; //pending status no need to open approve form
  }

  var source = li.getAttribute('source');
  var aid = li.getAttribute('aid');
  var cid = li.getAttribute('cid');
  var havepermission = window.external.HavePermissionToEdit(tid, source, rsid);
  var noedit = (dvstatuscheckbox.className.indexOf('no-edit') > -1);
  var myid = window.external.GetCurUserID();
  
  if(havepermission == '0') {
    that.checked = !that.checked;
    if (cid == myid && noedit == false){ //creator is me
      dvstatuscheckbox.className =  dvstatuscheckbox.className + ' no-edit'; //add no-edit to creator for set default cursor
    }
    return;
  }
  if (aid != cid){ //both assignee and creator are different user 
    if (cid == myid){ //creator is me
      if (!that.checked && noedit){ //closed task, if already task closed, skip
        that.checked = !that.checked;
        return;
      }
    }
    if (aid == myid){ //assignee is me
      that.checked = !that.checked;
      if (that.checked == false){ //task need to close, send to approve first
        window.external.OpenTaskSubmitApprovalForm(tid, source, rsid);
      }
      return;
    }
  }

  var status = that.checked ? 'C' : 'O';
  //Send first, paint after. UpdateTaskStatus returns '1' only when the change actually
  //reached the server, so a dropped connection undoes the tick straight away instead of
  //leaving a row that reads closed here while it is still open on the server.
  if (window.external.UpdateTaskStatus(tid, source, status, rsid) != '1') {
    that.checked = !that.checked;
    return;
  }
  var span = getElementsByClassName(li, 'max-lines')[0];
  span.className = span.className.replace('closed', '');
	li.className = li.className.replace('task-closed', '');
  if (that.checked) {
    span.className = span.className + ' closed';
		li.className = li.className + ' task-closed';
  }
}
function showtasksettings(val) {
  var settings = getElementsByClassName(document, 'task-settings')[0];
  if (val == ""1"") {
    settings.style.display = 'block';
  } else {
    settings.style.display = 'none';
  }
}
function setprojectmenuwidth() {
  var par = document.getElementById('task-main');
  var liadd = document.getElementById('liaddtask');
  var lisearch = document.getElementById('searchtask');
  var limenuname = document.getElementById('lismenu');
  var menu = getElementsByClassName(par, 'menu-name')[0];
  var tasktitle = getElementsByClassName(par, 'task-title')[0];
  var dmenus = document.getElementById('au_menus');
  var limenuleft = limenuname.offsetLeft;
  
  menu.style.width = 'auto';
  var totwidth = liadd.offsetWidth + lisearch.offsetWidth + limenuname.offsetWidth + 120;
  var totwidthexceptmenu = liadd.offsetWidth + lisearch.offsetWidth;
  var bodyWidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth; //screen width
  var finalwidth = bodyWidth - totwidthexceptmenu - tasktitle.offsetWidth - 80

  if (totwidth >= bodyWidth) {
    menu.style.width = finalwidth + 'px';
  } else {
    menu.style.width = 'auto';
  }
  finalwidth = bodyWidth - limenuleft - tasktitle.offsetWidth - 10;
  var defaultwidth = 276;
  if (limenuname.offsetWidth < defaultwidth) {
    if (defaultwidth < finalwidth) {
      dmenus.style.width = defaultwidth;
    } else {
      dmenus.style.width = finalwidth;
    }
  } else {
    dmenus.style.width = limenuname.offsetWidth;
  }
}
//End Bottom Panel Js
function deselectalltask() {
  var par = document.getElementById('task-main');
  var ul = getElementsByClassName(par, 'task-list')[0];
  var lielements = ul.getElementsByTagName(""li"");
  for (var i = 0; i < lielements.length; i++) {
    lielements[i].className = lielements[i].className.replace('active', '');
  }
}
function deselecttask(taskid, rsid) {
  var li = document.getElementById('task_' + taskid + '_' + rsid);
  if(li){
    li.className = li.className.replace('active', '');
  }
}
function selecttask(taskid, rsid) {
  var li = document.getElementById('task_' + taskid + '_'+ rsid);
  if(li){
    deselectalltask();
    li.className = li.className + ' active';
  }
}
function updatesyncstatus(status) {
  var syncstatus = document.getElementById('sync-status');
  syncstatus.innerHTML = status;
  if (status == '') {
    syncstatus.style.display = 'none';
  } else {
    syncstatus.style.display = 'block';
  }
}
function onsearchfocus() {
  var tasksearch = document.getElementById('task-search');
  tasksearch.className += "" active"";
}
function onsearchblur() {
  var tasksearch = document.getElementById('task-search');
  tasksearch.className = tasksearch.className.replace('active', '');
}
function togglerecentchat(gkey, val) {
  var img = document.getElementById('rc_' + gkey);
  if (!img) return;
  if (val == ""1"") {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
var REFRESH_TASK_INTERVAL;
function refreshtask() {
  if (REFRESH_TASK_INTERVAL) clearInterval(REFRESH_TASK_INTERVAL);
  REFRESH_TASK_INTERVAL = setInterval(function () {
    window.external.RefreshTask();
  }, 3600000); //refresh task in each 1hr
}

function windowonresize(){
  setprojectmenuwidth();
  checktasklistscroll();
}

window.onclick = function (e) {
  e = window.event || e;
 
  var target = e.target || e.srcElement;
  if (target) {
    var par = target.parentNode;
    var parentclass ='';
    if (par) {
      parentclass = target.parentNode.className;
    }
    var classname = target.className;
    if(classname || parentclass){
      if (classname.indexOf('dropdown-toggle') > -1 || parentclass.indexOf('dropdown-toggle') > -1 || classname.indexOf('task-menu-selected') > -1 || classname.indexOf('menu-name') > -1 || classname.indexOf('menu-arrow') > -1 || parentclass.indexOf('task-settings') > -1 || classname.indexOf('ot-account') > -1 || parentclass.indexOf('ot-account') > -1) {
        return;
      }
    }
  }
  hidepopovermenu();
};

"))
        '*===============================================/javascript==================================================*
        Return xel.Value
    End Function

End Class
