Imports BELREDOR.Common.ImageHelper
Imports System.Xml.Linq
Imports System.Security.Cryptography
Imports BELREDOR.Packet.ValvaTec
Imports Newtonsoft.Json

Partial Public Class HtmlHelper
    ''' <summary>
    ''' Builds the script for the task detail page as one string and returns it. Nothing is cached,
    ''' so each call reads the two close images again and rebuilds the whole text. The script runs
    ''' in the page apart from its calls on window.external: AddTask, SearchAssigneeUser,
    ''' SearchFollowerUser, SetReminderTime, DeleteReminder, GetBigDate, GetSmallDate,
    ''' ValidateStartTime, ValidateEndTime and GetCurrentDate. The hosting side must therefore
    ''' expose methods of those names taking the argument counts used here. The page must also
    ''' contain the ids and class names the script looks up, such as asearch, fsearch, asuggestion,
    ''' fsuggestion, cbostatus, assignee and followers.
    ''' </summary>
    Private Shared Function GetTaskDetailJS() As String
        ' Gets the normal close icon as a source string from EmbedImageToSourcePath and escapes
        ' each single quote as \'. The value is later spliced into single-quoted script literals,
        ' so an unescaped quote would end the literal early and break the script. For instance,
        ' text holding it's becomes it\'s, which the browser reads back as it's. This one img
        ' string is used for the assignee close button, the follower close button and
        ' mouseoutcloseimage, so the icon shown at rest and the one restored after hover are the
        ' same text.
        Dim img As String = EmbedImageToSourcePath(My.Resources.closes, "closes.png").Replace("'", "\'")
        ' Red variant of the close icon, used only by mouseovercloseimage for the hover state. It
        ' gets the same quote escaping as img because it is also spliced into a script string
        ' literal. Both images come from the compiled resources on every call, so replacing either
        ' resource changes what the page shows without any edit to the script text.
        Dim imgred As String = EmbedImageToSourcePath(My.Resources.closes_red, "closered.png").Replace("'", "\'")
        ' The element named js in the empty namespace only collects text pieces in the order they
        ' are added. Its name never reaches the result, and neither does any XML escaping, because
        ' the method returns Value rather than the element's markup. Holding the script in CDATA
        ' keeps its quotes, angle brackets and ampersands exactly as written, while the plain
        ' image strings sit between the CDATA blocks as ordinary text nodes.
        Dim js As XElement = New XElement(XName.Get("js", ""))
        ' Doubled quotes in this Visual Basic literal become single double quotes in the script.
        ' The assignee and follower halves mirror each other: typing in asearch or fsearch asks
        ' the host for matches, and the add...searchusertolist functions fill the matching search
        ' list. The arrow functions move the active class with wrap-around. With three entries and
        ' the last one active, down gives index 3, which wraps to 0; up from index 0 gives -1,
        ' which wraps to 2. The chosen entry's key, searchtype, orgname and photopath are copied
        ' onto asuggestion or fsuggestion, which addassignee and addfollower read afterwards.
        js.Add(New XCData("
var PROJECT_NAME='';
function downfollowersearchuserlist() {
var search = document.getElementById('fsearch');
  var par = document.getElementById('follower-search-list');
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
function downassigneesearchuserlist() {
var search = document.getElementById('asearch');
  var par = document.getElementById('assignee-search-list');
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
 function upfollowersearchuserlist() {
var search = document.getElementById('fsearch');
  var par = document.getElementById('follower-search-list');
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
    //search.focus();
  scrollelementintoview(users[activeindx], true);
  }
function upassigneesearchuserlist() {
var search = document.getElementById('asearch');
  var par = document.getElementById('assignee-search-list');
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
    search.focus();
  scrollelementintoview(users[activeindx], true);
  
}
function setassigneesearchactiveuser() {
  var par = document.getElementById('assignee-search-list');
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
  clearassigneesearchboxattributes();
  if (activeindx > -1) {
    user = users[activeindx];
    var tbox =  document.getElementById('asuggestion');
    tbox.setAttribute('key', user.getAttribute('key'));
    tbox.setAttribute('searchtype', user.getAttribute('searchtype'));
    tbox.setAttribute('orgname', user.getAttribute('orgname'));
    tbox.setAttribute('photopath', user.getAttribute('photopath'));
  }
}
function setfollowersearchactiveuser() {
  var par = document.getElementById('follower-search-list');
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
  clearfollowersearchboxattributes();
  if (activeindx > -1) {
    user = users[activeindx];
      var tbox =  document.getElementById('fsuggestion');
    tbox.setAttribute('key', user.getAttribute('key'));
    tbox.setAttribute('searchtype', user.getAttribute('searchtype'));
    tbox.setAttribute('orgname', user.getAttribute('orgname'));
    tbox.setAttribute('photopath', user.getAttribute('photopath'));
  }
}
function clearassigneesearchboxattributes() {
  var par = document.getElementById('asuggestion');
  par.removeAttribute('key');
  par.removeAttribute('searchtype');
  par.removeAttribute('orgname');
  par.removeAttribute('photopath');
}
function clearfollowersearchboxattributes() {
  var par = document.getElementById('fsuggestion');
  par.removeAttribute('key');
  par.removeAttribute('searchtype');
  par.removeAttribute('orgname');
  par.removeAttribute('photopath');
}
function clearassigneeuserlist() {
  var searchlist = document.getElementById('assignee-search-list');
  searchlist.innerHTML = '';
  searchlist.style.display = 'none';
 }
 function clearfolloweruserlist() {
  var searchlist = document.getElementById('follower-search-list');
  searchlist.innerHTML = '';
  searchlist.style.display = 'none';
 }
function onassigneeclick(that, key, name, photopath, tasktype) {
  /*insert the value for the autocomplete text field:*/
  var par =  document.getElementById('asuggestion');
  par.setAttribute(""key"", key);
  par.setAttribute(""orgname"", name);
  par.setAttribute(""photopath"",  photopath);
  par.setAttribute(""searchtype"", tasktype);
  clearassigneeuserlist();
  addassignee();
  par.focus();
}
function escapehtml(val) {
  return String(val).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/""/g, '&quot;').replace(/'/g, '&#39;');
}
function addassigneesearchusertolist(name, key, photopath, tasktype) {
  var ul =  document.getElementById('assignee-search-list');
  var li = document.createElement(""div"");
  li.className='user-list';
  li.innerHTML = '<img class=""circle-photo"" src=""'+ escapehtml(photopath) +'"" title=""' + escapehtml(name) + '"" /><span class=""user-name"">' + escapehtml(name) + ' </span>';
  li.setAttribute('key', key);
  li.setAttribute('orgname', name);
  li.setAttribute('photopath',  photopath);
  li.setAttribute('searchtype', tasktype);
  li.onclick = function () { onassigneeclick(this, key, name, photopath, tasktype); };
  //li.setAttribute('onclick', 'javascript:alert(""' + key + '"",""' + name + '"",""' + photopath + '"",""' + tasktype + '"")');
  var indx = ul.childNodes.length - 1;
  //ul.insertBefore(li, ul.childNodes[indx]);
  ul.appendChild(li);
  ul.style.display='block';
  var firstli = ul.childNodes[0];
  if (firstli.className.indexOf('active') == -1) {
    firstli.className = firstli.className + ' active';
  }
}
function onfollowerclick(that, key, name, photopath, tasktype) {
  /*insert the value for the autocomplete text field:*/
  var par =  document.getElementById('fsuggestion');
  par.setAttribute(""key"", key);
  par.setAttribute(""orgname"", name);
  par.setAttribute(""photopath"",  photopath);
  par.setAttribute(""searchtype"", tasktype);
  clearfolloweruserlist();
  addfollower();
  par.focus();
}
function addfollowersearchusertolist(name, key, photopath, tasktype) {
  var ul =  document.getElementById('follower-search-list');
  var li = document.createElement(""div"");
  li.className='user-list';
  li.innerHTML = '<img class=""circle-photo"" src=""'+ escapehtml(photopath) +'"" title=""' + escapehtml(name) + '"" /><span class=""user-name"">' + escapehtml(name) + ' </span>';
  li.setAttribute('key', key);
  li.setAttribute('orgname', name);
  li.setAttribute('photopath',  photopath);
  li.setAttribute('searchtype', tasktype);
  li.onclick = function () { onfollowerclick(this, key, name, photopath, tasktype); };
  var indx = ul.childNodes.length - 1;
  //ul.insertBefore(li, ul.childNodes[indx]);
  ul.appendChild(li);
  ul.style.display='block';
  var firstli = ul.childNodes[0];
  if (firstli.className.indexOf('active') == -1) {
    firstli.className = firstli.className + ' active';
  }
}
function savetask() {
  var btnsavetask = document.getElementById(""savetask"");
  addtask(btnsavetask) 
}
function tasknamefocus(){
	var taskname = document.getElementById(""txttaskname"");
	taskname.focus();
	clearselection('txttaskname');
	//var length =taskname.value.length;  
	//taskname.setSelectionRange(length, length);  
}
function addtask(that) {
  that.disabled = true;
  toggleaddload(1);
  updatestatus('');
  var taskname = document.getElementById(""txttaskname"").innerText;
  var startdate = document.getElementById(""txtstartdate"").value;
	var starttime = document.getElementById(""txtstartdatetime"").value;
  var enddate = document.getElementById(""txtenddate"").value;
	var endtime = document.getElementById(""txtenddatetime"").value;
  var assigneeid = getassignee(); 
  var assigneename = getassigneename(); 
  var followers =getfollowers();
  var percentage = document.getElementById(""cbopercentage"").value;
  var priority = document.getElementById(""cbopriority"").value;
  var description = document.getElementById(""txtdescription"").innerText;
  var cbostatus = document.getElementById(""cbostatus"");
	var remindertime = document.getElementById(""txtreminderdate"").value;

  var taskstatusid = cbostatus.value;
  var indx = cbostatus.selectedIndex ;
  if(indx  < 0){
    indx =0;
  }
  var isclosed = cbostatus.options[indx].getAttribute('closed');
  window.external.AddTask(taskname, startdate, starttime, enddate, endtime, assigneeid, followers, taskstatusid, percentage, priority, PROJECT_NAME, description, isclosed, assigneename, remindertime);
}
function settasknameanddescription(taskname, description){
  document.getElementById(""txttaskname"").innerHTML = '<pre>' + escapehtml(taskname) + '</pre>';
  document.getElementById(""txtdescription"").innerHTML = '<pre>' + escapehtml(description)  + '</pre>';
  //toggletasknametexarearow();
	tasknamefocus();
}
function assigntaskvalues(taskname, startdate, starttime, enddate, endtime, taskstatusid, percentage, priority, projectname, createdbyhtml, description) {
  settasknameanddescription(taskname, description);
  //document.getElementById(""txttaskname"").value = taskname;
  
  document.getElementById(""txtstartdate"").value = startdate;
	document.getElementById(""txtstartdatetime"").value = starttime;
  document.getElementById(""txtenddate"").value = enddate;
	document.getElementById(""txtenddatetime"").value = endtime;
  if(STARTDATEPICKER) STARTDATEPICKER.setValue(startdate);
  if(STARTIMETPICKER) STARTIMETPICKER.setValue(starttime);
  if(ENDDATEPICKER) ENDDATEPICKER.setValue(enddate);
  if(ENDTIMEPICKER) ENDTIMEPICKER.setValue(endtime);

  document.getElementById(""cbostatus"").value = taskstatusid;
  document.getElementById(""cbopercentage"").value = percentage;
  document.getElementById(""cbopriority"").value = priority;
  //document.getElementById(""txtdescription"").value = description;
  setcreatedbyhtml(createdbyhtml);
  clearassigneefollowers();
  PROJECT_NAME= projectname;
  showaddassignee();
	resettimecontrols();
}
function containscontent() {
  var el = document.getElementById('txtdescription');
if (el !== null && el.innerText !== """")
{
  return 'c';
}
 el = document.getElementById('txttaskname')
if (el !== null && el.innerText !== """")
{
  return 'c';
}

return 'n';
}
function resettimecontrols(){
	ondatechange(document.getElementById(""txtstartdate""));
	ondatechange(document.getElementById(""txtenddate""));
}
function setcreatedbyhtml(createdbyhtml){
  getElementsByClassName(document, 'created-by')[0].innerHTML = createdbyhtml;
}
function clearassigneefollowers(){
  removealllisexceptfirst(getElementsByClassName(document, 'followers')[0]);
  clearassignee();
}
function clearassignee(){
  removealllisexceptfirst(getElementsByClassName(document, 'assignee')[0]);
  showaddassignee();
}
function getassignee() {
  var ul = getElementsByClassName(document, 'assignee')[0];
  var lielements = ul.getElementsByTagName(""li"");
  var assignee = '';
  if (lielements[0].hasAttribute(""key"")) {
    assignee = lielements[0].getAttribute(""key"");
  }
  return assignee;
}
function getassigneename() {
  var ul = getElementsByClassName(document, 'assignee')[0];
  var lielements = ul.getElementsByTagName(""li"");
  var assignee = '';
  var span = getElementsByClassName(lielements[0], 'assignee-name')[0];
  if (span) {
    assignee = span.innerText;
  }
  return assignee;
}
function getfollowers() {
  var ul = getElementsByClassName(document, 'followers')[0];
  var lielements = ul.getElementsByTagName(""li"");
  var followers = '';
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].hasAttribute(""key"")) {
      //if(lielements[i].getAttribute(""searchtype"") == 'C'){
        //PROJECT_NAME = lielements[i].getAttribute(""key"");
      //}else{
        followers = followers + lielements[i].getAttribute(""key"") + '||' + lielements[i].getAttribute(""searchtype"")  + ',';
      //}
    }
  }
  if(followers !=''){
    followers= followers.substring(0, followers.length-1);
  }
  return followers;
}
function removealllisexceptfirst(ul){
  var lielements = ul.getElementsByTagName(""li"");
  
  for (i = lielements.length - 2; i >= 0; i--) {
    lielements[i].parentElement.removeChild(lielements[i]);
  }
}
function addfollowertolist(name, key, photopath, searchtype) {
  var ul = getElementsByClassName(document, 'followers')[0];
  addselectedusertolist(ul, name, key, photopath, searchtype);
 // var li = getElementsByClassName(ul, 'noborder')[0];
  //li.style.display = 'none';
}
function addassigneetolist(name, key, photopath, searchtype) {
  if(name ==null){
    return;
  }
  var ul = getElementsByClassName(document, 'assignee')[0];
  addselectedusertolist(ul, name, key, photopath, searchtype);
  var li = getElementsByClassName(ul, 'noborder')[0];
	li.style.width ='20%';
  //li.style.display = 'none';
}
function addselectedusertolist(ul, name, key, photopath, searchtype) {
  if(name == null){
    return;
  }
  var indx;
  var li = document.createElement(""li"");
  if (ul.id == 'assignee') {
    //li.innerHTML = '<img src="""))
        ' First splice of img. The previous CDATA chunk stops right after an opening src=" quote,
        ' and this text node continues the same script line. The image text and the chunk that
        ' follows therefore join with no line break between them. Every later splice follows the
        ' same pattern: a chunk ends inside an opened quoted attribute, the image string is added,
        ' and the next chunk closes the attribute and carries on with the rest of the line.
        js.Add(img)
        ' In the assignee branch the entry becomes a div holding the photo, the name in an
        ' assignee-name span, and a close image. Both photopath and name pass through escapehtml.
        ' That function replaces the ampersand first, so the entities it adds afterwards are not
        ' escaped a second time; for example a<b&c becomes a&lt;b&amp;c. getassigneename later
        ' reads the text of the assignee-name span inside the first li, so that class name and its
        ' place in the markup must be kept.
        js.Add(New XCData(""" onclick=""javascript:removeassignee(this);"" />' + name;
    li.innerHTML = '<div><img class=""circle-photo"" src=""'+ escapehtml(photopath) +'"" /><span class=""assignee-name"">' + escapehtml(name) + '</span><img class=""assignee-close"" src="""))
        ' Supplies the close image source for the assignee entry. At this point the image text
        ' sits inside a single-quoted script string that is being assigned to li.innerHTML, so the
        ' \' escaping applied when img was built is what keeps the literal intact. The same string
        ' appears in the src of every assignee close button the page creates.
        js.Add(img)
        ' The close image passes its parent div to removeassignee. removeuser then removes that
        ' div's parent, the whole li, and showaddassignee makes the noborder entry visible again
        ' at auto width. After either branch, the li gets key, searchtype and class
        ' assignee-margin-right, then is inserted before the list's last child node, so the
        ' trailing node stays last. removealllisexceptfirst relies on that layout: it removes from
        ' the second-to-last li down to index 0, keeping only the final li. getassignee reads the
        ' key from the first li.
        js.Add(New XCData(""" onclick=""javascript:removeassignee(this.parentNode);"" onmouseover =""javascript:mouseovercloseimage(this);"" onmouseout =""javascript:mouseoutcloseimage(this);"" ></div>';

  } else {
    //li.innerHTML = '<img src="""))
        ' Follower branch, taken for any list whose id is not assignee, which in this script means
        ' the followers list reached through addfollowertolist. It uses the same splice pattern as
        ' the assignee branch: img is placed right after an opening src quote, and the next chunk
        ' resumes the same script line.
        js.Add(img)
        ' Closes the attribute opened before the splice and ends that script line. The text here,
        ' together with the image added next, must leave the quotes balanced so that the live
        ' innerHTML assignment a few lines further down still parses as script.
        js.Add(New XCData(""" onclick=""javascript:removefollower(this);"" />' + name;
   // li.innerHTML = '<div><img class=""circle-photo"" src=""'+ photopath +'"" title=""' + name + '"" /><img class=""close-followers"" src="""))
        ' Second splice in the follower branch. Like every other splice, it relies on the \'
        ' escaping done when img was built, because the surrounding text is a single-quoted script
        ' string.
        js.Add(img)
        ' Closes the attribute opened before the splice. The chunk then carries the follower entry
        ' markup: the same photo, assignee-name span and close image layout as an assignee, except
        ' that the close image has the class close-followers. getfollowers reads only the key and
        ' searchtype attributes of each li, so changing this inner markup does not change what is
        ' sent to the host.
        js.Add(New XCData(""" onclick=""javascript:removefollower(this.parentNode);"" />';
     li.innerHTML = '<div><img class=""circle-photo"" src=""'+ escapehtml(photopath) +'"" /><span class=""assignee-name"">' + escapehtml(name) + '</span><img class=""close-followers"" src="""))
        ' Close image source for a follower entry. It is the same img string as the assignee close
        ' button, so both lists show one icon at rest, and mouseoutcloseimage restores that same
        ' text.
        js.Add(img)
        ' Clicking a follower's close image calls removefollower with its parent div, which
        ' removes the surrounding li; unlike removeassignee, it does not touch the add entry.
        ' getfollowers later walks every li that has a key attribute and joins them as
        ' key||searchtype pairs separated by commas, trimming the final comma. Followers with keys
        ' 12 and 7 and search type U give 12||U,7||U, and an empty list gives an empty string.
        js.Add(New XCData(""" onclick=""javascript:removefollower(this.parentNode);"" onmouseover =""javascript:mouseovercloseimage(this);"" onmouseout =""javascript:mouseoutcloseimage(this);""></div>';
  }
  li.setAttribute('key', key);
  li.setAttribute('searchtype', searchtype);
	li.setAttribute('class','assignee-margin-right');
	var indx = ul.childNodes.length - 1;
  //ul.appendChild(li);
  ul.insertBefore(li, ul.childNodes[indx]);
  ul.style.display='block';
}
function showaddassignee(){
  var ul = getElementsByClassName(document, 'assignee')[0];
  var li = getElementsByClassName(ul, 'noborder')[0];
  li.style.display = 'inline-block';
	li.style.width ='auto';
}
function mouseovercloseimage(that) {
 that.src = """))
        ' mouseovercloseimage swaps the hovered close image to the red icon by assigning imgred
        ' inside a double-quoted literal. The \' escapes from its construction still work there,
        ' because a backslash before a single quote in a double-quoted script string yields the
        ' quote itself.
        js.Add(imgred)
        ' Ends the hover-in handler. Both hover handlers are wired through the onmouseover and
        ' onmouseout attributes written into each assignee and follower entry, so they act only on
        ' close images created by addselectedusertolist.
        js.Add(New XCData(""";
}
function mouseoutcloseimage(that) {
 that.src = """))
        ' mouseoutcloseimage restores the img string that the entry markup used for src, so the
        ' icon after hover matches the one first shown.
        js.Add(img)
        ' The remaining chunk holds the rest of the script. removeoldassignee deletes every li
        ' without the noborder class, and addassignee calls it before adding, so one selection
        ' replaces any earlier assignee. haveassignee counts the noborder li too, hence its test
        ' of more than one. A backspace in an empty fsearch removes the second-to-last li, the
        ' newest follower. The search handlers wait 100 ms so that.value already includes the key
        ' just typed. They ignore Enter, Shift, Ctrl, Home and End, map key 38 to the up function
        ' and 40 to down, and the follower search sends getfollowers() to the host.
        js.Add(New XCData(""";
}

function removeassignee(that) {
  removeuser(that);
  showaddassignee();
}
function removeoldassignee(){
	var ul = getElementsByClassName(document, 'assignee')[0];
	var lielements = ul.getElementsByTagName(""li"");
	var li;
	for(var i = lielements.length - 1; i >=0; i--){
		li=lielements[i];
		if(li.className.indexOf('noborder') == -1){
			li.remove();
		}
	}
}
function haveassignee(){
	var ul = getElementsByClassName(document, 'assignee')[0];
	var lielements = ul.getElementsByTagName(""li"");
	if(lielements.length > 1)
		return true;
	else
		return false;
}
function clearassigneesearchvalue(){
	var search = document.getElementById('asearch');
	search.value = '';
}
function removefollower(that) {
  /*var par = that.parentElement;
  if(par.getAttribute(""searchtype"") == 'C'){
    PROJECT_NAME='';
  }*/
  removeuser(that);
}
function removeuser(that) {
  var par = that.parentElement;
  par.remove();
}

function cbopercentagekeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  var percentage = document.getElementById('cbopercentage');
  switch (keypressed) {
    case 9: //tab key
      eve.preventDefault();
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('fsearch');
      } else {
        ele = document.getElementById('cbopriority');
      }
      if (ele) {
        ele.focus();
      }
      break;
    case 38: //up arrow
      eve.preventDefault();
      if (percentage.selectedIndex - 1 >= 0) {
        percentage.selectedIndex = percentage.selectedIndex - 1;
      }
      break;
    case 40: //down arrow
      eve.preventDefault();
      if (percentage.selectedIndex + 1 < percentage.options.length) {
        percentage.selectedIndex = percentage.selectedIndex + 1;
      }
      break;
  }
}
function cboprioritykeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  var priority = document.getElementById('cbopriority');
  switch (keypressed) {
    case 9: //tab key
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('cbopercentage');
      } else {
        ele = document.getElementById('txtdescription');
      }
      if (ele) {
        ele.focus();
      }
      break;
    case 38: //up arrow
      eve.preventDefault();
      if (priority.selectedIndex - 1 >= 0) {
        priority.selectedIndex = priority.selectedIndex - 1;
      }
      break;
    case 40: //down arrow
      eve.preventDefault();
      if (priority.selectedIndex + 1 < priority.options.length) {
        priority.selectedIndex = priority.selectedIndex + 1;
      }
      break;
  }
}
function selectfollower(that, e) {
  if  (e.keyCode==83 && e.altKey) {
    savetask();
    return;
   }
  switch (e.keyCode){
  /*  case 9: //tab
    e.preventDefault();
    var cbopercentage = document.getElementById('cbopercentage');
    if (cbopercentage) {
        cbopercentage.focus();
    }
    break;*/
  
    case 13: //enter
      setfollowersearchactiveuser();
      addfollower();
      break;
    case  8: //backspace
      var search = document.getElementById('fsearch');
      if (search.value == ''){
        var ul = getElementsByClassName(document, 'followers')[0];
        var lielements = ul.getElementsByTagName(""li"");
        if ( lielements.length>1 ) {
          ul.removeChild(lielements[lielements.length-2]);   
        } 
        return;
      }
      break;
    }
}
function addfollower() {
  clearfolloweruserlist();
  var search = document.getElementById('fsearch');
  var suggestion = document.getElementById('fsuggestion');
  var selectedvalue = suggestion.getAttribute('orgname');
  var photopath = suggestion.getAttribute('photopath');
  var searchtype = suggestion.getAttribute('searchtype');
  if (selectedvalue != '') {
    addfollowertolist(selectedvalue, suggestion.getAttribute('key'), photopath, searchtype);
  }
  suggestion.value = '';
  search.value = '';
  search.focus();
  }
function addassignee() {
  clearassigneeuserlist();
  var search = document.getElementById('asearch');
  var suggestion = document.getElementById('asuggestion');
  var selectedvalue = suggestion.getAttribute('orgname');
  var photopath = suggestion.getAttribute('photopath');
  var searchtype = suggestion.getAttribute('searchtype');
  if (selectedvalue != null && selectedvalue != '') {
	removeoldassignee();
    addassigneetolist(selectedvalue, suggestion.getAttribute('key'), photopath, searchtype);
  }
  suggestion.value = '';
  search.value = '';
  document.getElementById('cbostatus').focus();
  //var ul = getElementsByClassName(document, 'assignee')[0];
  //var li = getElementsByClassName(ul, 'noborder')[0];
  //li.style.display = 'none';
  //UserCollection.removeUser(O.UserKey);
}
var STARTDATEPICKER, STARTIMETPICKER, ENDDATEPICKER, ENDTIMEPICKER, REMINDERDATEPICKER;
function onfocustaskname() {
  var taskname = document.getElementById('txttaskname');
  taskname.focus();
  STARTDATEPICKER = rome(txtstartdate, { time: false, weekStart: 1 });
  ENDDATEPICKER = rome(txtenddate, { time: false, weekStart: 1 });
	STARTIMETPICKER = rome(txtstartdatetime, { date: false });
	ENDTIMEPICKER = rome(txtenddatetime, { date: false });
  REMINDERDATEPICKER = null;
	if (document.getElementById('txtreminderdate')) {
    REMINDERDATEPICKER = rome(txtreminderdate, { weekStart: 1 });
  }
}
function onfocusassignee() {
  var ul = getElementsByClassName(document, 'assignee')[0];
  var lielements = ul.getElementsByTagName(""li"");
  var search;
  if (lielements.length > 1) {
    search = document.getElementById('fsearch');
  } else {
    search = document.getElementById('asearch');
  }
  search.focus();
}
function searchfollowers(that, e) {
switch (e.keyCode) {
    case 13: //enter
    case 16: //shift
    case 17: //ctrl
    case 35: //end
    case 36: //home
      return;
    case 38: //down arrow
      upfollowersearchuserlist();
      return;
    case 40:  //up arrow
      downfollowersearchuserlist();
      return;
  }
  setTimeout(function () {
    var st = that.value;
    if (st == '') {
      clearfolloweruserlist();
      return;
    }
    clearfollowersearchboxattributes();
 var suggestion = document.getElementById('fsuggestion');
  // searchuser(that, 'F', suggestion, getfollowers());
  window.external.SearchFollowerUser(that.value, getfollowers(), PROJECT_NAME);
  }, 100);
  
}
function searchassignee(that, e) {
  switch (e.keyCode) {
    case 13: //enter
    case 16: //shift
    case 17: //ctrl
    case 35: //end
    case 36: //home
      return;
    case 38: //down arrow
      upassigneesearchuserlist();
      return;
    case 40:  //up arrow
      downassigneesearchuserlist();
      return;
  }
  setTimeout(function () {
    var st = that.value;
    if (st == '') {
      clearassigneeuserlist();
      return;
    }
    clearassigneesearchboxattributes();
    var suggestion = document.getElementById('asuggestion');
    //searchuser(that, 'A', suggestion, '');
    window.external.SearchAssigneeUser(that.value, '', PROJECT_NAME);
  }, 100);
}
function searchuser(that, type, suggestion, excludeusers) {
  var user = window.external.SearchUser(that.value, type, excludeusers, PROJECT_NAME);
  suggestion.value = '';
  suggestion.setAttribute('key', '');
  suggestion.setAttribute('orgname', '');
  suggestion.setAttribute('photopath', '');
  suggestion.setAttribute(""searchtype"", '');
  if(!user ||  user=='') return;
  var auser = user.split('||');
  suggestion.value = that.value + auser[1].substring(that.value.length);
  suggestion.setAttribute(""key"", auser[0]);
  suggestion.setAttribute(""orgname"", auser[1]);
  suggestion.setAttribute(""photopath"", auser[2]);
  suggestion.setAttribute(""searchtype"", auser[3]);
}

function scrollelementintoview(ele, val) {
  if (ele) {
    ele.scrollIntoView(val);
  }
}
function selectassignee(that, e) {
 if  (e.keyCode==83 && e.altKey) {
    savetask();
    return;
   }
  switch (e.keyCode){
    case 9: //tab
			if(haveassignee()){
				clearassigneesearchvalue();
				break;
			}
      e.preventDefault();
    case 13: //enter
      setassigneesearchactiveuser();
      addassignee();
			break;
		case  8: //backspace
			if (that.value ==''){
				clearassigneesearchboxattributes();
				removeoldassignee();
				showaddassignee();
			}
			break;
  }
}
function toggleaddload(val) {
  var img = getElementsByClassName(document, 'add-load')[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}  
function showmorefields(val, down, up) {
  var morefields = document.getElementById('more-fields');
  var img = getElementsByClassName(document, 'more-field-img')[0];
  if (val == 0) {
    morefields.style.display = 'none';
    img.src=down;
  } else {
    morefields.style.display = 'inline';
    img.src=up;
  }
}
function mouseoverarrowimage(that,upimg,downimg) {
var morefields = document.getElementById('more-fields');
  if (morefields.style.display != 'none') {
        that.src=upimg;
  }else {
    that.src=downimg;
  }
}
function mouseoutarrowimage(that,upimg,downimg) {
  var morefields = document.getElementById('more-fields');
  if (morefields.style.display != 'none') {
      that.src=upimg;
  }else {
    that.src=downimg;
  }
}
function togglemorefields(down, up) {
  var morefields = document.getElementById('more-fields');
  var img = getElementsByClassName(document, 'more-field-img')[0];
  if (morefields.style.display != 'none') {
    morefields.style.display = 'none';
    img.src=down;
  } else {
    morefields.style.display = 'inline';
    img.src=up;
  }
	resetbottomcontainer();
}
function setprojectheader (projectname, projectvirtualname, imgpath) {
  var par = getElementsByClassName(document, 'project-header')[0];
  if(!par) return;
  var img = getElementsByClassName(par, 'project-img')[0];
  var span = getElementsByClassName(par, 'project-name')[0];
  if(projectvirtualname == ''){
    par.style.display = 'none';
  }else{
    par.style.display = 'block';
  }
  img.src = imgpath;
  span.innerHTML = escapehtml(projectvirtualname);
  PROJECT_NAME= projectname;
}
function ondblclickctrl(e) {
  var caret = getCaretPosition(e);
  var text = e.value;
  var begin = caret;
  while (begin > 0) {
    if (text.charAt(begin) == ' ' || text.charAt(begin) == '.') {
    begin++;
    break;
    } else {
      begin--;
      }
  }
  if (begin >= 0) {
    var end = caret;
    while (end < text.length) {
      if (text.charAt(end) == ' ' || text.charAt(end) == '.') {
        end--;
      break;
      }else{
      end++;
      }
    }
       
    if (end <= text.length)
        setSelection(begin, end, e);
  }
}
function getCaretPosition(textarea) {
  if (textarea.selectionStart) {
    return textarea.selectionStart;
  } else {
    // TODO: Handle IE ugliness on your own :)
    return 0;
  }
}
function setSelection(begin, end, textarea) {
  if (""selectionStart"" in textarea) {
    textarea.selectionStart = begin;
    textarea.selectionEnd = end + 1;
  } else if (document.selection) {
    // TODO: Handle IE ugliness on your own :)
    return;
  }
}
function focustocontrol(id) {
  var ele = document.getElementById(id);
  if (ele) {
    ele.focus();
  }
}
function onfocusctrl(that) {
	switch(that.id){
		case ""txtstartdatetime"":
			if(that.style.display == 'none'){
				document.getElementById('txtenddate').focus();
        document.getElementById('txtenddate').select();
			}else{
        that.select();
      }
			break;
    case ""txtstartdate"":
    case ""txtenddate"":
      that.select();
      break;
		case ""txtenddatetime"":
			if(that.style.display == 'none'){
				document.getElementById('asearch').focus();
			}else{
        that.select();
      }
			break;
		case ""txtreminderdate"":
      if (that.value == '') {
        var startdate = document.getElementById('txtstartdate');
        if (startdate.value != '') {
          var starttime = document.getElementById('txtstartdatetime');
          setremindervalue(startdate.value + ' ' + starttime.value);
        }
      }
      that.select();
			that = that.parentElement;
			break;
	}
  that.parentElement.className = that.parentElement.className + ' active';
}
function onblurctrl(that) {
	switch(that.id){
		/*case ""txtstartdate"":
			var starttime = document.getElementById('txtstartdatetime');
			if(IS_SHIFT_PRESSED==false && IS_TAB_PRESSED && starttime.value==''){
				document.getElementById('txtenddate').focus();
			}
			break;
		case ""txtenddate"":
			var endtime = document.getElementById('txtenddatetime');
			if(IS_SHIFT_PRESSED==false && IS_TAB_PRESSED && endtime.value==''){
				document.getElementById('asearch').focus();
			}
			break;*/
		case ""txtreminderdate"":
			that = that.parentElement;
			break;
	}
  that.parentElement.className = that.parentElement.className.replace('active', '');
}
function updatestatus(msg) {
  var status = document.getElementById('status');
  status.innerHTML = msg;
  if(msg !=''){
    document.getElementById('savetask').disabled = false;
    toggleaddload(0);
  }
}
function setstatushtml(html){
  var cbostatus = document.getElementById('cbostatus');
  cbostatus.innerHTML=html;
}
function setpriorityhtml(html){
  var cbopriority = document.getElementById('cbopriority');
  cbopriority.innerHTML=html;
}
function has_scrollbar(elem){
  var hasscroll=false;
  if (elem.clientHeight < elem.scrollHeight){
    hasscroll=true;
  }
  return hasscroll;
}
function increasetexarearow(keypressed){
  var textarea = document.getElementById('txtdescription');
  var hasbodyscroll=has_scrollbar(document.body);
  var hastextarea=has_scrollbar(textarea);
  var rowcount= textarea.rows;
  var aMsg =  textarea.value.split('\n');

  while(rowcount < 20){
    if (has_scrollbar(textarea)==false){
      //if(keypressed && aMsg.length == 2){
			if(keypressed== 13 && aMsg.length == textarea.rows ){
        textarea.rows = textarea.rows + 1;
      }
			if (has_scrollbar(document.body) && textarea.rows > 3){
				textarea.rows = textarea.rows - 1;
			}
      return;
    }else{
      textarea.rows = textarea.rows + 1;
      rowcount =textarea.rows;
    }
    if (has_scrollbar(document.body)) {
      textarea.rows = textarea.rows - 1;
      return;
    }
  }
}
function decreasetexarearow(){
  var textarea = document.getElementById('txtdescription');
  var hasbodyscroll=has_scrollbar(document.body);
  var hastextarea=has_scrollbar(textarea);
  var rowcount= textarea.rows;

  while(rowcount > 2){
    if (has_scrollbar(textarea)){
      //textarea.rows = textarea.rows + 1;
      if (has_scrollbar(document.body)) {
        textarea.rows = textarea.rows - 1;
        rowcount =textarea.rows;
        //textarea.rows = textarea.rows - 1;
        //return;
      }else{
        //textarea.rows = textarea.rows + 1;
        return;
      }
      //return;
    }else{
      textarea.rows = textarea.rows - 1;
			if (has_scrollbar(textarea)){
				textarea.rows = textarea.rows + 1;
				return;
			}
      rowcount =textarea.rows;
    }
  }
}
function toggletexarearow(){
	return;
  if (has_scrollbar(document.body)) {
    decreasetexarearow();
  }else{
    increasetexarearow();
  }
}
function ontextareakeyup(that, eve){
  var keypressed = eve.keyCode || eve.which;
  var ctrldown = eve.ctrlKey||eve.metaKey // Mac support
  switch (keypressed) {
		case 8: //back key
    case 46: //delete key
      decreasetexarearow();
      break;
    case 86: //v
      if(ctrldown==false) return;
      increasetexarearow();
      break;

  }
}
function ontextareakeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
    if  (keypressed==83 && eve.altKey) {
    savetask();
    return;
   }
  switch (true) {
    //case keypressed==8: //back key
    //  decreasetexarearow();
    //  break;
		case (keypressed >= 65 && keypressed <= 90): //A to Z or a to Z
		case (keypressed >= 96 && keypressed <= 105): //numbers
    case keypressed==13: //enter
      increasetexarearow(keypressed);
      break;
  }
}
/** Task Name Textarea **/
function increasetasknametexarearow(keypressed ){
  var textarea = document.getElementById('txttaskname');
  var rowcount= textarea.rows;
  var aMsg =  textarea.value.split('\n');

  while(rowcount < 3){
    if (has_scrollbar(textarea)==false){
      //if(keypressed && aMsg.length == 1){
			if(keypressed== 13 && aMsg.length == textarea.rows ){
        textarea.rows = textarea.rows + 1;
      }
      return;
    }else{
      textarea.rows = textarea.rows + 1;
      rowcount =textarea.rows;
    }
  }
  toggletexarearow();
}
function decreasetasknametexarearow(){
  var textarea = document.getElementById('txttaskname');
  var rowcount= textarea.rows;
  while(rowcount > 1){
    if (has_scrollbar(textarea)){
      return;
    }else{
      textarea.rows = textarea.rows - 1;
			if (has_scrollbar(textarea) && textarea.rows < 3){
				textarea.rows = textarea.rows + 1;
				return;
			}
      rowcount =textarea.rows;
    }
  }
  toggletexarearow();
}
function ontasknametextareakeyup(that, eve){
  var keypressed = eve.keyCode || eve.which;
  var ctrldown = eve.ctrlKey||eve.metaKey // Mac support
  switch (keypressed) {
		case 8: //back key
    case 46: //delete key
      decreasetasknametexarearow();
      break;
    case 86: //v
      if(ctrldown==false) return;
      increasetasknametexarearow();
      break;
  }
}
function ontasknametextareadblclick(that, eve){
	//that.select();
	that.selectionStart = 0;
	that.selectionEnd = that.value.length;
}
function clearselection(id){
	return;
	var ele  = document.getElementById(id);
	ele.selectionStart = ele.selectionEnd = ele.value.length;
}
function ontasknametextareakeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
   if  (keypressed==83 && eve.altKey) {
    savetask();
    return;
   }
  switch (true) {
    //case keypressed==8: //back key
    //  decreasetasknametexarearow();
    //  break;
		case (keypressed >= 65 && keypressed <= 90): //A to Z or a to Z
		case (keypressed >= 96 && keypressed <= 105): //numbers
    case keypressed==13: //enter
      increasetasknametexarearow(keypressed);
      break;
  }
}
function timeoutcalltasknametexarearow(){
	setTimeout(toggletasknametexarearow, 100);
}
function toggletasknametexarearow(){
	setdescriptionmaxheight();
	return;
  var textarea = document.getElementById('txttaskname');
  if (has_scrollbar(textarea)) {
    increasetasknametexarearow();
  }else{
    decreasetasknametexarearow();
  }
}
function savereminder(that){
	displayreminder(that.value);
	//var taskname = document.getElementById(""txttaskname"").value;
	//window.external.SaveReminder(that.value, taskname);
}
function setremindervalue(val){
	document.getElementById('txtreminderdate').value= val;
  if(REMINDERDATEPICKER) REMINDERDATEPICKER.setValue(val);
}
function changereminderimg(val){
	if(val ==''){
		togglereminder(0);
	}else{
		togglereminder(1);
	}
}
function displayreminder(val){
	setremindervalue(val);
	changereminderimg(val);
}
function toggleremindercontainer(id){
	var reminder=document.getElementById('reminder-box');
	if(!reminder) return;
	if(parseInt(id) > 0){
		reminder.style.display='block';
	}else{
		reminder.style.display='none';
	}
}
function togglereminder(val){
	//var displayreminder=document.getElementById('display-reminder');
	var imgreminder = document.getElementById('imgreminder');
	if(val==1){
		//displayreminder.style.display='inline';
		imgreminder.src = imgreminder.src.replace('reminder_unsel.png','reminder_sel.png');
	}else{
		//displayreminder.style.display='none';
		imgreminder.src = imgreminder.src.replace('reminder_sel.png','reminder_unsel.png');
	}
}
function removereminder(){
	togglereminder(0);
	document.getElementById('txtreminderdate').value='';
	setremindervalue('');
	window.external.DeleteReminder();
}
function resetbottomcontainer(){
	var bottomcontainer = document.getElementById('bottom-container');
	bottomcontainer.className =bottomcontainer.className.replace('fixed','');
	if (has_scrollbar(document.body)) {
		bottomcontainer.className +=' fixed';
	}
}

function oncotenteditabledivkeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (true) {
    case ((eve.ctrlKey || eve.metaKey) && eve.keyCode == 65):
      eve.preventDefault();
      document.execCommand('selectall');
      break;
    case ((eve.ctrlKey || eve.metaKey) && eve.keyCode == 67):
      eve.preventDefault();
      document.execCommand('copy');
      break;
    case keypressed == 9:
      eve.preventDefault();
      var ele;
      var el;
      switch (that.id) {
        case ""txtdescription"":
          if (eve.shiftKey) {
            ele = document.getElementById('cbopriority');
          }else{
            var morefields = document.getElementById('more-fields');
            if (morefields.style.display != 'none') {
              ele = document.getElementById('txtreminderdate');
              el = document.getElementById('reminder-box');
              if (el.style.display == 'none') {
                ele = document.getElementById('savetask');
              }
            }
          }
          break;
        case ""txttaskname"":
          if (eve.shiftKey) {
            ele = document.getElementById('canceltask');
          } else {
            ele = document.getElementById('txtstartdate');
          }
          break;
      }
      if (ele) ele.focus();
      break;
  }
}

function txtstartdatetimekeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
  /*if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 35) {
    eve.preventDefault();
    shiftend(that);
    return;
  }
  if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 36) {
    eve.preventDefault();
    shifthome(that);
    return;
  }*/
  switch(keypressed){
    case 9: //tab key
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('txtstartdate');
      }else{
        ele = document.getElementById('txtenddate');
      }
      if (ele) {
        ele.focus();
      }
      break;
    /*case 46: //delete
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      deleteAtCursor(that,sp1);
      doSetCaretPosition(that,sp1);
      break;
    case 8: //backspace
      eve.preventDefault();
      backspaceAtCursor(that);
      break;
    case 37: //left arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1-1);
      break;
    case 39: //right arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1+1);
      break;*/
    case 13: //enter key
      var activecontainer = getactivecontainer();
      if(activecontainer){
        eve.preventDefault();
        var target = eve.target;
        var xx = getElementsByClassName(activecontainer, 'rd-time-current')[0];
        if (xx ) {
          //xx.click();
          return;
        }
        var xx2 = getElementsByClassName(activecontainer, 'rd-time-option')[0];
        if (xx2) {
          xx2.click();
        }
      }
      break;
    /*case 40 : // down arrow
      eve.preventDefault();
      var activecontainer = getactivecontainer();
      if (activecontainer == null) {
        that.click();
      }else{
        focuspicker('txtstartdatetime');
      }
      break;
    case 27 : // Escape
      eve.preventDefault();
      focustimepicker('txtstartdatetime');
      break;
    default:
      if (eve.shiftKey || eve.metaKey) {
       return;
      }
      var x = eve.char;
      eve.preventDefault();
      insertAtCursor(that, x);*/
  }
}
function deleteAtCursor(field,index)
  {
  var sstart=field.selectionStart;
  var send=field.selectionEnd;
  if (sstart == send)   {
  field.value = field.value.slice(0,index) + field.value.slice(index +1);
} else {
field.value = field.value.slice(0,sstart) + field.value.slice(send);
}
  }
function insertAtCursor(myField, myValue) {
    //IE support
    if (document.selection) {
        myField.focus();
        sel = document.selection.createRange();
        sel.text = myValue;
    }
    //MOZILLA and others
    else if (myField.selectionStart || myField.selectionStart == '0') {
        var startPos = myField.selectionStart;
        var endPos = myField.selectionEnd;
        myField.value = myField.value.substring(0, startPos)
            + myValue
            + myField.value.substring(endPos, myField.value.length);
            myField.selectionEnd = startPos + myValue.length;
    } else {
        myField.value += myValue;
    }
}
 function doGetCaretPosition (oField) {

     // Initialize
     var iCaretPos = 0;

     // IE Support
     if (document.selection) { 

       // Set focus on the element
       oField.focus ();
  
       // To get cursor position, get empty selection range
       var oSel = document.selection.createRange ();
  
       // Move selection start to 0 position
       oSel.moveStart ('character', -oField.value.length);
  
       // The caret position is selection length
       iCaretPos = oSel.text.length;
     }

     // Firefox support
     else if (oField.selectionStart || oField.selectionStart == '0')
       iCaretPos = oField.selectionStart;

     // Return results
     return (iCaretPos);
   }


   /*
   **  Sets the caret (cursor) position of the specified text field.
   **  Valid positions are 0-oField.length.
   */
   function doSetCaretPosition (oField, iCaretPos) {

     // IE Support
     if (document.selection) { 

       // Set focus on the element
       oField.focus ();
  
       // Create empty selection range
       var oSel = document.selection.createRange ();
  
       // Move selection start and end to 0 position
       oSel.moveStart ('character', -oField.value.length);
  
       // Move selection start and end to desired position
       oSel.moveStart ('character', iCaretPos);
       oSel.moveEnd ('character', 0);
       oSel.select ();
     }

     // Firefox support
     else if (oField.selectionStart || oField.selectionStart == '0') {
       oField.selectionStart = iCaretPos;
       oField.selectionEnd = iCaretPos;
       oField.focus ();
     }
   }
function shiftend(el)
  {
      var range = el.createTextRange();
    var sp1 = doGetCaretPosition(el);
    var sel = window.getSelection();
     range.collapse(true);
    range.moveEnd('character', el.value.length);
    range.moveStart('character', sp1);
    range.select();
    }
function shifthome(el){
      var range = el.createTextRange();
    var sp1 = doGetCaretPosition(el);
    var sel = window.getSelection();
    range.collapse(true);
    range.moveEnd('character', sp1);
    range.moveStart('character', 0);
    range.select();

    }
function backspaceAtCursor(field)
  {
     if(field.selectionStart)
    {
      var startPos = field.selectionStart;
      var endPos = field.selectionEnd;

      if(field.selectionStart == field.selectionEnd)
      {
        field.value = field.value.substring(0, startPos - 1) + field.value.substring(endPos, field.value.length);

        field.focus(); 
        field.setSelectionRange(startPos - 1, startPos - 1); 
      }
      else
      {
        field.value = field.value.substring(0, startPos) + field.value.substring(endPos, field.value.length);

        field.focus(); 
        field.setSelectionRange(startPos, startPos); 
      }
    }
  }
function txtenddatetimekeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
  /*if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 35) {
    eve.preventDefault();
    shiftend(that);
    return;
  }
  if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 36) {
    eve.preventDefault();
    shifthome(that);
    return;
  }*/
  switch(keypressed ){
    case 9: //tab key
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('txtenddate');
      } else {
        ele = document.getElementById('asearch');
      }
      if (ele) {
        ele.focus();
      }
      break;
    /*case 46: //delete
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      deleteAtCursor(that,sp1);
      doSetCaretPosition(that,sp1);
      break;
    case 37: //left arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1-1);
      break;
    case 39: //right arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1+1);
      break;
    case 8: //backspace
      backspaceAtCursor(that);
      break;*/
    case 13: //enter key
      var activecontainer = getactivecontainer();
      if(activecontainer){
        eve.preventDefault();
        var target = eve.target;
        var xx = getElementsByClassName(activecontainer, 'rd-time-current')[0];
        if (xx ) {
          //xx.click();
          return;
        }
        var xx2 = getElementsByClassName(activecontainer, 'rd-time-option')[0];
        if (xx2) {
          xx2.click();
        }
      }
      break;
    /*case 40 : // down arrow
      eve.preventDefault();
      var activecontainer = getactivecontainer();
      if (activecontainer == null) {
        that.click();
      }else{
        focuspicker('txtenddatetime');
      }
      break;
    case 27 : // Escape
      eve.preventDefault();
      focustimepicker('txtenddatetime');
      break;
    default:
      var x = eve.char;
      eve.preventDefault();
      insertAtCursor(that,x);*/
  }
}
   function upsearchreminder() {
        var par = document.getElementById('au_remindertime');
        var users = getElementsByClassName(par, 'popover-item');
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
        if (activeindx < 0) activeindx = users.length - 1;
        users[activeindx].className = user.className + ' active';
       // scrollelementintoview(users[activeindx], true);
    }
function downsearchreminder() {
        var par = document.getElementById('au_remindertime');
         var users = getElementsByClassName(par, 'popover-item');
        var activeindx = 0;
        var user;

        if (users.length < 1) return;
        for (var i = 0; i < users.length; i++) {
            user = users[i];
            if (user.className.indexOf('active') > -1) {
                activeindx = i + 1;
                user.className = user.className.replace(""active"", """");
                break;
            }
        }
        if (activeindx >= users.length) activeindx = 0;
        users[activeindx].className = user.className + ' active';
         par.focus();
          //  scrollelementintoview(users[activeindx], false);
    }
      function txtreminderlistkeydown(that, eve) {
        var keypressed = eve.keyCode || eve.which;
        switch (keypressed) {
            case 38:
                eve.preventDefault();
                upsearchreminder();
                break;
            case 40:
                eve.preventDefault();
                downsearchreminder();
                break;
            case 13:
                eve.preventDefault();
                  var remind = document.getElementById('au_remindertime').querySelectorAll('.popover-item.active');
                  window.external.SetReminderTime(remind[0].id);
                   var pop = document.getElementById('au_remindertime');
                    pop.style.display = 'none';
                    var txt = document.getElementById('txtreminderdate');
                    txt.focus();
                   break;
         
        }
    }
function txtreminderkeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
  /*if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 35) {
    eve.preventDefault();  
    shiftend(that);
    return;
  }
  if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 36) {
    eve.preventDefault();
    shifthome(that);
    return;
  }*/
  switch (keypressed) {
    case 9: //tab key
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('txtdescription');
      } else{
        ele = document.getElementById('savetask');
      }
      if (ele) {
        ele.focus();
      }
      break;
    /*case 46: //delete
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      deleteAtCursor(that,sp1);
      doSetCaretPosition(that,sp1);
      break;
    case 37: //left arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1-1);
      break;
    case 39: //right arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1+1);
      break;
    case 8: //backspace
      eve.preventDefault();
      backspaceAtCursor(that);
      break;
    case 82 && 17:
      eve.preventDefault();
      togglecontextmenu('remindertime', -100);
      downsearchreminder();
      break;
    case 69 && 17:
      eve.preventDefault();
      var ele;
      ele = document.getElementById('more-field');
      if (ele) ele.click();
      break;
    case 40:
      eve.preventDefault();
      focuspicker('txtreminderdate');
      break;
    default:
      var x = eve.char;
      eve.preventDefault();
      insertAtCursor(that, x);*/
  }
}

function txtstartdatekeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
  /*if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 35) {
    eve.preventDefault();
    shiftend(that);
    return;
  }
  if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 36) {
    eve.preventDefault();
    shifthome(that);
    return;
  }*/
  switch (keypressed) {
    case 9: //tab key
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('txttaskname');
      } else {
        ele = document.getElementById('txtstartdatetime');
      }
      if (ele) {
        ele.focus();
      }
      break;
    /*case 46: //delete
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      deleteAtCursor(that,sp1);
      doSetCaretPosition(that,sp1);
      break;
    case 37: //left arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1-1);
      break;
    case 39: //right arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1+1);
      break;
    case 8: //backspace
      eve.preventDefault();
      backspaceAtCursor(that);
      break;*/
    case 13: //enter key
      var activecontainer = getactivecontainer();
      eve.preventDefault();
      var target = eve.target;
      var xx = getElementsByClassName(activecontainer, 'rd-day-selected')[0];
      if (xx == null) {
        return;
      }
      xx.click();
      break;
    /*case 40: //down arrow
    case 39: //right arrow
    case 27: //esc
      eve.preventDefault();
      focuspicker('txtstartdate');
      break;
    default:
      var x = eve.char;
      eve.preventDefault();
      insertAtCursor(that, x);*/
  }
}
function txtenddatekeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
  /*if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 35) {
    eve.preventDefault();
    shiftend(that);
    return;
  }
  if ((eve.shiftKey || eve.metaKey) && eve.keyCode == 36) {
    eve.preventDefault();
    shifthome(that);
    return;
  }*/
  switch (keypressed) {
    case 9: //tab key
      eve.preventDefault();
      var ele;
      if (eve.shiftKey) {
        ele = document.getElementById('txtstartdatetime');
      }else{
        ele = document.getElementById('txtenddatetime');
      }
      if (ele) {
        ele.focus();
      }
      break;
    /*case 46: //delete
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      deleteAtCursor(that,sp1);
      doSetCaretPosition(that,sp1);
      break;
    case 37: //left arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1-1);
      break;
    case 39: //right arrow
      eve.preventDefault();
      var sp1 = doGetCaretPosition(that);
      doSetCaretPosition(that,sp1+1);
      break;
    case 8: //backspace
      eve.preventDefault();
      backspaceAtCursor(that);
      break;*/
    case 13: //enter key
      var activecontainer = getactivecontainer();
      eve.preventDefault();
      var target = eve.target;
      var xx = getElementsByClassName(activecontainer, 'rd-day-selected')[0];
      if (xx == null) {
        return;
      }
      xx.click();
      break;
    /*case 40: //down arrow
    case 39: //right arrow
    case 27: //esc
      eve.preventDefault();
      focuspicker('txtenddate');
      break;
    default:
      var x = eve.char;
      eve.preventDefault();
      insertAtCursor(that, x);*/
  }
}
  function statusselectkeydown(that, eve) {
        var keypressed = eve.keyCode || eve.which;
        var status = document.getElementById('cbostatus');
        switch (keypressed) {
          case 9: //tab key
                eve.preventDefault();
                var ele;
                if (eve.shiftKey) {
                  ele = document.getElementById('asearch');
                }else{
                  ele = document.getElementById('fsearch');
                }
                if (ele) {
                  ele.focus();
                }
                break;
            case 38: //up arrow
                eve.preventDefault();
                if (status.selectedIndex - 1 >= 0) {
                    status.selectedIndex = status.selectedIndex - 1;
                }
                break;
            case 40: //down arrow
                eve.preventDefault();
                if (status.selectedIndex + 1 < status.options.length){
                    status.selectedIndex = status.selectedIndex + 1;
                }
               
                break;
        }
    }
	  function focuspicker(st) {
    return;
        var activecontainer = getactivecontainer();
        if (activecontainer) {
            activecontainer.setAttribute('ip', st);
            activecontainer.focus();
      }
    }
    function getactivecontainer() {
        var containers = document.getElementsByClassName('rd-container');
        var i;
        for (i = 0; i < containers.length; i++) {
            if (containers[i].style.display != 'none') {
                return containers[i];
            }
        }
    }
    function focustimepicker(st) {
    return;
        var activecontainer = getactivecontainer();
              if (activecontainer) {
                  activecontainer.setAttribute('ip', st);
        }
    
    }
function setdescriptionmaxheight(){
	var textarea = document.getElementById('txtdescription');
	var bottomcontainer  = document.getElementById('bottom-container');
	var totheight=bottomcontainer .clientHeight;
	var dv;

	for (var i=1;i<=8;i++){
		dv = document.getElementById('row' + i);
		if(dv)totheight += dv.clientHeight;
	}
	var bodyheight = (document.documentElement && document.documentElement.clientHeight) || document.body.clientHeight;
	textarea.style.maxHeight=	bodyheight - totheight - 40;
}
function validatedate(that) {
  var txtsdate = document.getElementById('txtstartdate');
  var txtedate = document.getElementById('txtenddate');
  var sdate = txtsdate.value;
  var edate = txtedate.value;

  if (that.id == txtsdate.id) { //start date changed
    if (sdate != '' && edate != '') {
      if (sdate != edate || sdate != that.tag) {
        //txtedate.value = sdate;
        txtedate.value = window.external.GetBigDate(sdate, edate, that.tag);
        if(ENDDATEPICKER) ENDDATEPICKER.setValue(txtedate.value );
      }
    }
  } else { //end date changed
    if (sdate != '' && edate != '') {
      if (sdate != edate) {
        //txtsdate.value = edate;
        txtsdate.value = window.external.GetSmallDate(sdate, edate);
        if(STARTDATEPICKER) STARTDATEPICKER.setValue(txtsdate.value);
      }
    }
  }
  that.tag = that.value;
}
function	ondatechange(that){
  validatedate(that);
	return;
	var timeid, imgid;
	if (that.id == 'txtstartdate'){
		timeid = 'txtstartdatetime';
		imgid = 'imgstarttime';
	}else{
		timeid = 'txtenddatetime';
		imgid = 'imgendtime';
	}
	var timectrl = document.getElementById(timeid);
	var img = document.getElementById(imgid );
	if (that.value == ''){
		timectrl.style.display = 'none';
		img.style.display = 'none';
	}else{
		timectrl.style.display = '';
		img.style.display = '';
	}
}
function ontimechange(that){
  if(that.value == '') return;
	var timeid;
  var cboactions = document.getElementById(""cboactions"");
  var txtsdate = document.getElementById('txtstartdate');
  var txtstime = document.getElementById('txtstartdatetime');
  var txtedate = document.getElementById('txtenddate');
  var txtetime = document.getElementById('txtenddatetime');
  var sdate = txtsdate.value;
  var edate = txtedate.value;

	if (that.id == 'txtstartdatetime'){
		timeid = 'txtstartdate';
    if (edate != '') {
      //if (sdate == edate) {
        var fulldate = window.external.ValidateEndTime(sdate, edate, that.value, txtetime.value, that.tag);
        var afulldate = fulldate.split('||');
        txtetime.value = afulldate[1];
        ENDTIMEPICKER.setValue(txtetime.value);
        if(afulldate[0] != ''){
          txtedate.value = afulldate[0];
          ENDDATEPICKER.setValue(txtedate.value);
        }
      //}
    }
	}else{
		timeid = 'txtenddate';
    if (sdate != '') {
      if (sdate == edate) {
        var fulldate = window.external.ValidateStartTime(edate, txtstime.value, that.value);
        var afulldate = fulldate.split('||');
        txtstime.value = afulldate[1];
        STARTIMETPICKER.setValue(txtstime.value);
        if(afulldate[0] != ''){
          txtsdate.value = afulldate[0];
          STARTDATEPICKER.setValue(txtsdate.value);
        }
      }
    }
	}
	var datectrl = document.getElementById(timeid);
	if (datectrl.value == ''){
		datectrl.value = window.external.GetCurrentDate();
    if (timeid == 'txtenddate'){
      ENDDATEPICKER.setValue(datectrl.value);
    }else{
      STARTDATEPICKER.setValue(datectrl.value);
    }
	}
  that.tag = that.value;
}
function scrolltotop(classname) {
  var ele = getElementsByClassName(document, classname)[0];
  if (ele) {
    ele.scrollTop = 0;
  }
}

/** Task Name Textarea **/
function windowonresize(){
  //toggletexarearow();
	resetbottomcontainer();
	setdescriptionmaxheight();
}
var IS_SHIFT_PRESSED=false;
var IS_TAB_PRESSED =false;
function	onbodykeydown(eve){
	IS_SHIFT_PRESSED = eve.shiftKey;
	var keypressed = eve.keyCode || eve.which;
      if ((eve.ctrlKey || eve.metaKey) && eve.keyCode == 83) {
            addtask(this);
            return;
        }
	switch(keypressed ){
		case 9:
			IS_TAB_PRESSED =true;
			break;
		default:
			IS_TAB_PRESSED=false;
	}
}
function	onbodykeyup(eve){
	IS_TAB_PRESSED=false;
}

window.onclick = function (e) {
	e = window.event || e;

	var target = e.target || e.srcElement;
	if (target) {
		var par = target.parentNode;
		var parentclass = '';
		if (par) {
			parentclass = target.parentNode.className;
		}
		var classname = target.className;
		if (classname || parentclass) {
			if (classname.indexOf('reminder-arrow') > -1 ) {
				return;
			}
		}
	}
	hidepopovermenu();
};

"))
        ' Value joins the text of the text node and CDATA children in the order they were added,
        ' giving raw script with no XML wrapper. In that script, addtask disables savetask, shows
        ' add-load and sends fifteen values to AddTask in a fixed order; only updatestatus with a
        ' non-empty message re-enables the button. validatedate and ontimechange keep each
        ' control's previous value in that.tag. A host reply such as ||10:30 updates only the
        ' time, because an empty date part is skipped. setdescriptionmaxheight subtracts
        ' bottom-container, row1 to row8 and 40 from the body height: 600 − 80 − 300 − 40 = 180.
        Return js.Value
    End Function

End Class
