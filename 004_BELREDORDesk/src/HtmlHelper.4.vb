' Builds, as strings, the JavaScript for a follower picker, a ticket search menu, a
' canned-response panel and drop-down, an attachment list, a draggable panel splitter, and ticket
' and contact tags. Each private shared function adds plain strings and CDATA sections to a
' scratch XElement and returns its Value, which is the joined script text. Image sources from
' EmbedImageToSourcePath are spliced in as text wherever a script needs an icon. The scripts
' report user actions to the host through window.external methods such as ChangeFollowers,
' SearchTicket, InsertReply and AddTag, and the host fills the page by calling script functions
' such as addcannedresponses, setsearchmenu or addattachment.
Partial Public Class HtmlHelper
    ''' <summary>
    ''' The follower script keeps two pools in step: OperatorCollection holds operators who can
    ''' still be picked, and the au_followers list holds current followers. Adding a follower
    ''' removes its email from the pool, and deleting one from the list calls addOperator to put it
    ''' back, so an operator is offered as a suggestion only while absent from the list. An add
    ''' through addfollower or a delete through the trash icon ends in savefollowers, which sends
    ''' the whole list to window.external.ChangeFollowers; removeallfollowers refills the pool but
    ''' does not save.
    ''' </summary>
    Private Shared Function GetFollowersJS() As String
        ' The plain and blue trash icons become the script globals trashSrc and trashSrcBlue; the
        ' hover handlers swap an icon's src between them, and each new follower row starts with
        ' the plain one.
        Dim imgsrc = EmbedImageToSourcePath(My.Resources.trash, "trash.png", True)
        Dim imgsrcbl = EmbedImageToSourcePath(My.Resources.trash_blue, "trash_bl.png", True)

        ' The XElement serves only as a text accumulator: its name never reaches the output,
        ' because the function returns Value rather than the serialized element.
        Dim js = New XElement("js")
        ' A string added to an XElement becomes a text node, so these Adds wrap each image source
        ' in the single quotes of a JavaScript string literal, declaring trashSrc and trashSrcBlue
        ' ahead of the script that reads them.
        js.Add("
             var trashSrc = '")
        js.Add(imgsrc)
        js.Add("';
            var trashSrcBlue = '")
        js.Add(imgsrcbl)
        ' Closes the trashSrcBlue literal before the main script. In that script the follower list
        ' keeps one final li that is never a follower: addfollowertolist inserts new rows before
        ' it and scrolls to the bottom, and updatefollowerscount and collectfollowers stop short
        ' of it. Three li elements therefore count as two, shown as "2 " plus
        ' changelanguage('Followers'), while zero gives "+ " and the no-followers class.
        ' collectfollowers yields name||email; per row, and removeallfollowers walks backwards
        ' from the second-last row because each removal shrinks the live collection.
        js.Add("';
             ")

        js.Add(New XCData("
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
  var li = document.createElement(""li"");
  li.setAttribute(""class"", ""popover-item"");
  li.setAttribute(""email"", email);
  li.setAttribute(""onmouseover"", ""javascript: togglefollowerstrash(this, true);"");
  li.setAttribute(""onmouseout"", ""javascript: togglefollowerstrash(this, false);"");
  li.innerHTML = '<span id=""followername""></span><img class=""followers-delete"" src=""' +  trashSrc + '"" title=""Delete"" onmouseover=""javascript:mouseovertrashimage(this);""  onmouseout=""javascript:mouseouttrashimage(this);""  onclick=""javascript:removefollowerfromlist(this);""/>';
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
  var re = /^(([^<>()\[\]\\.,;:\s@""]+(\.[^<>()\[\]\\.,;:\s@""]+)*)|("".+""))@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\])|(([a-zA-Z\-0-9]+\.)+[a-zA-Z]{2,}))$/;
  return re.test(String(email).toLowerCase());
}
"))
        ' Value joins every text and CDATA node in the order added, with no XML escaping, so the
        ' quotes, angle brackets and ampersands in the script come back exactly as written.
        Return js.Value
    End Function


    ''' <summary>
    ''' The search script treats elements with class search-item as menu rows, one of which carries
    ''' active. selectdownmenu and selectupmenu work by index inside #search-menu, clearing the
    ''' active row and marking the next or previous one with wraparound; the variants ending in 2
    ''' search the whole document and step through DOM siblings, skipping one hidden sibling.
    ''' selectmenu passes the active row, or the last row when none is active, to searchticket,
    ''' which sends the row's sval attribute and its first span's text to
    ''' window.external.SearchTicket.
    ''' </summary>
    Private Shared Function GetSearchJS() As String
        Dim js = New XElement("js")
        ' With three rows and the third active, selectdownmenu computes index 3, which is not
        ' below the length, so it wraps to 0. With no active row, down selects index 0 and up
        ' keeps its start value, the last index. The new row gets the class string of the last row
        ' visited, stripped of active, plus " active". settypingmessage shows the ticket row for
        ' text that isNaN treats as a number, such as "1042", and the from row otherwise; the
        ' value inside #sattachment reads "Yes" unless the text contains "Attachment".
        js.Add(New XCData("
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

             "))


        Return js.Value
    End Function

    ''' <summary>
    ''' The canned-response panel is driven from both sides: the host fills the list through
    ''' addcannedresponses, which also focuses the search box, and shows one entry through
    ''' addcannedtitledetail, whose key k must also be the id of that entry's li so it can be
    ''' highlighted. The key is kept on #canned-title so insertreply can hand it back to
    ''' window.external.InsertReply. searchcr waits 100 ms and then sends whatever the box holds at
    ''' that moment to SearchCannedResponse, so each keystroke schedules its own call.
    ''' </summary>
    Private Shared Function GetCannedJS() As String
        Dim js = New XElement("js")
        ' Arrow navigation does not move the highlight itself; it passes the neighbour's id to
        ' LoadCRDetail, and the highlight changes here only through addcannedtitledetail. It wraps
        ' at both ends: with four entries and the fourth active, down loads the first; with none
        ' active, nothing is loaded. clearsearchvalue re-runs the search only when the box was not
        ' already empty, and searchblur keeps the close icon showing while text remains.
        js.Add(New XCData("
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
//document.addEventListener(""keydown"", onkeydown, false);
"))


        Return js.Value
    End Function

    ''' <summary>
    ''' opencannedresponse sizes the drop-down at 27.15 pixels per row plus 5, capped at 205, and
    ''' passes the negated height to showackusers: four rows give 113.6 and an offset of -113.6,
    ''' while ten rows give 276.5, capped to 205. assigncannedresponse closes the popover and shows
    ''' #reply-load before handing the key to externalassigncannedresponse; togglereplyload shows
    ''' the indicator only for the value 1.
    ''' </summary>
    Private Shared Function GetOpenCannedJS() As String
        Dim js = New XElement("js")
        js.Add(New XCData("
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
/* Refill the drop down after the toolbar was written - the list arrives from the
   server on its own schedule and can land after this window was built. Only the
   rows are replaced; the slim scrollbar's rail is a sibling of .popover-content,
   not of the list, so it is left alone. */
function refreshcannedresponses(html) {
  var pop = document.getElementById('au_cannedresponse');
  if (!pop) return;
  var ul = getElementsByClassName(pop, 'popover-list')[0];
  if (!ul) return;
  ul.innerHTML = html;
}
function togglereplyload(val) {
  var load = document.getElementById('reply-load');
  if (val == 1) {
    load.style.display = 'block';
  } else {
    load.style.display = 'none';
  }
}
"))


        Return js.Value
    End Function

    ''' <summary>
    ''' The attachment lists come back as semicolon-terminated strings: collectattachments joins
    ''' each row's fpath from the first reply-attachemnt-list, so paths A and B give "A;B;", and
    ''' collectmessageattachments does the same with the u attribute of the first img in each li
    ''' under the element whose id is "f_" plus the message id, which downloadattachments passes to
    ''' DownloadAllAttachments. addattachment appends host-supplied HTML instead of replacing it,
    ''' and every change to the reply list ends in showattachment.
    ''' </summary>
    Private Shared Function GetAttachmentJS() As String
        Dim js = New XElement("js")
        js.Add(New XCData("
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
  var ul = document.getElementById(""f_"" + id);
  var lis = ul.getElementsByTagName('li');
  var li;
  var files = '';

  for (var i = 0; i < lis.length; i++) {
    li = lis[i];
    files += lis[i].getElementsByTagName(""img"")[0].getAttribute('u') + ';';
  }
  return files;
}
function downloadattachments(id) {
  var files = collectmessageattachments(id);
  window.external.DownloadAllAttachments(files);
}
"))


        Return js.Value
    End Function

    ''' <summary>
    ''' The splitter script keeps one global, splitter, set on mousedown to the event target and
    ''' read by the move handler, so splitterinit must have stored options on that exact element
    ''' before a drag. mouseup removes both window listeners with the capture flags used to add
    ''' them. Vertical mode acts only when position is 'fixed': with a total width of 1000 and the
    ''' pointer at 900, the offset 897.5 clamps to 1000 − 200 − 5 = 795, giving a 205 px width that
    ''' is applied and saved through SaveVisitorInfoWidth.
    ''' </summary>
    Private Shared Function GetSplitPanelJS() As String
        Dim js = New XElement("js")
        ' Horizontal mode measures the space below panel1's top with gettotalheight, and
        ' additionalheight is 68 plus the first extra panel's height, plus the second's when
        ' given. With a total of 600, an extra panel of 40, panel1 at top 50 and the pointer at y
        ' 300, the offset is 300 − 50 − 2.5 − 27 = 220.5, inside 100 to 600 − 80 − 5 − 108 = 407,
        ' so panel2 gets 600 − 220.5 − 2.5 − 108 = 269 px. When panel2 less half the splitter
        ' equals its minimum, its height becomes auto with maxHeight pinned to that minimum.
        js.Add(New XCData("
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
  /* the drag resized #ticket-chats - re-measure now rather than on the next tick */
  if (typeof slimbarpoll == 'function') slimbarpoll();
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
    document.getElementById(""ticket-chats"").style.height = ((replycontainer.offsetTop  + sign.style.height ) - document.getElementById(""ticket-chats"").offsetTop )+ 'px';
   }else{
    document.getElementById(""ticket-chats"").style.height = (replycontainer.offsetTop - document.getElementById(""ticket-chats"").offsetTop) + 'px';
   }
  if (typeof slimbarpoll == 'function') slimbarpoll();
}
function gettotalheight() {
  var body = document.body,html = document.documentElement;
  return Math.max(body.scrollHeight, body.offsetHeight, html.clientHeight, html.scrollHeight, html.offsetHeight) - splitter.options.panel1.offsetTop;
}
function gettotalwidth() {
  var body = document.body, html = document.documentElement;
  return Math.max(body.offsetWidth, html.clientWidth, html.offsetWidth) - splitter.options.panel1.offsetLeft;
}

             "))


        Return js.Value
    End Function

    ''' <summary>
    ''' Ticket tags and contact tags work alike: Enter with a non-empty value adds the row to the
    ''' page, clears the input, then reports the text to window.external.AddTag or AddContactTag,
    ''' and clicking a row's image removes the row and reports its text to RemoveTag or
    ''' RemoveContactTag. Tag text enters rows as a text node, so it is never parsed as markup.
    ''' clearcontacttags walks backwards and stops before index 0, keeping the first row.
    ''' </summary>
    Private Shared Function GetTagsJS() As String
        ' imgsrc is the close icon on ticket and contact tag rows; imgsrc1 is spliced only into
        ' the contact markup further down.
        Dim imgsrc = EmbedImageToSourcePath(My.Resources.closegc_w, "closegc_w.png", True)
        Dim imgsrc1 = EmbedImageToSourcePath(My.Resources.contact, "contact.png", True)

        Dim js = New XElement("js")
        ' This CDATA section ends in the middle of the addtaghtml innerHTML literal, right after
        ' "<img ", so the image source can be spliced in as text before the script resumes.
        js.Add(New XCData("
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
  var li = document.createElement(""li"");
  li.innerHTML = '<img "))
        ' Emits src=", then the close icon, then the closing quote, completing the attribute that
        ' the next CDATA section continues with its onclick handler.
        js.Add("src=""")
        js.Add(imgsrc)
        js.Add(""" ")
        ' addcontacttaghtmlinrecent splices its icon differently: the Visual Basic literal closes
        ' before & imgsrc & and reopens after it, so the icon is concatenated into the CDATA text
        ' when the string is built. removecontacthtmltag scans from the last row backwards and
        ' removes only the first row whose text equals the value; toggleborder keeps a colored
        ' bottom border while the input is focused or non-empty.
        js.Add(New XCData(" onclick=""javascript:removetag(this);"" />';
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
  var li = document.createElement(""li"");
  li.innerHTML = '<img src=""" & imgsrc & """ onclick=""javascript:removecontacttag(this);"" />';
  li.insertBefore(document.createTextNode(value), li.firstChild);
  li.setAttribute(""onmouseover"", ""javascript: toggleimage(this, true);"");
  li.setAttribute(""onmouseout"", ""javascript: toggleimage(this, false);"");
  ul.appendChild(li);
}
function addcontacttaghtml(value) {
  /*var par = getElementsByClassName(document, 'custom-tags')[0];
  var ul = getElementsByClassName(par, 'contact-tags')[0];
  var li = document.createElement(""li"");
  li.innerHTML = '<img "))
        ' Splices the contact icon the same way, between the two CDATA sections that carry
        ' addcontacttaghtml's body.
        js.Add("src=""")
        js.Add(imgsrc1)
        js.Add(""" ")
        js.Add(New XCData(" />'+ value;
  ul.appendChild(li);*/
  addcontacttaghtmlinrecent(value);
}
function removecontacthtmltag(value) {
  var par = getElementsByClassName(document, 'custom-tags')[0];
  var ul = getElementsByClassName(par, 'contact-tags')[0];
  var lis = ul.getElementsByTagName(""li"");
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
  var lis = ul.getElementsByTagName(""li"");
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
"))

        ' Returns all pieces joined in order; the plain-text splices come back unchanged between
        ' the CDATA text.
        Return js.Value
    End Function
End Class
