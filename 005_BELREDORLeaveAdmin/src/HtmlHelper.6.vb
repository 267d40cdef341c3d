' Produces two blocks of browser JavaScript as plain strings. GetApproverJS returns the script
' behind the approver, user and notify-user pickers, and GetContextMenuJS returns the popover and
' settings-dropdown helpers. The picker script keeps its state in the page itself: chips are li
' elements inside the ui-approver and ui-users lists, and the chosen search row travels as key,
' searchtype, orgname and photopath attributes on hidden suggestion elements. Typing calls
' window.external search methods after a 100 ms delay, and arrow keys move an active class through
' the result rows. Enter or Tab copies the active row onto the suggestion element, and the add
' functions then read it back into a new chip.
Imports System.Xml.Linq

Partial Public Class HtmlHelper
  ''' <summary>
  ''' Server-side values are resolved first and then spliced into the script text, so the returned
  ''' string carries the image sources and the department label as literals. In every chip list the
  ''' last li is the search-box item. New chips are inserted before it, and removealllisexceptfirst
  ''' deletes from index length-2 downward, so it keeps only that last li. haveapprover treats more
  ''' than one li as a chosen approver, and backspace on an empty box removes the li just before it.
  ''' getfollowers joins chips as key||searchtype, so keys 12 (U) and 7 (D) give 12||U,7||D, while a
  ''' -1 key on its own returns -1.
  ''' </summary>
  Public Shared Function GetApproverJS() As String
    ' The same image source is written into the close icon of every approver and follower chip and
    ' restored by mouseoutcloseimage, so leaving a hovered icon returns it to exactly the image it
    ' was drawn with. Clicking the icon passes the chip's inner div, and removeuser deletes that
    ' div's parent li. For the approver list, showaddapprover then reveals the add item again. For
    ' the ui-users-report list, removefollower reruns advancedsearch, as addfollowertolist does
    ' after adding with the -report suffix.
    Dim closeimg As String = EmbedImageToSourcePath(My.Resources.closes, "closes.png")
    ' Only mouseovercloseimage uses the red variant, swapping it in while the pointer is over a
    ' close icon. Both hover handlers are bound inline on approver and follower chips alike, so
    ' the swap applies to both kinds. The value is spliced into a double-quoted JavaScript string,
    ' so it must not contain a double quote.
    Dim closeredimg As String = EmbedImageToSourcePath(My.Resources.closes_red, "closered.png")
    ' The label ends up inside the single-quoted literal UL_LBL_DEPARTMENT, so single quotes are
    ' escaped first. An unescaped quote would end the literal early, and the resulting syntax
    ' error would stop the whole script block from defining any of its functions.
    ' searchuserrowhtml places this label as it stands into the tag span of rows whose searchtype
    ' is D.
    Dim dept As String = EscapeSingleQuotes(ChangeLanguageForText("Department"))
    ' An empty result would give department rows an empty tag. searchuserrowhtml treats an empty
    ' tag as a person row and draws a tick instead, so the English word is kept as the fallback to
    ' keep department rows marked.
    If String.IsNullOrEmpty(dept) Then dept = "Department"
    ' In this XML literal, each ]]><%= %><![CDATA[ sequence closes the CDATA section, embeds a
    ' Visual Basic value as a text node and reopens CDATA. This is how the three variables above
    ' reach the script without the JavaScript's angle brackets and ampersands being parsed as XML.
    ' On the approver side, addapprover first clears the previous chip and the result list, so
    ' only one approver chip exists at a time. addapprovertolist then hides the add item and the
    ' chip's close icon when approverid is above zero, and shows both at 20% width for 0, the
    ' value addapprover passes.
    Dim s = <js><![CDATA[
//*** Approvers
function clearapproverfollowers(){
  clearfollowers('');
  clearfollowers('-notifyuser');
  clearapprover();
}
function clearfollowers(suffix) {
  removealllisexceptfirst(document.getElementById('ui-users' + suffix));
  document.getElementById('fsearch' + suffix).value ='';
}
function setbodyclassname(classname){
  document.body.className = classname;
}
function paneltype() {
  if (document.getElementById('leave_report').style.display != 'none') {
    return '-report';
  } else {
    return '';
  }
}
function clearapprover(){
  removealllisexceptfirst(document.getElementById('ui-approver'));
  showaddapprover();
}
function getapprover() {
  var ul = document.getElementById('ui-approver');
  var lielements = ul.getElementsByTagName("li");
  var approver = '';
  if (lielements[0].hasAttribute("key")) {
    approver = lielements[0].getAttribute("key");
  }
  return approver;
}
function getapprovername() {
  var ul = document.getElementById('ui-approver');
  var lielements = ul.getElementsByTagName("li");
  var approver = '';
  var span = getElementsByClassName(lielements[0], 'approver-name')[0];
  if (span) {
    approver = span.innerHTML;
  }
  return approver;
}
function getfollowers(suffix) {
  var ul = document.getElementById('ui-users' + suffix);
  var lielements = ul.getElementsByTagName("li");
  var followers = '';
  var key;
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].hasAttribute("key")) {
      key = lielements[i].getAttribute("key");
      if(key == '-1') { //All users
        followers = key + ',';
        break;
      }
      followers = followers + lielements[i].getAttribute("key") + '||' + lielements[i].getAttribute("searchtype")  + ',';
    }
  }
  if(followers !=''){
    followers= followers.substring(0, followers.length-1);
  }
  return followers;
}
/*function clearfollowermatchassignee() {
  var ul = document.getElementById('ui-users');
  var lielements = ul.getElementsByTagName("li");
  if (lielements.length == 2) {
    var approver = getapprovername();
    var follower = '';
    var span = getElementsByClassName(lielements[0], 'approver-name')[0];
    if (span) {
      follower = span.innerHTML;
    }
    if (follower !='' && approver == follower) {
      clearfollowers();
    }
  }
}*/
function removealllisexceptfirst(ul){
  var lielements = ul.getElementsByTagName("li");
  
  for (i = lielements.length - 2; i >= 0; i--) {
    lielements[i].parentElement.removeChild(lielements[i]);
  }
}
function addfollowertolist(name, key, photopath, searchtype, suffix) {
  var curname = window.external.GetCurrentUserName();
  if(name == curname && (searchtype =='' || searchtype =='U')) name = 'Me';
  var ul = document.getElementById('ui-users' + suffix);
  addselectedusertolist(ul, name, key, photopath, searchtype);
 // var li = getElementsByClassName(ul, 'noborder')[0];
  //li.style.display = 'none';
  if(suffix == '-report'){
    advancedsearch();
  }
}
function addapprovertolist(name, key, photopath, searchtype, approverid) {
  if(name ==null){
    return;
  }
  var curname = window.external.GetCurrentUserName();
  if(name == curname) name = 'Me';
  var ul = document.getElementById('ui-approver');
  addselectedusertolist(ul, name, key, photopath, searchtype);
  var li = getElementsByClassName(ul, 'noborder')[0];
  var closeimg = getElementsByClassName(ul, 'approver-close')[0];
  if(parseInt(approverid)>0){
    li.style.display = 'none';
    closeimg.style.display = 'none';
  }else{
    li.style.display = 'inline-block';
    closeimg.style.display = 'inline-block';
	  li.style.width ='20%';
  }
}
function addselectedusertolist(ul, name, key, photopath, searchtype) {
  if(name == null){
    return;
  }
  var indx;
  var adclass ='';
  if(key == '-1' || searchtype == 'D'){
    adclass ='border-radius-0';
  }
  var li = document.createElement("li");
  if (ul.id == 'ui-approver') {
    li.innerHTML = '<div><img class="circle-photo '+ adclass +'" src="'+ htmlencode(photopath) +'" /><span class="approver-name">' + htmlencode(name) + '</span><img class="approver-close" src="]]><%= closeimg %><![CDATA[" onclick="javascript:removeapprover(this.parentNode);" onmouseover ="javascript:mouseovercloseimage(this);" onmouseout ="javascript:mouseoutcloseimage(this);" ></div>';
  } else {
    li.innerHTML = '<div><img class="circle-photo '+ adclass +'" src="'+ htmlencode(photopath) +'" /><span class="approver-name">' + htmlencode(name) + '</span><img class="close-followers" src="]]><%= closeimg %><![CDATA[" onclick="javascript:removefollower(this.parentNode);" onmouseover ="javascript:mouseovercloseimage(this);" onmouseout ="javascript:mouseoutcloseimage(this);"></div>';
  }
  li.setAttribute('key', key);
  li.setAttribute('searchtype', searchtype);
	li.setAttribute('class','approver-margin-right');
  var lis = ul.getElementsByTagName('li');
	var indx = lis.length - 1;
  ul.insertBefore(li, lis[indx]);
  if (ul.id == 'ui-users-report') {
    ul.style.display = 'inline-block';
  } else {
    ul.style.display = 'block';
  }
}
function showaddapprover(){
  var ul = document.getElementById('ui-approver');
  var li = getElementsByClassName(ul, 'noborder')[0];
  li.style.display = 'inline-block';
	li.style.width ='auto';
}
function mouseovercloseimage(that) {
 that.src = "]]><%= closeredimg %><![CDATA[";
}
function mouseoutcloseimage(that) {
 that.src = "]]><%= closeimg %><![CDATA[";
}
function removeapprover(that) {
  removeuser(that);
  showaddapprover();
}
function removeoldapprover(){
	var ul = document.getElementById('ui-approver');
	var lielements = ul.getElementsByTagName("li");
	var li;
	for(var i = lielements.length - 1; i >=0; i--){
		li=lielements[i];
		if(li.className.indexOf('noborder') == -1){
			li.remove();
		}
	}
}
function haveapprover(){
	var ul = document.getElementById('ui-approver');
	var lielements = ul.getElementsByTagName("li");
	if(lielements.length > 1)
		return true;
	else
		return false;
}
function clearapproversearchvalue(){
	var search = document.getElementById('asearch');
	search.value = '';
}
function removefollower(that) {
  /*var par = that.parentElement;
  if(par.getAttribute("searchtype") == 'C'){
    PROJECT_NAME='';
  }*/
  var li = that.parentElement;
  var ul = li ? li.parentElement : null;
  removeuser(that);
  if (ul && ul.id == 'ui-users-report') {
    advancedsearch();
  }
}
function removeuser(that) {
  var par = that.parentElement;
  if(par) par.remove();
}
function selectfollower(that, e, suffix) {
  if  (e.keyCode==83 && e.altKey) {
    savetask();
    return;
  }
  switch (e.keyCode){
    case 9: //tab
      /*e.preventDefault();
      var cbopercentage = document.getElementById('cbopercentage');
      if (cbopercentage) {
          cbopercentage.focus();
      }*/
      if (document.getElementById('follower-search-list' + suffix).style.display!='none') {
        setfollowersearchactiveuser(suffix);
        addfollower(suffix);
        //e.preventDefault();
      }
      break;
    case 13: //enter
      setfollowersearchactiveuser(suffix);
      addfollower(suffix);
      break;
    case  8: //backspace
      var search = document.getElementById('fsearch' + suffix);
      if (search.value == ''){
        var ul = document.getElementById('ui-users' + suffix);
        var lielements = ul.getElementsByTagName("li");
        if ( lielements.length>1 ) {
          ul.removeChild(lielements[lielements.length-2]);   
        } 
        return;
      }
      break;
    }
}
function addfollower(suffix) {
  clearfolloweruserlist(suffix);
  var search = document.getElementById('fsearch' + suffix);
  var suggestion = document.getElementById('fsuggestion' + suffix);
  var selectedvalue = suggestion.getAttribute('orgname');
  var photopath = suggestion.getAttribute('photopath');
  var searchtype = suggestion.getAttribute('searchtype');
  if (selectedvalue != '') {
    addfollowertolist(selectedvalue, suggestion.getAttribute('key'), photopath, searchtype, suffix);
  }
  suggestion.value = '';
  search.value = '';
  search.focus();
  }
function addapprover() {
	removeoldapprover();
  clearapproveruserlist();
  var search = document.getElementById('asearch');
  var suggestion = document.getElementById('asuggestion');
  var selectedvalue = suggestion.getAttribute('orgname');
  var photopath = suggestion.getAttribute('photopath');
  var searchtype = suggestion.getAttribute('searchtype');
  if (selectedvalue != '') {
    addapprovertolist(selectedvalue, suggestion.getAttribute('key'), photopath, searchtype, 0);
  }
  suggestion.value = '';
  search.value = '';
}
function selectapprover(that, e) {
  if (e.keyCode==83 && e.altKey) {
    return;
   }
  switch (e.keyCode){
    case 9: //tab
			if(haveapprover()){
				clearapproversearchvalue();
				//break;
			}
      if (document.getElementById('approver-search-list').style.display!='none') {
        setapproversearchactiveuser();
        addapprover();
        //e.preventDefault();
      }
      break;
    case 13: //enter
      setapproversearchactiveuser();
      addapprover();
			break;
		case  8: //backspace
			if (that.value ==''){
				clearapproversearchboxattributes();
				removeoldapprover();
				showaddapprover();
			}
			break;
  }
}
function downfollowersearchuserlist(suffix) {
  var search = document.getElementById('fsearch' + suffix);
  var par = document.getElementById('follower-search-list' + suffix);
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i+ 1;
      user.className = user.className.replace("active", "");
      break;
    }
  }
  if (activeindx >= users.length) activeindx = 0;
  users[activeindx].className = user.className + ' active';
  scrollelementintoview(users[activeindx], false);
}
function downapproversearchuserlist() {
  var search = document.getElementById('asearch');
  var par = document.getElementById('approver-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i+ 1;
      user.className = user.className.replace("active", "");
      break;
    }
  }
  if (activeindx >= users.length) activeindx = 0;
  users[activeindx].className = user.className + ' active';
  scrollelementintoview(users[activeindx], false);
}
function upfollowersearchuserlist(suffix) {
  var search = document.getElementById('fsearch' + suffix);
  var par = document.getElementById('follower-search-list' + suffix);
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i - 1;
      user.className = user.className.replace("active", "");
      break;
    }
  }
  if (activeindx < 0) activeindx = users.length-1;
  users[activeindx].className = user.className + ' active';
  //search.focus();
  scrollelementintoview(users[activeindx], true);
}
function upapproversearchuserlist() {
  var search = document.getElementById('asearch');
  var par = document.getElementById('approver-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i - 1;
      user.className = user.className.replace("active", "");
      break;
    }
  }
  if (activeindx < 0) activeindx = users.length-1;
  users[activeindx].className = user.className + ' active';
  search.focus();
  scrollelementintoview(users[activeindx], true);
}
function setapproversearchactiveuser() {
  var par = document.getElementById('approver-search-list');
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
  clearapproversearchboxattributes();
  if (activeindx > -1) {
    user = users[activeindx];
    var tbox =  document.getElementById('asuggestion');
    tbox.setAttribute('key', user.getAttribute('key'));
    tbox.setAttribute('searchtype', user.getAttribute('searchtype'));
    tbox.setAttribute('orgname', user.getAttribute('orgname'));
    tbox.setAttribute('photopath', user.getAttribute('photopath'));
  }
}
function setfollowersearchactiveuser(suffix) {
  var par = document.getElementById('follower-search-list' + suffix);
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
  clearfollowersearchboxattributes(suffix);
  if (activeindx > -1) {
    user = users[activeindx];
    var tbox =  document.getElementById('fsuggestion' + suffix);
    tbox.setAttribute('key', user.getAttribute('key'));
    tbox.setAttribute('searchtype', user.getAttribute('searchtype'));
    tbox.setAttribute('orgname', user.getAttribute('orgname'));
    tbox.setAttribute('photopath', user.getAttribute('photopath'));
  }
}
function clearapproversearchboxattributes() {
  var par = document.getElementById('asuggestion');
  par.removeAttribute('key');
  par.removeAttribute('searchtype');
  par.removeAttribute('orgname');
  par.removeAttribute('photopath');
}
function clearfollowersearchboxattributes(suffix) {
  var par = document.getElementById('fsuggestion' + suffix);
  par.removeAttribute('key');
  par.removeAttribute('searchtype');
  par.removeAttribute('orgname');
  par.removeAttribute('photopath');
}
function clearapproveruserlist() {
  var searchlist = document.getElementById('approver-search-list');
  searchlist.innerHTML = '';
  searchlist.style.display = 'none';
 }
function clearfolloweruserlist(suffix) {
  var searchlist = document.getElementById('follower-search-list' + suffix);
  searchlist.innerHTML = '';
  searchlist.style.display = 'none';
}
function onapproverclick(that, key, name, photopath, tasktype) {
  /*insert the value for the autocomplete text field:*/
  var par =  document.getElementById('asuggestion');
  par.setAttribute("key", key);
  par.setAttribute("orgname", name);
  par.setAttribute("photopath",  photopath);
  par.setAttribute("searchtype", tasktype);
  clearapproveruserlist();
  addapprover();
  par.focus();
}
function htmlencode(s) {
  return String(s == null ? '' : s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;').replace(/'/g, '&#39;');
}
var UL_LBL_DEPARTMENT = ']]><%= dept %><![CDATA[';
/* One row of any of the four user suggestion drop downs - Approver, Applicants,
   Notify Users and the Report screen's Users/Departments box. Two things the old
   row did not show: the typed text in bold, so the reason a row matched is
   visible, and a Department tag on the rows that are not a person. The match is
   found with indexOf rather than a prefix test because SearchFollowerUser matches
   on Contains - a row can be in the list on a letter in the middle of the name.

   The tag and the tick are ELEMENTS rather than classes on the row on purpose.
   up/downfollowersearchuserlist() move 'active' by copying the PREVIOUSLY active
   row's whole className onto the next row, which is harmless only while every
   row's className is identical - any per-row type class would be smeared across
   the list on the first arrow key. 'D' is TaskUserType.DEPARTMENT; a person is ''
   and so is the ALL Users row, and both get the tick. */
function searchuserrowhtml(name, photopath, tasktype, searchboxid) {
  var nm = htmlencode(name);
  var box = document.getElementById(searchboxid);
  var typed = box ? box.value : '';
  if (typed.length > 0) {
    var at = name.toLowerCase().indexOf(typed.toLowerCase());
    if (at > -1) {
      nm = htmlencode(name.substr(0, at)) + '<b class="ul-match">' + htmlencode(name.substr(at, typed.length)) + '</b>' + htmlencode(name.substr(at + typed.length));
    }
  }
  var tag = (tasktype == 'D') ? UL_LBL_DEPARTMENT : '';
  var exclass = (tasktype == 'D') ? ' no-radius' : '';
  /* the tag comes BEFORE the name in the markup though it is drawn at the right
     hand end: it is absolutely placed, so DOM order costs it nothing, and being
     the name's previous sibling is what lets the CSS shorten the name on tagged
     rows only (there is no previous-sibling selector). */
  return '<img class="circle-photo' + exclass + '" src="' + htmlencode(photopath) + '" title="' + htmlencode(name) + '" />' +
         (tag == '' ? '<span class="ul-tick">&#10003;</span>'
                    : '<span class="ul-tag">' + tag + '</span>') +
         '<span class="user-name">' + nm + '</span>';
}
function addapproversearchusertolist(name, key, photopath, tasktype) {
  var ul =  document.getElementById('approver-search-list');
  var li = document.createElement("div");
  li.className='user-list';
  li.innerHTML = searchuserrowhtml(name, photopath, tasktype, 'asearch');
  li.setAttribute('title', name);
  li.setAttribute('key', key);
  li.setAttribute('orgname', name);
  li.setAttribute('photopath',  photopath);
  li.setAttribute('searchtype', tasktype);
  li.onclick = function () { onapproverclick(this, key, name, photopath, tasktype); };
  //li.setAttribute('onclick', 'javascript:alert("' + key + '","' + name + '","' + photopath + '","' + tasktype + '")');
  var indx = ul.childNodes.length - 1;
  //ul.insertBefore(li, ul.childNodes[indx]);
  ul.appendChild(li);
  ul.style.display='block';
  var firstli = ul.childNodes[0];
  if (firstli.className.indexOf('active') == -1) {
    firstli.className = firstli.className + ' active';
  }
}
function onfollowerclick(that, key, name, photopath, tasktype, suffix) {
  /*insert the value for the autocomplete text field:*/
  var par =  document.getElementById('fsuggestion' + suffix);
  par.setAttribute("key", key);
  par.setAttribute("orgname", name);
  par.setAttribute("photopath",  photopath);
  par.setAttribute("searchtype", tasktype);
  clearfolloweruserlist(suffix);
  addfollower(suffix);
  par.focus();
}
function addfollowersearchusertolist(name, key, photopath, tasktype, suffix) {
  var ul =  document.getElementById('follower-search-list' + suffix);
  var li = document.createElement("div");
  li.className='user-list';
  li.innerHTML = searchuserrowhtml(name, photopath, tasktype, 'fsearch' + suffix);
  li.setAttribute('title', name);
  li.setAttribute('key', key);
  li.setAttribute('orgname', name);
  li.setAttribute('photopath',  photopath);
  li.setAttribute('searchtype', tasktype);
  li.onclick = function () { onfollowerclick(this, key, name, photopath, tasktype, suffix); };
  var indx = ul.childNodes.length - 1;
  //ul.insertBefore(li, ul.childNodes[indx]);
  ul.appendChild(li);
  ul.style.display='block';
  var firstli = ul.childNodes[0];
  if (firstli.className.indexOf('active') == -1) {
    firstli.className = firstli.className + ' active';
  }
}
function onfocusassignee() {
  var ul = getElementsByClassName(document, 'assignee')[0];
  var lielements = ul.getElementsByTagName("li");
  var search;
  if (lielements.length > 1) {
    search = document.getElementById('fsearch');
  } else {
    search = document.getElementById('asearch');
  }
  search.focus();
}
function searchfollowers(that, e, suffix) {
  switch (e.keyCode) {
    case 13: //enter
    case 16: //shift
    case 17: //ctrl
    case 35: //end
    case 36: //home
      return;
    case 38: //down arrow
      upfollowersearchuserlist(suffix);
      return;
    case 40:  //up arrow
      downfollowersearchuserlist(suffix);
      return;
  }
  setTimeout(function () {
    var st = that.value;
    if (st == '') {
      clearfolloweruserlist(suffix);
      return;
    }
    clearfollowersearchboxattributes(suffix);
    var suggestion = document.getElementById('fsuggestion' + suffix);
    //searchuser(that, 'F', suggestion, getfollowers(suffix));
    window.external.SearchFollowerUser(that.value, getfollowers(suffix), suffix);
  }, 100);
}
function searchapprover(that, e) {
  switch (e.keyCode) {
    case 13: //enter
    case 16: //shift
    case 17: //ctrl
    case 35: //end
    case 36: //home
      return;
    case 38: //down arrow
      upapproversearchuserlist();
      return;
    case 40:  //up arrow
      downapproversearchuserlist();
      return;
  }
  setTimeout(function () {
    var st = that.value;
    if (st == '') {
      clearapproveruserlist();
      return;
    }
    clearapproversearchboxattributes();
    var suggestion = document.getElementById('asuggestion');
    //searchuser(that, 'A', suggestion, '');
    window.external.SearchApproverUser(that.value, '');
  }, 100);
}
function scrollelementintoview(ele, val) {
  if (ele) {
    ele.scrollIntoView(val);
  }
}
function dblclickfocus(that){
  //that.parentElement.classList.add('active');
  that.parentElement.className = that.parentElement.className + ' active';
  setTimeout(function () {
       that.focus();
       }, 2);

}
function toggleapproverbuttonenabled(val) {
  var btn = document.getElementById('saveapprover');
  if (val == 0) {
    btn.disabled = true;
    btn.className += ' disabled';
  } else {
    btn.disabled = false;
    btn.className = btn.className.replace(/disabled/g, '');
  }
}
function saveapprover(that) {
  try {
    var userid = getapprover();
    var users = getfollowers('');
    if (userid == '') {
      updatestatus('Please select approver!');
      document.getElementById('asearch').focus();
      return;
    }
    if (users == '') {
      updatestatus('Please select any one of the users!');
      document.getElementById('fsearch').focus();
      return;
    }
    var notifyusers = getfollowers('-notifyuser');
    updatestatus('');
    showapproverloadicon(1);
    toggleapproverbuttonenabled(0);
    window.external.SaveApprover(userid, users, notifyusers);
  }
  catch(err) {
    alert(err);
    window.external.DebugPrint(err);
  }
}
//*** End Approvers

]]></js>
    ' Value concatenates all text under the js element, so the CDATA markers disappear and the
    ' embedded values sit inline in one script string. saveapprover checks the approver before the
    ' users list and stops at the first empty one, focusing its search box; notify users may be
    ' empty. Before calling SaveApprover it clears the status, shows the load icon and disables
    ' the button, which stays disabled until toggleapproverbuttonenabled gets a non-zero value.
    ' Keyboard selection wraps: moving down from the last of three rows lands on row 0, and moving
    ' up from row 0 lands on row 2.
    Return s.Value
  End Function

  ''' <summary>
  ''' Returns the popover and dropdown helpers as a second script string. It embeds no server
  ''' values, so the text is the same on every call. togglecontextmenu shows the au_ popover only
  ''' when its inline display is exactly none, so the element must start with that inline style, or
  ''' the first click hides it instead. After showing it, the content is scrolled back to the top.
  ''' showsettingsmenu ignores both arguments and only asks the host, through window.external, to
  ''' show its context menu.
  ''' </summary>
  Private Shared Function GetContextMenuJS() As String
    ' showackusers displays the popover briefly to measure it, caps the content at 200px when the
    ' popover is taller, then hides it while computing top. The start is centred on the parent:
    ' with popheight 300 and adjusttop 10, top is -(150 - 10) = -140. If that rises above the
    ' visible top, say scrollTop 0 and parent offsetTop 50, top becomes -50. If the popover would
    ' pass scrollHeight, it is shifted up and the arrow is anchored from the bottom using
    ' DEFAULT_ACK_USER_TOP. Negatives then clamp to 0 and adjusttop is added, so the example ends
    ' at 10px.
    Dim s = <js><![CDATA[
function showsettingsmenu(mid, adjusttop) {
	window.external.ShowContextMenu();
}
function togglecontextmenu(mid, adjusttop) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  if (pop.style.display == 'none') {
    showackusers(mid, adjusttop);
    scrolltotop('popover-content');
  } else {
    pop.style.display = 'none';
  }
}
function showackusers(mid, adjusttop) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  //var acklist = getElementsByClassName(pop, 'popover-list')[0];
  //if (!acklist) return;
  //var lielements = acklist.getElementsByTagName("li");
  //if (lielements.length == 0) return;
  var popover = getElementsByClassName(pop, 'popover-content')[0];
  pop.style.display = 'block';
  if (pop.offsetHeight > 200) {
    if (popover) {
      popover.style.height = '200px';
      if (popover.scrollHeight > popover.clientHeight) {
        //popover.style.paddingRight = '20px';
      }
    }
  }
  var top;
  var scrollTop = (document.documentElement && document.documentElement.scrollTop) || document.body.scrollTop;
  var scrollHeight = (document.documentElement && document.documentElement.scrollHeight) || document.body.scrollHeight;
  var offsetWidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
  pop.style.display = 'block';
  var popwidth = pop.offsetWidth;
  var popheight = pop.offsetHeight;
  top = -1 * (popheight / 2 - adjusttop); //old code end here

  pop.style.display = 'none';
  var arrowtop = "50%";
  var poparrow = getElementsByClassName(pop, 'arrow')[0];

	if(pop.parentNode && pop.parentNode.className=='reminder-round-box'){
		scrollTop=0;
	}
  if (top < scrollTop - pop.parentElement.offsetTop) {
    top = scrollTop - pop.parentElement.offsetTop;
    arrowtop = -1 * (scrollTop - pop.parentElement.offsetTop - pop.parentElement.offsetHeight + 6);
    if (poparrow) poparrow.style.top = arrowtop;
  } else {
    if ((pop.parentElement.offsetTop + popheight) > scrollHeight) {
      if (scrollHeight > pop.parentElement.offsetTop) {
        top = (scrollHeight - pop.parentElement.offsetTop - popheight);
        if (msieversion() == 7) {
          top = top - 10;
        }
      } else {
        top = -1 * (popheight - 25);
      }
      arrowtop = scrollHeight - pop.parentElement.offsetTop - pop.parentElement.offsetHeight - 5;
      if (poparrow){
      poparrow.style.top = 'auto';
      poparrow.style.bottom = arrowtop - DEFAULT_ACK_USER_TOP;
      }
    } else {
      if (poparrow) poparrow.style.top = arrowtop;
    }
  }
  if (top < 0) top = 0;
  top = top + adjusttop;
  pop.style.top = top + 'px';
  pop.style.display = 'block';
}
function hidepopovermenu() {
  var popovers = getElementsByClassName(document, 'popover');
  var popover;
  for (var i = 0; i < popovers.length; i++) {
    popover = popovers[i];
    popover.style.display = 'none';
  }
    var dropdowns = getElementsByClassName(document, 'settingdropdown-content');
       for (i = 0; i < dropdowns.length; i++) {
      var openDropdown = dropdowns[i];
      if (openDropdown.className.indexOf('show') >-1) {
        openDropdown.className = openDropdown.className.replace(/show/g, '');
      }
      //if (openDropdown.classList.contains('show')) {
      //  openDropdown.classList.remove('show');
      //}
    }
}
]]></js>
    ' Returns the concatenated text of the js element, the same way as the approver script.
    ' Neither string includes script tags, so any wrapping in a script element happens wherever
    ' the string is used. hidepopovermenu in this block hides every popover element and removes
    ' each occurrence of the text show from the class names of settingdropdown-content elements.
    Return s.Value
  End Function

End Class
