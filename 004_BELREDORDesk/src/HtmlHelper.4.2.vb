' Builds the JavaScript that drives a ticket desk page: followers, the search menu, canned
' responses, attachments, resizable split panels and tags. Each Private Shared function wraps one
' block of script in an XML literal and returns its text, and some first embed image resources so
' the script can use them as image sources. The scripts read and rewrite page elements by id and
' class, then report user changes to the host through window.external calls such as
' ChangeFollowers, SearchTicket and AddTag. Shared script state lives in globals:
' OperatorCollection, the pool of suggestible followers, and splitter, the element being dragged.
Partial Public Class HtmlHelper

    Private Shared Function GetFollowersJS() As String
        ' The normal and blue trash images give the hover effect on each follower's delete icon;
        ' mouseovertrashimage and mouseouttrashimage swap between the two.
        Dim trashsrc As String = EmbedImageToSourcePath(My.Resources.trash, "trash.png", True)
        Dim trashsrc_Bl As String = EmbedImageToSourcePath(My.Resources.trash_blue, "trash_bl.png", True)
        ' Only the two trashSrc declarations sit outside the CDATA, so the image paths can be
        ' spliced in with embedded expressions. The rest of the script is CDATA so that its <, >
        ' and & characters need no XML escaping. OperatorCollection, keyed by email, holds the
        ' operators still offered as suggestions. addfollowertolist calls removeOperator so an
        ' added follower is no longer suggested, and removefollowerfromlist and removeallfollowers
        ' call addOperator to offer it again.
        Dim js As XElement = <js>
             var trashSrc = '<%= trashsrc %>';
            var trashSrcBlue = '<%= trashsrc_Bl %>';
             <![CDATA[
var OperatorCollection= new Array();
function addOperator(name, email) {
    var U = OperatorCollection[email];
    if (!U) {
      U = new DeskOperator();
    }
    U.Name = name;
    U.Email = email;
    OperatorCollection[email.toLower()] = U;
  }
function removeOperator(key) {
    delete OperatorCollection[key.toLower()];
  }
function checkOperatorExists(key) {
    key = key.toLower();
    if (key in OperatorCollection) {
      return true;
    } else {
      return false;
    }
  }
function getOperator(key) {
    return OperatorCollection[key.toLower()];
  }
function getOperators() {
    return OperatorCollection;
  }
function DeskOperator() {
  this.Name='';
  this.Email ='';
}
function selectfollower(that, e) {
  if (e.keyCode == 13) {
  addfollower();
  }
}
function mouseovertrashimage(that){
 that.src = trashSrcBlue;
}
function mouseouttrashimage(that){
 that.src = trashSrc;
}
function addfollower() {
  var search = document.getElementById('fsearch');
  var suggestion = document.getElementById('fsuggestion');
  var selectedvalue = suggestion.value;
  if (selectedvalue == '') {
    selectedvalue = search.value;
  }
  var O = getOperator(selectedvalue);
  if (!O) {
    if (!validateEmail(selectedvalue)) {
      return;
    }
    addfollowertolist(selectedvalue, selectedvalue);
  } else {
    addfollowertolist(O.Name, O.Email);
  }
  suggestion.value = '';
  search.value = '';
  savefollowers();
}
function searchfollowers(that, e) {
  var suggestion = document.getElementById('fsuggestion');
  var operators = getOperators();
  if (that.value != ''){
    for (var key in OperatorCollection) {
      var O = OperatorCollection[key.toLower()];
      if (O.Email.toLowerCase().indexOf(that.value.toLowerCase()) == 0) {
        suggestion.value = that.value +  O.Email.substring(that.value.length);
        return;
      }
    }
  }
  suggestion.value = '';
}
function removefollowerfromlist(that) {
  var par = that.parentElement;
  var email = par.getAttribute('email');
  var name = par.getElementsByTagName('span')[0].innerText;
  addOperator(name, email);
  par.remove();
  updatefollowerscount();
  savefollowers();
}
function addfollowertolist(name, email) {
  var par = document.getElementById('au_followers');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var li = document.createElement("li");
  li.setAttribute("class", "popover-item");
  li.setAttribute("email", email);
  li.setAttribute("onmouseover", "javascript: togglefollowerstrash(this, true);");
  li.setAttribute("onmouseout", "javascript: togglefollowerstrash(this, false);");
  li.innerHTML = '<span id="followername"></span><img class="followers-delete" src="' +  trashSrc + '" title="Delete" onmouseover="javascript:mouseovertrashimage(this);"  onmouseout="javascript:mouseouttrashimage(this);"  onclick="javascript:removefollowerfromlist(this);"/>';
  li.getElementsByTagName('span')[0].appendChild(document.createTextNode(name));
  //ul.appendChild(li);
  var lis = ul.getElementsByTagName('li');
  ul.insertBefore(li, lis[lis.length - 1]);
  var dv = getElementsByClassName(par, 'popover-content')[0];
  dv.scrollTop = dv.scrollHeight - dv.clientHeight;
  removeOperator(email);
  updatefollowerscount();
}
function updatefollowerscount() {
  var par = getElementsByClassName(document, 'ticket-header-fixed')[0];
  if (!par) return;
  var followerscount = getElementsByClassName(par, 'followers-count')[0];
  if (!followerscount) return;
  par = document.getElementById('au_followers');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var len = ul.getElementsByTagName('li').length - 1;
  var msg = '';
  followerscount.className = 'followers-count';
  if (len == 0) {
    msg = '+ ' + window.external.changelanguage('Follower');
    followerscount.className = 'followers-count no-followers';
  } else if (len == 1) {
    msg = '1 ' + window.external.changelanguage('Follower');
  } else {
    msg = len + ' ' + window.external.changelanguage('Followers');
  }
  followerscount.innerHTML = msg;
}
function removeallfollowers() {
  var par = document.getElementById('au_followers');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var li;
  var len = lis.length;
  for (var i = len -2; i >=0; i--) {
    li = lis[i];
    var email = li.getAttribute('email');
    var name = li.getElementsByTagName('span')[0].innerText;
    addOperator(name, email);
    li.remove();
  }
  updatefollowerscount();
}
function togglefollowerstrash(that, val) {
  var img = that.getElementsByTagName('img')[0];
  if (val) {
    img.style.display = 'block';
  } else {
    img.style.display = 'none';
  }
}
function collectfollowers() {
  var par = document.getElementById('au_followers');
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var li;
  var followers ='';
  for (var i = 0; i < lis.length -1; i++) {
    li = lis[i];
    var email = li.getAttribute('email');
    var name = li.getElementsByTagName('span')[0].innerText;
    followers += name + '||' + email + ';'
  }
  return followers;
}
function savefollowers(){
  window.external.ChangeFollowers(collectfollowers());
}
function validateEmail(email) {
  var re = /^(([^<>()\[\]\\.,;:\s@"]+(\.[^<>()\[\]\\.,;:\s@"]+)*)|(".+"))@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\])|(([a-zA-Z\-0-9]+\.)+[a-zA-Z]{2,}))$/;
  return re.test(String(email).toLowerCase());
}
]]></js>
        ' Value returns only the element's text, so the surrounding js tags never reach the page
        ' and the text of every section is joined in order.
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the keyboard-driven search menu script. The "2" variants move the ' active' class by
    ''' walking DOM siblings. When they land on an item whose display is 'none', they skip it, but
    ''' only that one item; a next step that is null wraps to the first item, or to the last when
    ''' moving up. selectdownmenu and selectupmenu work by index within search-menu and wrap around.
    ''' With three items and index 2 active, moving down gives 3, which is at least the length, so
    ''' it becomes 0. When no item is active, down picks index 0 and up picks the last index.
    ''' </summary>
    Private Shared Function GetSearchJS() As String
        ' settypingmessage treats any text for which isNaN is false as a ticket number. It shows
        ' and activates the sticket option and hides sfrom; for other text it does the reverse. It
        ' then writes the text into every search-val span. A span whose parent is sattachment
        ' shows 'Yes' instead whenever the text lacks 'Attachment'. selectmenu runs its loop until
        ' it finds the active item; if none is active, the loop ends on the last item, and that
        ' item is what gets searched. searchticket sends the item's sval attribute as the search
        ' type and its first span's text as the value to SearchTicket.
        Dim js As XElement = <js><![CDATA[
function setbodyclassname(classname) {
  document.body.className = classname;
}
function selectdownmenu2() {
  var ele = getElementsByClassName(document, 'search-item active')[0];
  if (ele) {
    ele.className = ele.className.replace(' active', '');
  } else {
    ele = getElementsByClassName(document, 'search-item')[0];
    ele.className = ele.className.replace(' active', '');
  }
  var el = ele.nextSibling;
  if (el !== null) {
    if (el.style.display == 'none') {
      el = el.nextSibling;
      if (el == null) {
        el = getElementsByClassName(document, 'search-item')[0];
      }
    }
  } else {
    var el = getElementsByClassName(document, 'search-item')[0];
    if (el.style.display == 'none') {
      el = el.nextSibling;
    }
  }
  el.className += ' active';
}
function selectupmenu2() {
  var ele = getElementsByClassName(document, 'search-item active')[0];
  if (ele) {
    ele.className = ele.className.replace(' active', '');
  } else {
    ele = getElementsByClassName(document, 'search-item')[0];
    ele.className = ele.className.replace(' active', '');
  }
  var el = ele.previousSibling;
  if (el !== null) {
    if (el.style.display == 'none') {
      el = el.previousSibling;
      if (el == null) {
        var all = getElementsByClassName(document, 'search-item');
        el = all[all.length - 1];
      }
    }
  } else {
    var all = getElementsByClassName(document, 'search-item');
    var el = all[all.length - 1];
    if (el.style.display == 'none') {
      el = el.previousSibling;
    }
  }
  el.className += ' active';
}
function selectdownmenu() {
  var par = document.getElementById('search-menu');
  var searchitems = getElementsByClassName(par, 'search-item');
  var sitem;
  var nextactiveindex = 0;
  for (var i = 0; i < searchitems.length; i++) {
    sitem = searchitems[i];
     if (sitem.className.indexOf('active') > -1) {
      sitem.className = sitem.className.replace(/active/g, '')
      nextactiveindex = i + 1;
      break;
    }
  }
  if (nextactiveindex >= searchitems.length) {
    nextactiveindex = 0;
  }
  searchitems[nextactiveindex].className = sitem.className + ' active';
}
function selectupmenu() {
  var par = document.getElementById('search-menu');
  var searchitems = getElementsByClassName(par, 'search-item');
  var sitem;
  var nextactiveindex = searchitems.length - 1;
  for (var i = 0; i < searchitems.length; i++) {
    sitem = searchitems[i];
    console.log(sitem.className);
    if (sitem.className.indexOf('active') > -1) {
      sitem.className = sitem.className.replace(/active/g, '')
      nextactiveindex = i - 1;
      break;
    }
  }
  if (nextactiveindex < 0) {
    nextactiveindex = searchitems.length - 1;
  }
  searchitems[nextactiveindex].className = sitem.className + ' active';
}
function unselectmenu2() {
  var ele = getElementsByClassName(document, 'search-item active')[0];
  if (ele) {
    ele.className = 'search-item';
    var all = getElementsByClassName(document, 'search-item');
    var el = all[0];
    if (el.style.display !== 'none') {
      el.className += ' active';
    }
  }
}
function unselectmenu() {
  var par = document.getElementById('search-menu');
  var searchitems = getElementsByClassName(par, 'search-item');
  var sitem;
  for (var i = 0; i < searchitems.length; i++) {
    sitem = searchitems[i];
    sitem.className = sitem.className.replace(/active/g, '')
  }
}
function settypingmessage(smsg) {
  var sticket = document.getElementById('sticket');
  var sfrom = document.getElementById('sfrom');

  if (!isNaN(smsg)) {
    sfrom.className = sfrom.className.replace(' active', '');
    sticket.className = sticket.className.replace(' active', '');
    sticket.className += ' active';
    sticket.style.display = 'block';
    sfrom.style.display = 'none';
  } else {
    sfrom.style.display = 'block';
    sticket.style.display = 'none';
  }
  var sm = getElementsByClassName(document, 'search-val');
  var st;
  for (var i = 0; i < sm.length; i++) {
    st = sm[i];
    if(sm[i].parentNode.id=='sattachment'){
      if(smsg.indexOf('Attachment')==-1){
        st.innerText = 'Yes';
        continue;
      }
    }
    st.innerText = smsg;
  }
}
function selectmenu() {
  //var ele = getElementsByClassName(document, 'search-item active')[0];
  var par = document.getElementById('search-menu');
  var searchitems = getElementsByClassName(par, 'search-item');
  var sitem;
  for (var i = 0; i < searchitems.length; i++) {
    sitem = searchitems[i];
    if (sitem.className.indexOf('active') > -1) {
      break;
    }
  }
  searchticket(sitem)
}
function searchticket(el) {
  var type = el.getAttribute('sval');
  var child = el.getElementsByTagName('span')[0];
  var searchval = child.innerText;
  window.external.SearchTicket(type, searchval);
}
function getsearchmenuheight() {
  var par = document.getElementById('search-menu');
  return par.offsetHeight;
}
function setsearchmenu(html) {
  var par = document.getElementById('search-menu');
  par.innerHTML = html;
}

             ]]></js>
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the canned response panel script. The host fills the list with addcannedresponses
    ''' and shows one entry with addcannedtitledetail.
    ''' </summary>
    Private Shared Function GetCannedJS() As String
        ' addcannedtitledetail stores the response key in the title's key attribute and marks the
        ' li whose id equals that key as the only 'active' one; insertreply later reads that
        ' attribute back for InsertReply, so a reply can only be inserted after a detail has been
        ' shown. searchcr waits 100 ms and reads that.value inside the timer, so the search uses
        ' the box's value at that moment. selectnextcannedresponse and
        ' selectpreviouscannedresponse look for the li whose class is exactly 'active' and ask
        ' LoadCRDetail for its neighbour, wrapping at both ends; with no active item they do
        ' nothing. onkeydown maps key 38 (up) and key 40 (down) to them.
        Dim js As XElement = <js><![CDATA[
function addcannedresponses(list) {
  var par = document.getElementById('canned-response');
  var ul= getElementsByClassName(par, 'canned-response-list')[0];
  ul.innerHTML = list;
  focussearchbox();
}
function addcannedtitledetail(k, t, d) {
  var title = document.getElementById('canned-title');
  var detail = document.getElementById('canned-detail');
  title.innerHTML = t;
  detail.innerHTML = d;
  title.setAttribute('key', k);
  deselectlis();
  var li = document.getElementById(k);
  li.className = 'active';
}
function deselectlis() {
  var par = document.getElementById('canned-response');
  var ul = getElementsByClassName(par, 'canned-response-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (var i = 0; i < lis.length; i++) {
    lis[i].className = '';
  }
}
function insertreply(){
  var title = document.getElementById('canned-title');
  var key = title.getAttribute('key');
  window.external.InsertReply(key);
}
function clearsearchvalue() {
  var box = document.getElementById('canned-search-box');
  if(box.value != ''){
    box.value = '';
    searchcr(box);
  }
}
function focussearchbox(){
  var box = document.getElementById('canned-search-box');
  box.focus();
}
function searchcr(that) {
  setTimeout(function () {
    window.external.SearchCannedResponse(that.value);
  }, 100);
}
function searchfocus(that) {
  togglesearchicons(true);
}
function searchblur(that) {
  if (that.value == '') {
    togglesearchicons(false);
  } else {
    togglesearchicons(true);
  }
}
function togglesearchicons(val) {
  var par = document.getElementById('canned-search');
  var searchicon = getElementsByClassName(par, 'search-icon')[0];
  var searchcloseicon = getElementsByClassName(par, 'search-close-icon')[0];

  if (val) {
    searchicon.style.display = 'none';
    searchcloseicon.style.display = 'block';
  } else {
    searchicon.style.display = 'block';
    searchcloseicon.style.display = 'none';
  }
}
function loadcrdetail(id) {
  window.external.LoadCRDetail(id);
}
function selectnextcannedresponse() {
  var par = document.getElementById('canned-response');
  var ul = getElementsByClassName(par, 'canned-response-list')[0];
  var lis = ul.getElementsByTagName('li');
  var lilen = lis.length;

  for (var i = 0; i < lilen ; i++) {
    if (lis[i].className == 'active') {
      if ((i + 1) < lilen) {
        loadcrdetail(lis[i + 1].id);
      } else {
        loadcrdetail(lis[0].id);
      }
      break;
    }
  }
}
function selectpreviouscannedresponse() {
  var par = document.getElementById('canned-response');
  var ul = getElementsByClassName(par, 'canned-response-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (var i = 0; i < lis.length; i++) {
    if (lis[i].className == 'active') {
      if (i - 1 >= 0) {
        loadcrdetail(lis[i- 1].id);
      } else {
        loadcrdetail(lis[lis.length - 1].id);
      }
      break;
    }
  }
}
function onkeydown(e) {
  var keyCode = e.keyCode;
  switch (keyCode) {
    case 38: //up arrow
      selectpreviouscannedresponse();
      break;
    case 40: //down arrow
      selectnextcannedresponse();
      break;
  }
}
//document.addEventListener("keydown", onkeydown, false);
]]></js>
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the script that opens the canned response popover and shows a loading indicator
    ''' while a response is assigned.
    ''' </summary>
    Private Shared Function GetOpenCannedJS() As String
        ' opencannedresponse sizes the popover from its item count at 27.15 px per item plus 5,
        ' capped at 205. With 4 items that gives 113.6. With 10 items it gives 276.5, which is
        ' then capped to 205. The height goes to showackusers as a negative number.
        ' assigncannedresponse hides the popover and shows reply-load before calling
        ' externalassigncannedresponse; togglereplyload hides it again for any value other than 1.
        Dim js As XElement = <js><![CDATA[
 function mouseoveroutdotimage(that,nimg){
 that.src = nimg;
}
function opencannedresponse(that) {
  var ul = getElementsByClassName(that.parentElement, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var h = (lis.length * 27.15) + 5;
  var maxh = 205;
  if (h > maxh) h = maxh;
  showackusers('cannedresponse', (-1 * h));
}
function assigncannedresponse(key) {
  hidepopovermenu();
  togglereplyload(1);
  externalassigncannedresponse(key);
  //window.external.AssignCannedResponse(key);
}
function togglereplyload(val) {
  var load = document.getElementById('reply-load');
  if (val == 1) {
    load.style.display = 'block';
  } else {
    load.style.display = 'none';
  }
}
]]></js>
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the attachment script for the reply list and for attachments already on a message.
    ''' </summary>
    Private Shared Function GetAttachmentJS() As String
        ' addattachment appends host-supplied HTML, so each li is expected to carry the file path
        ' in an fpath attribute. collectattachments joins those paths, each followed by ';', so
        ' two files give "a;b;" and an empty list gives ''. collectmessageattachments reads
        ' instead the u attribute of the first img in each li of the list with id "f_" plus the
        ' message id, and downloadattachments hands that string to DownloadAllAttachments. After
        ' every change, showattachment is called so the list's visibility can follow its contents.
        Dim js As XElement = <js><![CDATA[
function addattachment(html) {
  var ul = getElementsByClassName(document, 'reply-attachemnt-list')[0];
  ul.innerHTML += html;
  showattachment();
}
function removeattachment(that) {
  var li = that.parentElement;
  li.remove();
  showattachment();
}
function clearattachment() {
  var ul = getElementsByClassName(document, 'reply-attachemnt-list')[0];
  ul.innerHTML = '';
  showattachment();
}
function collectattachments() {
  var ul = getElementsByClassName(document, 'reply-attachemnt-list')[0];
  var lis = ul.getElementsByTagName('li');
  var li;
  var files = '';

  for (var i = 0; i < lis.length; i++) {
    li = lis[i];
    files += li.getAttribute('fpath') + ';';
  }
  return files;
}
function collectmessageattachments(id) {
  var ul = document.getElementById("f_" + id);
  var lis = ul.getElementsByTagName('li');
  var li;
  var files = '';

  for (var i = 0; i < lis.length; i++) {
    li = lis[i];
    files += lis[i].getElementsByTagName("img")[0].getAttribute('u') + ';';
  }
  return files;
}
function downloadattachments(id) {
  var files = collectmessageattachments(id);
  window.external.DownloadAllAttachments(files);
}
]]></js>
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the split panel script. splitterinit must run on a splitter element before it is
    ''' dragged, because the drag handlers read everything from the options object it attaches.
    ''' </summary>
    Private Shared Function GetSplitPanelJS() As String
        Dim js As XElement = <js><![CDATA[
var splitter; //= document.getElementById('reply-splitter');
function splitterinit(spt, p1, p2, ap1, ap2, ap3, orientation, position) {
  spt.addEventListener('mousedown', veetsplitterMouseDown, false);
  spt.options = {};
  spt.options.panel1 = p1;
  spt.options.panel2 = p2;
  spt.options.panel2addpanel1 = ap1;
  spt.options.panel2addpanel2 = ap2;
  spt.options.panel2addpanel3 = ap3;
  spt.options.panel2addheight = 68;
  spt.options.splitterSize = 5;
  spt.options.orientation = orientation;
  spt.options.position = position;

  if (spt.options.orientation == 'horizontal') {
    spt.options.panel1.style.minHeight = '100px';
    spt.options.panel2.style.minHeight = '80px';
    spt.options.totheight = spt.options.panel1.offsetHeight + spt.options.panel2.offsetHeight + spt.options.panel2addheight;
  } else {
    spt.options.panel1.style.minWidth = '350px';
    spt.options.panel2.style.minWidth = '200px';
  }
}
function veetsplitterMouseDown(e) {
  e.preventDefault();
  splitter = e.target;
  window.addEventListener('mouseup', veetsplitterMouseUp, false);
  window.addEventListener('mousemove', veetsplitterMouseMove, true);
}
function veetsplitterMouseUp(e) {
  window.removeEventListener('mousemove', veetsplitterMouseMove, true);
  window.removeEventListener('mouseup', veetsplitterMouseUp, false);
}
function veetsplitterMouseMove(e) {
  e.preventDefault();
  var spz = splitter.options.splitterSize;
  if (splitter.options.orientation == 'horizontal') {
    var additionalheight = splitter.options.panel2addheight + splitter.options.panel2addpanel1.offsetHeight;
    if(splitter.options.panel2addpanel2){
      additionalheight += splitter.options.panel2addpanel2.offsetHeight;
    }
    splitter.options.totheight = gettotalheight();
    splitter.options.panel2.style.maxHeight = 'none';
    var minpos1 = parseFloat(splitter.options.panel1.style.minHeight);
    var minpos2 = (splitter.options.totheight - parseFloat(splitter.options.panel2.style.minHeight) - spz - additionalheight);
    var yoffs = (e.clientY - splitter.options.panel1.offsetTop- (spz / 2) - 27);
    yoffs = Math.min(Math.max(yoffs, minpos1), minpos2);
    splitter.style.top = yoffs + 'px';
    splitter.options.panel1.style.height = yoffs+ 'px';
    splitter.options.panel2.style.height = (splitter.options.totheight - yoffs - (spz / 2) - additionalheight) + 'px';
    if ((parseFloat(splitter.options.panel2.style.height.replace('px','')) -(spz / 2)) == parseFloat(splitter.options.panel2.style.minHeight.replace('px',''))) {
      splitter.options.panel2.style.height = splitter.options.panel2.style.minHeight;
      splitter.options.panel2.style.height = 'auto';
      splitter.options.panel2.style.maxHeight = splitter.options.panel2.style.minHeight;
    }
  }else{
    if (splitter.options.position == 'fixed') {
      //default = vertical
      splitter.options.totwidth = gettotalwidth();
      var minpos1 = parseFloat(splitter.options.panel1.style.minWidth);
      var minpos2 = (splitter.options.totwidth - parseFloat(splitter.options.panel2.style.minWidth) - spz);
      var xoffs = (e.clientX - splitter.options.panel1.offsetLeft - (spz / 2));

      xoffs = Math.min(Math.max(xoffs, minpos1), minpos2);
      var w = (splitter.options.totwidth - xoffs) + 'px';
      splitter.options.panel1.style.marginRight = w;
      splitter.options.panel2.style.width = w;
      if (splitter.options.panel2addpanel1) {
        splitter.options.panel2addpanel1.style.marginRight = w;
      }
      if (splitter.options.panel2addpanel2) {
        splitter.options.panel2addpanel2.style.marginRight = w;
      }
      if (splitter.options.panel2addpanel3) {
        splitter.options.panel2addpanel3.style.marginRight = w;
      }
      w =w.replace('px','');
      setdefaultvisitorwidth(w);
      window.external.SaveVisitorInfoWidth(splitter.options.panel2.className,w);
    }
  }
}
function adjustsplitterheight() {
  var replycontainer = getElementsByClassName(document, 'reply-container')[0];
   var sign = document.getElementById('signature');
   if (sign.style.display == 'block') {
    document.getElementById("ticket-chats").style.height = ((replycontainer.offsetTop  + sign.style.height ) - document.getElementById("ticket-chats").offsetTop )+ 'px';
   }else{
    document.getElementById("ticket-chats").style.height = (replycontainer.offsetTop - document.getElementById("ticket-chats").offsetTop) + 'px';
   }
}
function gettotalheight() {
  var body = document.body,html = document.documentElement;
  return Math.max(body.scrollHeight, body.offsetHeight, html.clientHeight, html.scrollHeight, html.offsetHeight) - splitter.options.panel1.offsetTop;
}
function gettotalwidth() {
  var body = document.body, html = document.documentElement;
  return Math.max(body.offsetWidth, html.clientWidth, html.offsetWidth) - splitter.options.panel1.offsetLeft;
}

             ]]></js>
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the tag script for ticket tags and contact tags; the closegc image becomes the
    ''' click-to-remove icon on each tag.
    ''' </summary>
    Private Shared Function GetTagsJS() As String
        Dim closegc As String = EmbedImageToSourcePath(My.Resources.closegc_w, "closegc_w.png", True)
        Dim contacticon As String = EmbedImageToSourcePath(My.Resources.contact, "contact.png", True)
        ' The CDATA is closed and reopened around each embedded expression, so the image path is
        ' spliced into the JavaScript string and the Value joins all the pieces. Tag text is
        ' inserted as a text node before the image rather than through innerHTML, so markup typed
        ' as a tag is shown as plain text. Because the image has no text, removetag and
        ' removecontacttag can send the li's innerText, the tag itself, to the host after removing
        ' it. addtag and addcontacttag act only on Enter (key 13) with a non-empty value.
        ' clearcontacttags loops down to index 1, so the first li in the recent list is kept.
        ' removecontacthtmltag removes only the last li whose text matches. toggleborder shows the
        ' bottom border while the input is focused or not empty.
        Dim js As XElement = <js><![CDATA[
function addtag(that, e) {
  if (e.keyCode == 13) {
    if (that.value == '') return;
    var tag = that.value;
    addtaghtml(tag);
    that.value = '';
    window.external.AddTag(tag);
  }
}
function addtaghtml(value) {
  var par = getElementsByClassName(document,'custom-tags')[0];
  var ul = getElementsByClassName(par, 'tags')[0];
  var li = document.createElement("li");
  li.innerHTML = '<img ]]><%= "src=""" & closegc & """ " %><![CDATA[ onclick="javascript:removetag(this);" />';
  li.insertBefore(document.createTextNode(value), li.firstChild);
  ul.appendChild(li);
}
function removetag(that) {
  var par = that.parentElement;
  par.remove();
  window.external.RemoveTag(par.innerText);
}
function showtaginput(that) {
  var par = getElementsByClassName(document, 'add-tags')[0];
  var inputtag = getElementsByClassName(par, 'add-tag-input')[0];
  inputtag.style.display = 'inline';
  inputtag.focus();
  inputtag.value = '';
  that.style.display = 'none';
}
function hidetaginput(that) {
  var par = getElementsByClassName(document, 'add-tags')[0];
  var imgtag = getElementsByClassName(par, 'add-tag-img')[0];
  imgtag.style.display = 'inline';
  that.style.display = 'none';
}
/* Contact Tags */
function togglerecentcontacttags(that) {
  togglevisitorheader(that, 'recent-contact-tags-more');
}
function toggleimage(that, val) {
  var img = that.getElementsByTagName('img')[0];
  if (val) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function addcontacttag(that, e) {
  if (e.keyCode == 13) {
    if (that.value == '') return;
    var tag = that.value;
    addcontacttaghtml(tag);
    that.value = '';
    window.external.AddContactTag(tag);
  }
}
function addcontacttaghtmlinrecent(value) {
  var par = getElementsByClassName(document, 'recent-contact-tags')[0];
  var ul = getElementsByClassName(par, 'contact-tags')[0];
  var li = document.createElement("li");
  li.innerHTML = '<img src="]]><%= closegc %><![CDATA[" onclick="javascript:removecontacttag(this);" />';
  li.insertBefore(document.createTextNode(value), li.firstChild);
  li.setAttribute("onmouseover", "javascript: toggleimage(this, true);");
  li.setAttribute("onmouseout", "javascript: toggleimage(this, false);");
  ul.appendChild(li);
}
function addcontacttaghtml(value) {
  /*var par = getElementsByClassName(document, 'custom-tags')[0];
  var ul = getElementsByClassName(par, 'contact-tags')[0];
  var li = document.createElement("li");
  li.innerHTML = '<img ]]><%= "src=""" & contacticon & """ " %><![CDATA[ />'+ value;
  ul.appendChild(li);*/
  addcontacttaghtmlinrecent(value);
}
function removecontacthtmltag(value) {
  var par = getElementsByClassName(document, 'custom-tags')[0];
  var ul = getElementsByClassName(par, 'contact-tags')[0];
  var lis = ul.getElementsByTagName("li");
  for (var i = lis.length - 1; i >= 0 ; i--) {
    if (lis[i].innerText == value) {
      lis[i].remove();
      return;
    }
  }
}
function removecontacttag(that) {
  //removecontacthtmltag(that.parentElement.innerText);
  var par = that.parentElement;
  par.remove();
  window.external.RemoveContactTag(par.innerText);
}
function clearcontacttags() {
  var par = getElementsByClassName(document, 'recent-contact-tags')[0];
  var ul = getElementsByClassName(par, 'contact-tags')[0];
  var lis = ul.getElementsByTagName("li");
  for (var i = lis.length - 1; i > 0 ; i--){
    lis[i].remove();
  }
}
function toggleborder(that, isfocused,color) {
  if (isfocused ||  that.value != '') {
    that.style.borderBottom = 'solid 1px ' + color;
  } else {
    that.style.borderBottom = '0px';
  }
}
]]></js>
        Return js.Value
    End Function
End Class
