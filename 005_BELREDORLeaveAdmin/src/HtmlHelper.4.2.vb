Partial Public Class HtmlHelper

  ''' <summary>
  ''' Returns the approver picker script as one string. The script calls GetCurrentUserName,
  ''' SearchFollowerUser, SearchApproverUser, SaveApprover and DebugPrint on window.external, so the
  ''' host object must expose members with those names and argument counts. The page must also
  ''' provide getElementsByClassName, updatestatus, showapproverloadicon, advancedsearch and
  ''' savetask before any of these functions run.
  ''' </summary>
  Public Shared Function GetApproverJS() As String
    ' closeimg is computed once here, and the same string goes into three places in the script:
    ' the src of the approver close icon, the src of the follower close icon, and the value that
    ' mouseoutcloseimage puts back. The script text therefore carries this value three times, so
    ' its size grows with the image. Nothing is cached between calls, so every call of
    ' GetApproverJS reads the resource and builds the value again.
    Dim closeimg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes, "closes.png")
    ' closeredimg appears only once, inside mouseovercloseimage. Both markup branches in
    ' addselectedusertolist wire the same onmouseover handler, so approver and follower close
    ' icons both switch to this image on hover. Both values are built before the XML literal
    ' because the literal has no place to compute them; they can only be joined in through the Add
    ' calls below.
    Dim closeredimg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes_red, "closered.png")

    ' The CDATA literal lets the script keep its <, & and quotes unescaped. The literal is split
    ' wherever an image value has to be inserted.
    Dim x = <js><![CDATA[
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
function htmlencode(s) {
  return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;').replace(/'/g, '&#39;');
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
    li.innerHTML = '<div><img class="circle-photo '+ adclass +'" src="'+ htmlencode(photopath) +'" /><span class="approver-name">' + htmlencode(name) + '</span><img class="approver-close" src="]]></js>
    ' The close image text goes inside a single-quoted script string and a double-quoted src
    ' attribute without encoding. A quote mark or line break in it would end the string early and
    ' break the whole script.
    x.Add(closeimg)
    ' Each CDATA piece starts exactly where the text before the image stopped, beginning with the
    ' quote that closes src. x.Value joins the pieces in the order they were added, so the Add
    ' calls cannot be reordered.
    x.Add(<![CDATA[" onclick="javascript:removeapprover(this.parentNode);" onmouseover ="javascript:mouseovercloseimage(this);" onmouseout ="javascript:mouseoutcloseimage(this);" ></div>';
  } else {
    li.innerHTML = '<div><img class="circle-photo '+ adclass +'" src="'+ htmlencode(photopath) +'" /><span class="approver-name">' + htmlencode(name) + '</span><img class="close-followers" src="]]>)
    ' Follower entries call removefollower, which runs advancedsearch again when the entry was
    ' removed from ui-users-report.
    x.Add(closeimg)
    ' This piece finishes the follower entry markup. Then, for both branches, it tags the new li
    ' with key and searchtype and inserts it before the current last li, so the input item stays
    ' last. Example: a list holding [Ann, input] gets the new li at index 1, giving [Ann, Bob,
    ' input]. removealllisexceptfirst removes from index length-2 down to 0, so it keeps only that
    ' last li. getfollowers later reads those attributes as key||searchtype joined by commas: keys
    ' 5 (U) and 7 (D) give 5||U,7||D, while a key of -1 stops the loop and yields just -1.
    x.Add(<![CDATA[" onclick="javascript:removefollower(this.parentNode);" onmouseover ="javascript:mouseovercloseimage(this);" onmouseout ="javascript:mouseoutcloseimage(this);"></div>';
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
 that.src = "]]>)
    ' The hover image goes inside a double-quoted script string. A double quote, backslash or line
    ' break in it would end or alter that string.
    x.Add(closeredimg)
    ' This piece closes the hover string, ends mouseovercloseimage and opens mouseoutcloseimage up
    ' to its opening quote, so the next Add lands inside that string. The inline handlers pass
    ' this, the img element itself, so each handler changes only the src of the icon under the
    ' pointer. The handlers are named inside markup strings and reached as global functions, so
    ' renaming any of them means changing the markup text in addselectedusertolist too.
    x.Add(<![CDATA[";
}
function mouseoutcloseimage(that) {
 that.src = "]]>)
    ' Mouse-out puts back closeimg, the same value used for both kinds of close icon. If the icons
    ' ever used different images, an icon would change after its first hover.
    x.Add(closeimg)
    ' Typing in a search box waits 100 ms, then passes the box text to the host, along with the
    ' current getfollowers string for followers. Key 40 moves the active result down, wrapping
    ' from the last to index 0, and 38 moves it up, wrapping to the last. With three results and
    ' index 2 active, key 40 gives 3, which wraps to 0. Enter or Tab copies the active result's
    ' attributes onto the suggestion box, and addfollower or addapprover reads them back.
    ' saveapprover requires an approver, then at least one follower, before it disables the button
    ' and calls SaveApprover with three strings.
    x.Add(<![CDATA[";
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
function addapproversearchusertolist(name, key, photopath, tasktype) {
  var ul =  document.getElementById('approver-search-list');
  var li = document.createElement("div");
  li.className='user-list';
  li.innerHTML = '<img class="circle-photo" src="'+ htmlencode(photopath) +'" title="' + htmlencode(name) + '" /><span class="user-name">' + htmlencode(name) + ' </span>';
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
  var exclass ='';
  if (tasktype == 'D') exclass = ' no-radius';
  var li = document.createElement("div");
  li.className='user-list';
  li.innerHTML = '<img class="circle-photo'+ exclass +'" src="'+ htmlencode(photopath) +'" title="' + htmlencode(name) + '" /><span class="user-name">' + htmlencode(name) + ' </span>';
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

]]>)
    ' Value joins every text and CDATA node in order, without the js tags, which yields the plain
    ' script.
    Return x.Value
  End Function

  ''' <summary>
  ''' Returns the popover and settings menu script. showsettingsmenu ignores both arguments and asks
  ''' the host to show the menu.
  ''' </summary>
  Private Shared Function GetContextMenuJS() As String
    ' Popovers are found by the id 'au_' plus mid; if none exists, the call returns without doing
    ' anything. showackusers shows the popover for a moment to measure it, because offset sizes
    ' read 0 while display is none, then hides it again until its top is worked out.
    Dim x = <js><![CDATA[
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
    ' As in GetApproverJS, Value returns the script text without the js tags.
    Return x.Value
  End Function

End Class
