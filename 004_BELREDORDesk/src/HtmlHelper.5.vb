Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports BELREDOR.Host.JitConfig
Imports BELREDOR.User
Imports BELREDOR.Cases
Imports BELREDOR.WindowsProcessManagement

Imports BELREDOR.Host
Imports BELREDOR.Desk.API
Imports BELREDOR.Threading
Imports BELREDOR.Packet
Imports BELREDOR.Packet.Converter

Imports BELREDOR.Packet.externaljs
Imports BELREDOR.Packet.HTML
Partial Public Class HtmlHelper

    ''' <summary>
    ''' Returns the visitor-panel script as text. The panel's open state is read from the arrow
    ''' image file name (arrow-r-* means open, arrow-l-* means closed), not from the 'open' class,
    ''' so renaming those images changes the toggle logic.
    ''' </summary>
    Private Shared Function GetVisitorInfoJS()

        ' overlapvisitorpanel picks the layout from diff, the window width minus the panel's
        ' offsetWidth. Without a "manual" attribute on the arrow, a closed panel opens once diff
        ' exceeds 1000, and an open one closes below 1000. For example, a window of 1200 with a
        ' 350-wide panel gives 850, which closes it. With "manual" set, an open panel closes only
        ' when diff is negative. Below 350 the body class and the margins are removed but the
        ' panel stays open. Otherwise margins equal to _defaultvisitorwidth are reapplied.
        Dim chat As String = EmbedImageToSourcePath(My.Resources.mail_11, "mail_11.png", True)
        ' Each call to loadmorerecenttickets sends the current pagecount to
        ' RequestContactsRecentTickets. The script itself never calls
        ' increaserecentticketpagecount, so paging moves on only when that function is invoked
        ' from outside after rows are added. It bumps pagecount before the next request. Example
        ' with a total of 25 and 10 rows per page: loaded 10 is more than 0, so page 2 is
        ' requested. Then loaded 20 is more than 10, so page 3 is requested. Then loaded 25 is not
        ' below 25, so it stops and calls showticketmore. A page that adds nothing also stops the
        ' loop.
        Dim chatback As String = EmbedImageToSourcePath(My.Resources.chat, "chat.png", True)
        ' Recent-ticket paging state lives on the list element. No pagecount means nothing has
        ' been requested yet, so requestfirstrecenttickets asks for page 1 once.
        ' updateticketinfoheader removes pagecount and loadedcount so a new contact starts again
        ' from page 1.
        Return <js><![CDATA[
function togglevisitorheader(that, classname) {
  var par = getElementsByClassName(document, classname)[0];
  if (!par) return;
  if (par.style.display == 'block') {
    par.style.display = 'none';
    that.src = that.src.replace('d-arrow', 'u-arrow');
  } else {
    par.style.display = 'block';
    that.src = that.src.replace('u-arrow', 'd-arrow');
  }
}
function togglerecentticket(that) {
  togglevisitorheader(that, 'recent-ticket-list');
  /*var ul = getElementsByClassName(document, 'recent-ticket-list')[0];
  if (!ul) return;
  if (ul.style.display == 'inline') {
    ul.style.display = 'none';
    that.src = that.src.replace('d-arrow', 'u-arrow');
  } else {
    ul.style.display = 'inline';
    that.src = that.src.replace('u-arrow', 'd-arrow');
  }*/
  showticketmore();
}
var _defaultvisitorwidth = 350;
function setdefaultvisitorwidth(w) {
  _defaultvisitorwidth = w;
}
function togglevisitorinfo(that, manualclick) {
  var tinfo = getElementsByClassName(document, 'ticket-info')[0];
  var img = getElementsByClassName(that, 'fix-setting-arrow')[0];
  tinfo.className = tinfo.className.replace('open', '');
  //var p1= getElementsByClassName(document, 'ticket-header-fixed')[0];
  //var p2= getElementsByClassName(document, 'subject')[0];
  //var p3 = getElementsByClassName(document, 'reply-container')[0];
  //var p4 = document.getElementById('ticket-chats');

  //if (document.body.className.indexOf('ticket-info-show') > -1) {

  if (img.src.indexOf('arrow-r-activeb.png') > -1 || img.src.indexOf('arrow-r-active1.png') > -1) {
     //tinfo.className = tinfo.className.replace('open', '');
     img.src = img.src.replace('arrow-r-activeb.png', 'arrow-l-active1.png').replace('arrow-r-active1.png', 'arrow-l-active1.png');
      //document.body.className = document.body.className.replace('ticket-info-show', '');
    togglebodytinfoclass(0);
    //p1.style.removeProperty('margin-right');
    //p2.style.removeProperty('margin-right');
    //p3.style.removeProperty('margin-right');
    //p4.style.removeProperty('margin-right');
    tinfo.style.removeProperty('width');
    if (manualclick) img.removeAttribute("manual");
  } else {
      tinfo.className = tinfo.className + ' open';
    if ( img.src.indexOf('arrow-l-active1.png') > -1) {
    img.src = img.src.replace('arrow-l-active1.png', 'arrow-r-active1.png');
    }else{
      img.src = img.src.replace('arrow-l-activeb.png', 'arrow-r-active1.png');
    }
    //document.body.className = document.body.className + ' ticket-info-show';
    if (manualclick) img.setAttribute("manual", "1");
    togglebodytinfoclass(1);
    requestfirstrecenttickets();
    overlapvisitorpanel();
  }
}
function togglevisitorinfobywidth() {
  var par = getElementsByClassName(document, 'ticket-info')[0];
  var img = getElementsByClassName(par, 'fix-setting-arrow')[0];
  if (img.hasAttribute("manual")== false) {
    togglevisitorinfo(img.parentElement);
  }
}
function togglebodytinfoclass(val) {
  var p1 = getElementsByClassName(document, 'ticket-header-fixed')[0];
  var p2 = getElementsByClassName(document, 'subject')[0];
  var p3 = getElementsByClassName(document, 'reply-container')[0];
  var p4 = document.getElementById('ticket-chats');
  var splitter = document.getElementById('tinfo-splitter');
  document.body.className = document.body.className.replace('ticket-info-show', '');
  splitter.style.display = 'none';
  if (val == 1) {
    document.body.className = document.body.className + ' ticket-info-show';
    splitter.style.display = 'inline';

    var info = document.getElementById('ticket-info');
    info.style.width = _defaultvisitorwidth + 'px';
    var w = info.style.width;
    if (w!=''){
      p1.style.marginRight = w;
      p2.style.marginRight = w;
      p3.style.marginRight = w;
      p4.style.marginRight = w;
    }
  } else {
     p1.style.removeProperty('margin-right');
    p2.style.removeProperty('margin-right');
    p3.style.removeProperty('margin-right');
    p4.style.removeProperty('margin-right');
  }
  /* the visitor panel took 350px off #ticket-chats, or gave it back */
  if (typeof slimbarpoll == 'function') slimbarpoll();
}
function showticketmore() {
  var more = getElementsByClassName(document, 'recent-ticket-more')[0];
  var ul = getElementsByClassName(document, 'recent-ticket-list')[0];
  if (!ul) return;
  if (ul.style.display == 'block' || ul.style.display == 'inline') {
    more.style.display = 'block';
  } else {
    more.style.display = 'none';
  }
}
function updatestatusinticketinfo(statusclass) {
  var par = getElementsByClassName(document, 'ticket-info-header')[0];
  if (par) {
    var ustatus = getElementsByClassName(par, 'ustatus')[0];
    if (ustatus) {
      ustatus.className = 'ustatus ' + statusclass;
    }
  }
}
function updateticketinfoheader(name, email, count) {
  var par = getElementsByClassName(document, 'ticket-info-header')[0];
  var hname = getElementsByClassName(par, 'header-name')[0];
  var hemail = getElementsByClassName(par, 'header-email')[0];
  hname.innerText = name;
  hemail.innerText = email;
  par = getElementsByClassName(document, 'recent-ticket-list')[0];
  if (!par) return;
  par.removeAttribute("pagecount");
  par.removeAttribute("loadedcount");
  par.style.height = '';
  par.innerHTML = '';
  updaterecentticket(count);
  var tinfo = getElementsByClassName(document, 'ticket-info')[0];
  if(tinfo.className.indexOf('open') > -1){
    requestfirstrecenttickets();
  }
  updatecontactmoredetails('','','');
}
function updatecontactmoredetails(phone, companyname, localtime) {
  var par = getElementsByClassName(document, 'ticket-info-header')[0];
  var hphone = getElementsByClassName(par, 'header-phone')[0];
  var hcountry = getElementsByClassName(par, 'header-country')[0];
  var hlocaltime = getElementsByClassName(par, 'header-localtime')[0];

  hphone.innerText = phone;
  hcountry.innerText = companyname;
  hlocaltime.innerText = localtime;
}
function updaterecentticket(count) {
  var par = getElementsByClassName(document, 'recent-tickets')[0];
  var tcount = getElementsByClassName(par, 'ticket-count')[0];
  tcount.innerHTML = count;
}
function mouseoveroutticketimage(that,nimg){
  var img = that.getElementsByTagName('img')[0];
 img.src = nimg;
}

function addrecenthtml(ticketid, tcode, subject, img, mimg, days) {
  var ul = getElementsByClassName(document, 'recent-ticket-list')[0];
  var li = document.createElement("li");
  var chatdiv = document.createElement("div");
  chatdiv.className = 'email-chat';
  var chatimg = document.createElement("img");
  chatimg.src = img;
  chatdiv.appendChild(chatimg);
  li.appendChild(chatdiv);
  var codespan = document.createElement("span");
  codespan.className = 'recent-ticket-code';
  codespan.innerText = tcode;
  li.appendChild(codespan);
  var subjectspan = document.createElement("span");
  subjectspan.className = 'recent-ticket-subject';
  subjectspan.innerText = subject;
  li.appendChild(subjectspan);
  var datespan = document.createElement("span");
  datespan.className = 'ticket-date';
  datespan.innerText = days;
  li.appendChild(datespan);
  li.onclick = function(){ window.external.OpenTicket(ticketid)};
  li.onmouseover = function(){ mouseoveroutticketimage(this, mimg); };
  li.onmouseout = function(){ mouseoveroutticketimage(this, img); };
   ul.appendChild(li);
}
function togglerecentloader(val) {
  var par = getElementsByClassName(document, 'recent-ticket-more')[0];
  if (!par) return;
  var load = getElementsByClassName(par, 'more-load')[0];
  if(val ==1){
    load.style.display = 'inline';
  } else {
    load.style.display = 'none';
  }
}
function togglerecentdot(val) {
  var par = getElementsByClassName(document, 'recent-ticket-more')[0];
  if (!par) return;
  var load = getElementsByClassName(par, 'more-dot')[0];
  if (val == 1) {
    load.style.display = 'inline';
  } else {
    load.style.display = 'none';
  }
}
function requestfirstrecenttickets() {
  var par = getElementsByClassName(document, 'recent-ticket-list')[0];
  if (!par) return;
  if (!par.getAttribute("pagecount")) {
    par.setAttribute("pagecount", "1");
    loadmorerecenttickets();
  }
}
function increaserecentticketpagecount() {
  var par = getElementsByClassName(document, 'recent-ticket-list')[0];
  if (!par) return;
  var pagecount = parseInt(par.getAttribute("pagecount"));
  par.setAttribute("pagecount", pagecount + 1);

  var lielements = par.getElementsByTagName("li");
  var loaded = lielements.length;
  var rt = getElementsByClassName(document, 'recent-tickets')[0];
  var tcount = getElementsByClassName(rt, 'ticket-count')[0];
  var total = parseInt(tcount.innerHTML);

  togglerecentloader(0);

  /* Auto-load remaining pages so the whole list lives in the DOM and the
     CSS max-height + overflow-y:auto scrollbar reveals every ticket.
     Guards: stop if the last page added nothing (prevents an infinite
     request loop on a stale count) or if a sane page ceiling is hit. */
  var prevLoaded = parseInt(par.getAttribute("loadedcount") || "0");
  par.setAttribute("loadedcount", loaded);
  if (loaded < total && loaded > prevLoaded && pagecount < 50) {
    togglerecentdot(0);
    loadmorerecenttickets();
    return;
  }
  togglerecentdot(0);
  showticketmore();
}
function loadmorerecenttickets() {
  togglerecentdot(0);
  togglerecentloader(1);
  var par = getElementsByClassName(document, 'recent-ticket-list')[0];
  if (!par) return;
  var pagecount = parseInt(par.getAttribute("pagecount"));
  if(pagecount==1){
    hidesystemdetails();
    hiderecentpages();
  }
  window.external.RequestContactsRecentTickets(pagecount);
}
function scrollticketinfotobottom() {
  var ele = getElementsByClassName(document, 'ticket-info')[0];
  if (ele) {
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
  }
}
function overlapvisitorpanel() {
  var tchats = getElementsByClassName(document, 'ticket-chats')[0];
  var tinfo = getElementsByClassName(document, 'ticket-info')[0];
  //if (tinfo.className.indexOf('open') < 0) return;
  var winwidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;

  var diff = winwidth - tinfo.offsetWidth;
  var img = getElementsByClassName(tinfo, 'fix-setting-arrow')[0];
  if (img.hasAttribute("manual") == false) {
    if (tinfo.className.indexOf('open') < 0) {
      if (diff > 1000) {
        togglevisitorinfobywidth();
      }
      return;
    } else if (diff < 1000) {
      togglevisitorinfobywidth();
      return;
    }
  }
  if (tinfo.className.indexOf('open') < 0) return;

  if (diff < 0) {
    togglevisitorinfo(getElementsByClassName(tinfo, 'fix-setting')[0]);
    return;
  }
  if (diff < 350) {
    togglebodytinfoclass(0);
  } else {
    togglebodytinfoclass(1);
  }
}
function hidesystemdetails() {
  var par = document.getElementById('system-details-info');
  par.style.display = 'none';
}
function addsystemdetails(browserimg, osimg) {
  var par = document.getElementById('system-details-info');
  var ibrowser = getElementsByClassName(par, 'img-browser')[0];
  var ios = getElementsByClassName(par, 'img-os')[0];
  ibrowser.src = browserimg;
  ios.src = osimg;
  par.style.display = 'inline';
}
function hiderecentpages() {
  var par = document.getElementById('recent-pages-info');
  var ul = getElementsByClassName(par, 'recent-pages')[0];
  ul.innerHTML = '';
  par.style.display = 'none';
}
function addrecentpage(visitingurl, displayurl) {
  var par = document.getElementById('recent-pages-info');
  var ul = getElementsByClassName(par, 'recent-pages')[0];
  var li = document.createElement("li");
  li.innerText = displayurl;
  li.setAttribute("title", visitingurl);
  ul.appendChild(li);
  par.style.display = 'inline';
}
]]></js>.Value
    End Function

    ''' <summary>
    ''' Merge popup script. showloadmoreimg takes -1 to hide both loader and info, 1 to show the
    ''' loader, and any other value to show the info text. checkmergeticketcount passes -1 once the
    ''' rows reach totaltickets.
    ''' </summary>
    Private Shared Function GetMergeTicketJS()

        ' savemergeticket must read the checked 'mergecode' radio before hidemergeticketpopup,
        ' because clearing the list removes those radios. With none checked it sends an empty
        ' string. The host gets CloseMergeTicket before SaveMergeTicket.
        Return <js><![CDATA[
function showloadmoreimg(val) {
  var par = document.getElementById('load-more');
  if (!par) return;
  var load = getElementsByClassName(par, 'load')[0];
  var info = getElementsByClassName(par, 'info')[0];
  if (val == -1) {
    load.style.display = 'none';
    info.style.display = 'none';
  } else if (val == 1) {
    load.style.display = 'inline';
    info.style.display = 'none';
  } else {
    load.style.display = 'none';
    info.style.display = 'inline';
  }
}
function addmergeticket(html) {
  var ul = document.getElementById('merge-tickets');

  var li = document.createElement("li");
  li.innerHTML = html;
  ul.appendChild(li);
}
function clearmergetickets() {
  var ul = document.getElementById('merge-tickets');
  ul.innerHTML = '';
}
function showmoremergetickets(ticketcode, contactemail) {
  showloadmoreimg(1);
  window.external.MergeTicket();
}
function showmergeticketpopup() {
  var par = document.getElementById('merge-ticket-popup');
  par.className = 'show';
  window.external.UpdateMergeTicketTitle();
  showloadmoreimg(1);
  window.external.MergeTicket();
}
function mouseoveroutimage(that,nimg){
var imgele = that.getElementsByTagName("img")[0];
 imgele.src = nimg;
}
function mouseoveroutimagetag(that, nimg) {
  that.src = nimg;
}
function hidemergeticketpopup() {
  var par = document.getElementById('merge-ticket-popup');
  par.className = '';
  clearmergetickets();
  window.external.CloseMergeTicket();
}
function updatemergetickettitle(t, d) {
  var par = getElementsByClassName(document, 'tickets-container')[0];
  var title = getElementsByClassName(par, 'ticket-sub-title')[0];
  var description = getElementsByClassName(par, 'title-caption')[0];
  title.innerHTML = t;
  description.innerHTML = d;
}
function checkmergeticketcount(totaltickets) {
  var ul = document.getElementById('merge-tickets');
  var lis = ul.getElementsByTagName("li");
  if (lis.length >= totaltickets) {
    showloadmoreimg(-1);
  }
}
function savemergeticket() {
  var o_radio_group = document.getElementsByName('mergecode');
  var mergevalue='';
  for (var a = 0; a < o_radio_group.length; a++) {
    if (o_radio_group[a].checked) {
      mergevalue = o_radio_group[a].value;
      break;
    }
  }
  hidemergeticketpopup();
  window.external.SaveMergeTicket(mergevalue);
}
             ]]></js>.Value

    End Function

    ''' <summary>
    ''' @-mention script. _atShow is true only while the au_at popup is shown, and _searchVal holds
    ''' the typed name after '@', without the '@'.
    ''' </summary>
    Private Shared Function GetAtOperatorJS()

        ' resetoperatorsearchval scans back from two characters before the caret to the nearest
        ' '@' or space, and a space ends the mention and hides the popup. Example: caret text "hi
        ' @jo" with offset 6 starts at 'j', reaches '@' and stores "j".
        Return <js><![CDATA[
var _atShow = false;
var _searchVal = '';



function deleteselectcontent() {
copydesks();
   if(getselectedtextlength() <=0 ){
    removecharacter();
     return;
  }
  var sel, range;
  if (window.getSelection) {
    sel = window.getSelection();
    if (sel.rangeCount) {
      range = sel.getRangeAt(0);
      range.deleteContents();
       range.insertNode(document.createTextNode(''));
    }
  } else if (document.selection && document.selection.createRange) {
    range = document.selection.createRange();
    range.text = '';
  }
  resizeticketchat();
   focusreplybox();
}
function getCaretPosition(editableDiv) {
  var caretPos =0,
    sel, range;
  if (window.getSelection) {
    sel = window.getSelection();
    if (sel.rangeCount) {
      range = sel.getRangeAt(0);
      if (range.commonAncestorContainer.parentNode == editableDiv) {
        caretPos = range.startOffset;
          }
    }
  } else if (document.selection && document.selection.createRange) {
    range = document.selection.createRange();
        if (range.parentElement() == editableDiv) {
            var tempEl = document.createElement("span");
      editableDiv.insertBefore(tempEl, editableDiv.firstChild);
      var tempRange = range.duplicate();
      tempRange.moveToElementText(tempEl);
      tempRange.setEndPoint("EndToEnd", range);
      caretPos = tempRange.text.length;
          }
  }
    
  return caretPos;
}
function getselectedtext() {
  var txt = '';
  if (window.getSelection) {
    txt = window.getSelection().toString();
  } else if (document.selection && document.selection.createRange) {
    range = document.selection.createRange();
    txt = range.text;
  }
  return txt;
}
function getselectedtextlength() {
  return getselectedtext().length;
}
function getCaretCharOffsetInDiv(element) {
  var caretOffset = 0;
  var caretText = '';
  if (typeof window.getSelection != "undefined") {
    var range = window.getSelection().getRangeAt(0);
    var preCaretRange = range.cloneRange();
    preCaretRange.selectNodeContents(element);
    preCaretRange.setEnd(range.endContainer, range.endOffset);
    caretText = preCaretRange.toString();
    caretOffset = caretText.length;
  }
  else if (typeof document.selection != "undefined" && document.selection.type != "Control") {
    var textRange = document.selection.createRange();
    var preCaretTextRange = document.body.createTextRange();
    preCaretTextRange.moveToElementText(element);
    preCaretTextRange.setEndPoint("EndToEnd", textRange);
    caretText = preCaretTextRange.text;
    caretOffset = caretText.length;
  }
  return { 'caretOffset': caretOffset, 'caretText': caretText };
}
function removecharacter() {
  if (getselectedtextlength() <= 0) {
  var sendbox = document.getElementById("reply-box");
  var str = sendbox.innerText;
  var caret = getCaretCharOffsetInDiv(sendbox);
  var caretpos = caret.caretOffset;
    var part2 = str.substr(caretpos, 1);
  if (part2 === '') {
    return;
  }
  var rangeObj = document.body.createTextRange ();
rangeObj.moveToElementText (sendbox);
// aligns the range to the second character
rangeObj.moveStart ("character", caretpos -1);
rangeObj.collapse (true);
rangeObj.moveEnd ("character", 1);
// deletes the character
rangeObj.select ();
rangeObj.execCommand ('cut');
//  sendbox.innerHTML=replaceAt(str, caretpos, '')
    setCurrentCursorPosition(caretpos);
  }
}
function replaceAt(string, index, replace) {
  return string.substr(0, index) + replace + string.substr(index+1);

}

function setCurrentCursorPosition(chars) {
  if (chars >= 0) {
    if (window.getSelection) {
      var selection = window.getSelection();
      var sendbox = document.getElementById("reply-box");
      range = createRange(sendbox, { count: chars });

      if (range) {
        range.collapse(false);
        selection.removeAllRanges();
        selection.addRange(range);
      }
    }
  }
}
function createRange(node, chars, range) {
  if (!range) {
    range = document.createRange();
    range.selectNode(node);
    range.setStart(node, 0);
  }

  if (chars.count === 0) {
    range.setEnd(node, chars.count);
  } else if (node && chars.count > 0) {
    if (node.nodeType === Node.TEXT_NODE) {
      if (node.textContent.length < chars.count) {
        chars.count -= node.textContent.length;
      } else {
        range.setEnd(node, chars.count);
        chars.count = 0;
      }
    } else {
      for (var lp = 0; lp < node.childNodes.length; lp++) {
        range = createRange(node.childNodes[lp], chars, range);

        if (chars.count === 0) {
          break;
        }
      }
    }
  }

  return range;
}

function insertTextAtCursor(text) {
  var sel, range, html;
  var box = document.getElementById('reply-box');
  var a = document.createElement('a');
  var user=box.innerText;
  if (user.length==1){
   user='@' + text.charAt(0).toUpperCase() + text.slice(1);
   a.innerText =user
  } else{
   user='@' + user.charAt(1).toUpperCase() + user.slice(2);
    a.innerText =user + text;
   }
   
     box.innerHTML='';
     box.focus();
  if (window.getSelection) {
    sel = window.getSelection();
    if (sel.getRangeAt && sel.rangeCount) {
      range = sel.getRangeAt(0);
      range.deleteContents();
      range.insertNode(a);
    }
  } else if (document.selection && document.selection.createRange) {
     document.selection.createRange().text = a.outerHTML ;
  }
}


function deselectalloperators() {
    var pop = document.getElementById('au_at');
    if (!pop) return;
    var acklist = getElementsByClassName(pop, 'popover-list')[0];
    if (!acklist) return;
    var lielements = acklist.getElementsByTagName("li");
    if (lielements.length == 0) return;

    for (var i = 0; i < lielements.length; i++) {
      lielements[i].className = 'popover-item';
    }
}
function selectoperator(li) {
  deselectalloperators();
  li.className = li.className + ' active';
}
function chooseandinsertselectedoperator() {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  var len = lielements.length;
  if (len == 0) return;
    for (var i = 0; i < len ; i++) {
    if (lielements[i].className.indexOf('active') > -1) {
      insertTextAtCursor(lielements[i].innerText.toLowerCase().replace(_searchVal.toLowerCase(), ''));
      hideoperator(pop);
      return;
    }
  }
}
function chooseselectedoperator(li) {
   deselectalloperators();
  li.className = li.className + ' active';
   chooseandinsertselectedoperator();
  }
function selectfirstoperator() {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  var len = lielements.length;
  if (len == 0) return;

  for (var i = 0; i < len ; i++) {
    if (lielements[i].style.display != 'none') {
      selectoperator(lielements[i]);
      return;
    }
  }
}
function selectlastoperator() {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  var len = lielements.length;
  if (len == 0) return;

  for (var i = len-1; i >= 0 ; i--) {
    if (lielements[i].style.display != 'none') {
      selectoperator(lielements[i]);
      return;
    }
  }
}
function moveupoperator() {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  var len = lielements.length;
  if (len == 0) return;

  for (var i = 0; i < len ; i++) {
    if (lielements[i].className.indexOf('active') > -1) {
      for (var j = i-1; j >= 0 ; j--) {
        if (lielements[j].style.display != 'none') {
          selectoperator(lielements[j]);
          lielements[j].scrollIntoView(false);
          return;
        }
      }
    }
  }
  selectlastoperator();
}
function movedownoperator() {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  var len = lielements.length;
  if (len == 0) return;

  for (var i = 0; i < len ; i++) {
    if (lielements[i].className.indexOf('active') > -1) {
      for (var j = i+1; j < len ; j++) {
        if (lielements[j].style.display != 'none') {
          selectoperator(lielements[j]);
          lielements[j].scrollIntoView(false);
          return;
        }
      }
    }
  }
  selectfirstoperator();
}
function checkatavailable() {
  var sendbox = document.getElementById("reply-box");
  var caret = getCaretCharOffsetInDiv(sendbox);
  var caretpos = caret.caretOffset;
  var carettext = caret.caretText;
  var atexists =false;

  for (var i = carettext.length - 1; i >= 0; i--) {
    if (carettext[i] == '@') {
      atexists = true;
    } else if (carettext[i] == ' ') {
      if (atexists == false) {
        hideoperator(document.getElementById('au_at'));
      }
      return;
    }
  }
}
function showtypingoperators() {
  var sendbox = document.getElementById("reply-box");
  var caret = getCaretCharOffsetInDiv(sendbox);
  var caretpos = caret.caretOffset;
  var carettext = caret.caretText;
  var prevchar = carettext.substring(carettext.length, carettext.length-1);

  var pop = document.getElementById('au_at');
  if (!pop) return;

  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  for (var i = 0; i < lielements.length; i++) {
    lielements[i].setAttribute("onclick", "javascript: chooseselectedoperator(this);");
    }
  if (lielements.length == 0) return;
  var popover = getElementsByClassName(pop, 'popover-content')[0];
  if (pop.offsetHeight > 200) {
    if (popover) {
      popover.style.height = '200px';
      if (popover.scrollHeight > popover.clientHeight) {
      }
    }
  }
  resetoperators();
  showoperator(pop);
  adjustoperatorposition(pop);
  selectfirstoperator();
  _atShow = true;
}
function showoperator(pop) {
  pop.style.display = 'block';
}
function hideoperator(pop) {
  pop.style.display = 'none';
  clearoperatorsearchvalue();
  _atShow = false;
}
function clearoperatorsearchvalue() {
  _searchVal = '';
}
function adjustoperatorposition(pop) {
  var popwidth = pop.offsetWidth;
  var popheight = pop.offsetHeight;
  pop.style.top = ((popheight - 25) * -1) + 'px';
  pop.style.left = '20px';
}
function resetoperators() {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  if (lielements.length == 0) return;

  for (var i = 0; i < lielements.length; i++) {
      lielements[i].style.display = 'block';
  }
}
function searchoperator(searchval) {
  var pop = document.getElementById('au_at');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName("li");
  if (lielements.length == 0) return;
  var ismatched=false;

  searchval = searchval.toUpperCase();
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].innerText.toUpperCase().indexOf(searchval) ==0) {
      lielements[i].style.display = 'block';
      ismatched = true;
    } else {
      lielements[i].style.display = 'none';
    }
  }
  if (ismatched) {
    showoperator(pop);
    adjustoperatorposition(pop);
    selectfirstoperator();
  } else {
    hideoperator(pop);
  }
}
function resetoperatorsearchval() {
  var pop = document.getElementById('au_at');
  var sendbox = document.getElementById("reply-box");
  var boxval = sendbox.innerText;
  var searchval = '';
  var atmatched = false;
  var caret = getCaretCharOffsetInDiv(sendbox);
  var caretpos;

  caretpos = caret.caretOffset;
  boxval = caret.caretText;
      
  for (var i = caretpos-2; i >= 0 ; i--) {
    searchval = boxval[i] + searchval;
    if (boxval[i] == '@') {
      _searchVal = searchval; //.replace('@', '');
      break;
    } else if (boxval[i] == ' ') {
        clearoperatorsearchvalue();
        hideoperator(pop);
      break;
    }
  }
  if (_searchVal == '' || searchval == '') {
    hideoperator(pop);
    return false;
  }
  _searchVal = _searchVal.replace('@', '');
  return true;
}
             ]]></js>.Value

    End Function


End Class
