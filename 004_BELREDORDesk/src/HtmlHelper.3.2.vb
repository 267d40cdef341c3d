Partial Public Class HtmlHelper

  ''' <summary>
  ''' Returns the JavaScript for the ticket view as one string. The host object behind
  ''' window.external must expose every method the script calls: ChangeStatus, OnScroll,
  ''' MoveToNextTab, undoreplybox, ticketselectionchange, SendMessage (the button's ttype attribute
  ''' plus the reply-box HTML), OpenAttachment, ChangeDepartment, ChangeSubDepartment,
  ''' ChangeProduct, SaveSignature, ChangeAssignee, AssignCannedResponse, SetLastManualSelectedTab
  ''' and SendSubjectEdit (the subject text plus the ticketid attribute). The page markup must
  ''' follow the id prefixes the script builds: 'm_', 'n_', 'au_', 'seen_', 's_', 'o_', 'prevmsg_',
  ''' 'f_' and 'df_' followed by a key, and 'reply-tab-' followed by E, N, C or F. Renaming any of
  ''' these on one side breaks the other without any error.
  ''' </summary>
  Private Shared Function GetMainJS() As String
    ' This runs on every call, before the script text is assembled.
    EmbedImageToSourcePath(My.Resources.trash_blue, "trash_bl.png", True)
    ' The XElement only collects pieces of text. Its name is never part of the output.
    Dim sb As New XElement("js")
    ' These globals must come before the functions because the functions read them. copydesk is
    ' the undo stack of reply-box HTML snapshots, pushed by copydesks on keystrokes and pastes.
    ' editsub is true while the subject is in edit mode. editsubclick is true while the pointer is
    ' over the subject in edit mode, and while it is true, losing focus does not commit the edit.
    ' Pressing Enter in the subject clears editsubclick first so that the edit is sent.
    sb.Add("
                    var copydesk =[];
                    var editsub =false;
                    var editsubclick =false;
                        ")
    ' Wrapping the script in XCData keeps characters such as <, > and & literal, so tests like i <
    ' lis.length come back unchanged when Value reads the text. Inside this VB literal each
    ' doubled quote becomes one double quote in the script. Loading the script replaces
    ' window.onclick: a click outside the listed dropdown, popover, search, follower, tag and
    ' settings classes hides every popover and open settings dropdown. getlastreplies starts at
    ' the message count minus count, clamped at zero, so with 5 messages and count 3 it returns
    ' messages 3 to 5 as Agent or Customer lines.
    sb.Add(New XCData("
function togglereplycontainer(display) {
  var x =  getElementsByClassName(document, 'reply-container')[0];
  var c =  getElementsByClassName(document, 'ticket-chats')[0];
  if(x){
    if (display === ""1"") {
        x.style.display = ""block"";
        c.style.bottom=142;
    } else {
        x.style.display = ""none"";
        c.style.bottom=12;
    }
  }
}
function addheader(html) {
  var par = getElementsByClassName(document, 'ticket-header-fixed')[0];
  if(par){
    par.innerHTML = html;
  }
}
function addsubject(html) {
  var par = getElementsByClassName(document, 'subject')[0];
  if(par){
    par.innerHTML = html;
  }
}
function appendmsg(html) {
  var par = getElementsByClassName(document, 'ticket-chats')[0];
 if(par){
    par.innerHTML += html;
    scrolltobottom();
    adjustsplitterheight();
  }
}
function displaysubdepartment(html) {
  var par = document.getElementById('my-department');
 if(par){
   par.insertAdjacentHTML('afterend', html);
  }
}
function removesubdepartment() {
  var par = getElementsByClassName(document, 'sub-department')[0];
 if (par){
    par.remove();
  }
}
function inserthtml(html) {
  var par = getElementsByClassName(document, 'ticket-chats')[0];
  if (par) {
    par.innerHTML = html + par.innerHTML;
  }
}
function deletemessage(messageid) {
  var par = document.getElementById('m_' + messageid);
  if (!par) return;
  par.remove();
  par = document.getElementById('n_' + messageid); //name
  if (!par) return;
  par.remove();
}
function cleareditmessage(mid) {
  var par = document.getElementById('m_' + mid);
  if (!par) { return; }
  par.removeAttribute(""cedit"");
  var unsentemail = getElementsByClassName(par, 'unsentEmail')[0];
  if(unsentemail){
    unsentemail.style.display='none';
  }
  var sentemail = getElementsByClassName(par, 'sentEmail')[0];
  if(sentemail){
    sentemail.style.display='';
  }
}
function clearmsg() {
  var par = getElementsByClassName(document, 'ticket-chats')[0];
  if(par){
    par.innerHTML = '';
  }
  par = getElementsByClassName(document, 'ticket-header-fixed')[0];
  if(par){
    par.innerHTML = '';
  }
  clearcontacttags();
  clearmergetickets();
}
function getlastmessageid() {
  var divs = getElementsByClassName(document, 'message');
  if (divs.length <= 0) return;
  var dv = divs[divs.length-1];
  return dv.id.replace('m_','');
}

function scrolltoelement(id){
  var ele =document.getElementById(id);
  if(ele){
      ele.scrollIntoView();
  }
}

function scrolltobottom() {
  var ele = getElementsByClassName(document, 'ticket-chats')[0];
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
    setoverflowchatpanel(ele);
  }
}
function setoverflowchatpanel(ele) {
  if (!ele) return;
  if (ele.scrollHeight > ele.clientHeight) {
    if (ele.style.overflowY.toLowerCase() != 'scroll') {
      ele.style.overflowY = 'scroll';
    }
  } else {
    if (ele.style.overflowY.toLowerCase() != 'auto') {
      ele.style.overflowY = 'auto';
    }
  }
}
function showsettingspopup() {
  var dropdown = document.getElementById(""setting-dropdown""); //.classList.toggle(""show"");
  if (dropdown.className.indexOf('show') > -1) {
    dropdown.className = dropdown.className.replace('show', '');
  } else {
    dropdown.className = dropdown.className + ' show';
  }
}
function showackusers(mid, adjusttop) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName(""li"");
  if (lielements.length == 0) return;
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
  var arrowtop = ""50%"";
  var poparrow = getElementsByClassName(pop, 'arrow')[0];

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
      if (openDropdown.classList.contains('show')) {
                    openDropdown.classList.remove('show');
      }
    }
}
function updatevisitorstatus(statusclass) {
  var par = getElementsByClassName(document, 'ticket-header-fixed')[0];
  if (par) {
    var ustatus = getElementsByClassName(par, 'ustatus')[0];
    if (ustatus) {
      ustatus.className = 'ustatus ' + statusclass;
    }
  }
  updatestatusinticketinfo(statusclass);
}
function updatestatusandsubmit(newstatusdesc, newstatus, classname) {
  updatestatus(newstatusdesc, classname);
  window.external.ChangeStatus(newstatus);
}
function updatestatus(newstatus, classname) {
  var par = getElementsByClassName(document, 'dropdown-status')[0];
  if (par) {
    par.innerHTML = newstatus + ' <span class=""caret""></span>';
    var oldclass=par.className;
    oldclass=oldclass.replace(""btn-open"", """");
    oldclass=oldclass.replace(""btn-pending"", """");
    oldclass=oldclass.replace(""btn-progress"", """");
    oldclass=oldclass.replace(""btn-spam"", """");
    oldclass=oldclass.replace(""btn-trash"", """");
    oldclass=oldclass.replace(""btn-closed"", """");
    par.className=oldclass + ' ' + classname;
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
function showprevmsgloaderonly(pageno) {
  var par = document.getElementById('prevmsg_' + pageno);
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'inline';
  getElementsByClassName(par, 'info')[0].style.visibility ='hidden';
}
function showprevmsgloader(pageno) {
  var par = document.getElementById('prevmsg_' + pageno);
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'inline';
  getElementsByClassName(par, 'info')[0].style.display = 'none';
}
function hideprevmsgloader(pageno) {
  var par = document.getElementById('prevmsg_' + pageno);
  if (!par) return;
  getElementsByClassName(par, 'load')[0].style.display = 'none';
  getElementsByClassName(par, 'info')[0].style.display = 'none';
}
function clickprevmsg(pageno){
  var par = document.getElementById('prevmsg_' + pageno);
  if(par){
    var spn = getElementsByClassName(par,'info')[0];
    if (spn.style.display != 'none'){
      spn.click();
    }
  }
}
function autoclickprevmsg(pageno){
var ele =  getElementsByClassName(document, 'ticket-chats')[0]
  if (ele.scrollHeight <= ele.clientHeight) {
 var par = document.getElementById('prevmsg_' + pageno);
  if(par){
    var spn = getElementsByClassName(par,'info')[0];
    if (spn.style.display != 'none'){
      spn.click();
    }
  }
  }
}

function onscrollwindow(event) {
  if(!event) return;
  if(!event.target) return;
  var that = event.target;
  var hasVScroll = false;
  if (that.clientHeight > 0) {
    hasVScroll = that.scrollHeight > that.clientHeight;
  }
  if (detectIE() == 7) { //version 7
    hasVScroll = that.scrollHeight > that.clientHeight;
  }
  //alert(document.documentElement.clientHeight + ',' + document.body.scrollHeight);
  //alert(hasVScroll);
  if (hasVScroll == false) return;
  window.external.OnScroll();
};
function setbodyclassname(classname){
/*  var ieversion = msieversion();
   if (ieversion > 0 && ieversion <= 9 && classname != '') {
    classname += ' ' + classname + 'ie9';
      }*/
   document.body.className =classname;
}
function setScrollListener(){
  var panelbody = getElementsByClassName(document.body, ""ticket-chats"")[0];
  if (panelbody) { 
      panelbody.onscroll = onscrollwindow;
  }
  setreplyboxmaxheight();
  //splitterinit();
  splitterinit(document.getElementById('reply-splitter'),
      document.getElementById('ticket-chats'), document.getElementById('reply-box'),
      document.getElementById('reply-attachemnt'),document.getElementById('signature'), null, 'horizontal','');

  splitterinit(document.getElementById('tinfo-splitter'),
      document.getElementById('ticket-chats'),
      document.getElementById('ticket-info'),
      getElementsByClassName(document, 'ticket-header-fixed')[0],
      getElementsByClassName(document, 'subject')[0],
      getElementsByClassName(document, 'reply-container')[0],
      'vertical', 'fixed');

}
function addfile(key, html) {
  var ul = document.getElementById('f_' + key);
  var li = document.createElement(""li"");
  li.setAttribute(""class"", ""thumb"");
  li.innerHTML = html;
  ul.appendChild(li);
  
  var par = document.getElementById('df_' + key);
  if(!par) return;
  par.style.display='block';
  var dcaption = getElementsByClassName(par, 'download-link')[0];
  var dcount = getElementsByClassName(par, 'download-count')[0];
  var lilen = ul.getElementsByTagName(""li"").length;
  if(lilen == 1){
    dcaption.innerHTML = 'Download';
  }else{
    dcaption.innerHTML = 'Download All';
  }
  dcount.innerHTML = lilen + ' attachments';
  //acklist.insertBefore(li, acklist.firstChild);
}
function assignassignee(operatorid, firstcharacter) {
  var par = getElementsByClassName(document, 'ticket-header-status')[0];
  if (!par) return;
  var assignee = getElementsByClassName(par, 'assignee-name')[0];
  assignee.innerHTML = firstcharacter;
  var dv = document.getElementById('au_assignee');
  var ul = getElementsByClassName(dv, 'popover-list')[0];
 
  var lis = ul.getElementsByTagName(""li"");
  for (i = 0; i < lis.length; i++) {
      lis[i].className = 'popover-item';
  }
  var li = document.getElementById('o_' + operatorid);
  li.className = 'popover-item active';
}


//Bottom Panel Js
function selectallcontent() {
  var box = document.getElementById('reply-box');
  var sel, range;
  if (window.getSelection && document.createRange) {
    range = document.createRange();
    range.selectNodeContents(box);
    sel = window.getSelection();
    sel.removeAllRanges();
    sel.addRange(range);
  } else if (document.body.createTextRange) {
    range = document.body.createTextRange();
    range.moveToElementText(box);
    range.select();
  }
}
function isfocusreplybox() {
   var box = document.getElementById('reply-box');
   if (box === document.activeElement) {
     return true;
   }else{
     return false;
   }
}
function focusreplybox() {
  var box = document.getElementById('reply-box');
  box.focus();
}
function copydesks()
{
var box = document.getElementById('reply-box');
copydesk[copydesk.length]=box.innerHTML;
}
function checkmessageexists()
{
  var box = document.getElementById('reply-box');
  if (box.innerText ==''){
  return false;
  }
  return true;
}

function undodesk()
{
  var i=1;
 
  var box = document.getElementById('reply-box');
  if (copydesk.length>0 &&  typeof copydesk[copydesk.length-1] != ""undefined"") {
    if (box.innerHTML== copydesk[copydesk.length-1]    ){
        if ( typeof copydesk[copydesk.length-2] != ""undefined""){
        box.innerHTML =copydesk[copydesk.length-2];
        copydesk.splice(copydesk.length-1 ,1);
        }else{
        box.innerHTML ='';
        copydesk = [];
        }
        return;
    }
  box.innerHTML =copydesk[copydesk.length-1];
  copydesk.splice(copydesk.length-1 ,1);
  }else{
  box.innerHTML ='';
  copydesk = [];
 
  }

     setTimeout(function () {
      setEndOfContenteditable(box);
    }, 2); //for animation chat

 
}
function setEndOfContenteditable(elem) {
    let sel = window.getSelection();
    sel.selectAllChildren(elem);
    sel.collapseToEnd();
}
function ticketselectionchange(that) {
window.external.ticketselectionchange();
}

function onreplykeydown(that, eve) {
    var keypressed = eve.keyCode || eve.which;

  if (eve.ctrlKey) {
     if (keypressed ==9){
  window.external.MoveToNextTab();
  return;
  }
     if (keypressed == 90){ // z key
      window.external.undoreplybox();
       undodesk();
        return false;
      }
  }
       switch (keypressed) {
            case 8://backspace
        if (_atShow) {
          if (resetoperatorsearchval()) {
            searchoperator(_searchVal);
          }
          }else{
              copydesks();
        }
        break;
      case 27: //escape
        if (_atShow) {
          hideoperator(document.getElementById('au_at'));
        }
        break;
      case 38: //up arrow
        if (_atShow) {
          eve.preventDefault();
          moveupoperator();
          return false;
        }
        break;
      case 40:  //down arrow
        if (_atShow) {
          eve.preventDefault();
          movedownoperator();
          return false;
        }
        break;
      case 46://delete
          copydesks();
        timercallresizeticketchat();
        break;
    }
    
}
function onreplykeypress(that, eve) {
  var keypressed = eve.keyCode || eve.which;
   if (eve.ctrlKey) {
     switch (keypressed) {
    case 9: //tab
      case 13: //enter
      case 10: //enter (ie)
	        var dv = document.createElement('div');
        dv.innerHTML = '\u00a0';
        var sel = window.getSelection();
        if (sel.getRangeAt && sel.rangeCount) {
          var range = sel.getRangeAt(0);

          var preCaretRange = range.cloneRange();
          preCaretRange.selectNodeContents(that);
          preCaretRange.setEnd(range.endContainer, range.endOffset);

          var caretOffset = preCaretRange.toString().length; //current position
          var content = that.textContent;

          range.deleteContents();
          if (content.substring(caretOffset).trim() == '') {
            that.appendChild(dv);
          } else {
            range.insertNode(dv);
          }
          range.setStart(dv, 0);
          range.collapse(true);
          sel.removeAllRanges();
          sel.addRange(range);
          dv.scrollIntoView(false);
          dv.focus();
        }
        timercallresizeticketchat();
        break;
      case 118: //ctrl+v
      case 120: //ctrl+x
      case 122: //ctrl+z
        timercallresizeticketchat();
        break;
    }
	} else if   (eve.shiftKey) {
	 switch (keypressed) {
      case 13: //enter
      case 10: //enter (ie)
	        break;
			}
	 
  } else {
    copydesks();
    switch (true)  {
      case (keypressed > 96 && keypressed < 123): //a to z
          case (keypressed > 64 && keypressed < 91): //A to Z
            if (_atShow) {
              _searchVal = _searchVal + String.fromCharCode(keypressed);
              searchoperator(_searchVal);
            } else {
              _searchVal = '';
            }
            break;
      case keypressed ==13:
        if (_atShow) {
            chooseandinsertselectedoperator();
            return false;
        }
        if (ischattab()) {
          var btn = document.getElementById('btn-chat');
          sendmsg(btn);
          return false;
        }
          if (isfacebooktab()) {
          var btn = document.getElementById('btn-facebook');
          sendmsg(btn);
          return false;
        }
        timercallresizeticketchat();
        break;
      case keypressed ==8://backspace
        resetoperatorsearchval();
        break;
      case keypressed == 32://space
        if (_atShow) {
          chooseandinsertselectedoperator();
          return false;
        }
        break;
      case keypressed ==46://delete
         copydesks();
        timercallresizeticketchat();
        break;
      case keypressed ==64: //@
        if (isnotestab() == false) return true;
        showtypingoperators(""at"");
        break;
    }
  }

  return true;
}

function pasteHtmlAtCaret(html) {
  var sel, range;
  if (window.getSelection) {
    // IE9 and non-IE
    sel = window.getSelection();
    if (sel.getRangeAt && sel.rangeCount) {
      range = sel.getRangeAt(0);
      range.deleteContents();

      // Range.createContextualFragment() would be useful here but is
      // non-standard and not supported in all browsers (IE9, for one)
      var el = document.createElement(""div"");
      //el.innerHTML = html;
      el.innerText = html;
         var frag = document.createDocumentFragment(), node, lastNode;
      while ((node = el.firstChild)) {
        lastNode = frag.appendChild(node);
      }
      range.insertNode(frag);

      // Preserve the selection
      if (lastNode) {
        range = range.cloneRange();
        range.setStartAfter(lastNode);
        range.collapse(true);
        sel.removeAllRanges();
        sel.addRange(range);
      }
    }
  } else if (document.selection && document.selection.type != ""Control"") {
    // IE < 9
    document.selection.createRange().pasteHTML(html);
  }
  copydesks();
  resizeticketchat();

}
function unselectallreplytab() {
  var ul = getElementsByClassName(document, 'reply-tabs')[0];
  var lis = ul.getElementsByTagName('li');
  var li;
  for (var i = 0; i < lis.length; i++) {
    li = lis[i];
    if (li.className == 'disabled' ||  li.className == 'hidee') continue;
    li.className = '';
  }
}
function getselectedtab() {
  var ul = getElementsByClassName(document, 'reply-tabs')[0];
  var lis = ul.getElementsByTagName('li');
  var li;

  for (var i = 0; i < lis.length; i++) {
    li = lis[i];
    if (li.className.indexOf('active') >= 0) {
      return li.id.replace('reply-tab-','');
    }
  }
}
function selectreplytab(tab, isfocus, ismanualselect) {
  var li = document.getElementById('reply-tab-' + tab);
  if (li.className == 'disabled'  ||  li.className == 'hidee') return;
  unselectallreplytab();
  li.className = 'active';

  var box = document.getElementById('reply-box');
  box.className = box.className.replace(""reply-notes"", """");
  if (tab == 'N') {
    box.className += ' reply-notes';
  }
  if(isfocus!='0'){
      box.focus();
  }

  hideallreplybuttons();
  var par = getElementsByClassName(document, 'reply-send')[0];
  var replybutton = getElementsByClassName(document, 'btn-reply-' + tab)[0];
  replybutton.style.display = 'block';
  var sign = document.getElementById('signature');
  var signicon = document.getElementById('signature-icon');
  if (sign) {
    if (tab == 'E') {
      sign.className = '';
      signicon.className = '';
    } else {
      sign.className = 'hide';
      signicon.className = 'hide';
    }
    adjustsplitterheight();
  }
  if(ismanualselect == ""1""){
    window.external.SetLastManualSelectedTab(tab);
  }
}
function isemailreplytab() {
  var li = document.getElementById('reply-tab-E');
  if (li.className == 'active') {
    return true;
  } else {
    return false;
  }
}
function ischattab() {
  var li = document.getElementById('reply-tab-C');
  if (li.className == 'active') {
    return true;
  } else {
    return false;
  }
}
// Removes every descendant of `node` whose class matches `classname`.
function stripbyclass(node, classname) {
  var els = getElementsByClassName(node, classname);
  for (var i = 0; i < els.length; i++) {
    if (els[i].parentNode) { els[i].parentNode.removeChild(els[i]); }
  }
}
// Returns the last `count` thread messages as a labelled transcript
// (Customer/Agent), newest last. Only the typed text is included - the
// seen-by / sent indicators, tooltips (reader names + times), ""View as HTML""
// dots and attachments are stripped so the LLM gets clean context.
function getlastreplies(count) {
  var container = document.getElementById('ticket-chats');
  if (!container) return '';
  var nodes = getElementsByClassName(container, 'message');
  var msgs = [];
  for (var i = 0; i < nodes.length; i++) {
    var cn = ' ' + nodes[i].className + ' ';
    if (cn.indexOf(' my-message ') > -1 || cn.indexOf(' other-message ') > -1) {
      msgs.push(nodes[i]);
    }
  }
  var lines = [];
  var holder = document.createElement('div');
  holder.style.display = 'none';
  container.appendChild(holder);
  var start = msgs.length - count;
  if (start < 0) { start = 0; }
  for (var j = start; j < msgs.length; j++) {
    var el = msgs[j];
    var who = ((' ' + el.className + ' ').indexOf(' my-message ') > -1) ? 'Agent' : 'Customer';
    var clone = el.cloneNode(true);
    clone.removeAttribute('id');
    stripbyclass(clone, 'tooltip');
    stripbyclass(clone, 'seenText');
    stripbyclass(clone, 'sentEmail');
    stripbyclass(clone, 'unsentEmail');
    stripbyclass(clone, 'viewhtml-box');
    stripbyclass(clone, 'file-attachment');
    // Attach to a hidden holder so innerText is computed reliably in the IE control.
    holder.appendChild(clone);
    var text = (clone.innerText || clone.textContent || '');
    holder.removeChild(clone);
    text = text.replace(/\s+/g, ' ');
    text = text.replace(/^\s+|\s+$/g, '');
    if (text != '') { lines.push(who + ': ' + text); }
  }
  container.removeChild(holder);
  return lines.join('\n');
}
function isfacebooktab() {
  var li = document.getElementById('reply-tab-F');
  if (li.className == 'active') {
    return true;
  } else {
    return false;
  }
}
function hideallreplybuttons() {
  var par = getElementsByClassName(document, 'reply-send')[0];
  var buttons = getElementsByClassName(par, 'btn-reply');
  var button;

  for (var i = 0; i < buttons.length; i++) {
    button = buttons[i];
    button.style.display = 'none';
  }
}

function enablerepltab(type, val) {
  var li = document.getElementById('reply-tab-' + type);
  if (val == 1) {
  //  li.className = '';
		li.className = li.className.replace(/disabled/g, '');
  } else {
    li.className = 'disabled';
  }
}
function mouseoveroutbackimage(that,nimg){
 that.style.backgroundImage= 'url(' + nimg +')';
}
function mouseoveroutarrowimage(that,limg,rimg,st){

if (st=='O'){
    if (that.src.indexOf('arrow-r-active1.png') > -1) {
    that.src = rimg;
    }else{
       that.src = limg;
    }
}else{
    if (that.src.indexOf('arrow-r-active1.png') > -1 ||  that.src.indexOf('arrow-l-active1.png') > -1){
    return;
    }
    if (that.src.indexOf('arrow-r-activeb.png') > -1) {
    that.src = rimg;
    }else{
    that.src = limg;
    }
}
}
function mouseoverouteditimage(that,nimg){
if ( editsub == false ) {
 that.src = nimg;
 }
}

function subjectkeypress(that,event){
 if (event.keyCode === 13 || event.key === ""Enter"") {
      // Prevent the default behavior (inserting a newline)
      event.preventDefault();
       editsubclick=false;
       onFocusOutSubject();
      }
}
function mouseoversubject() {
 var editableDiv = document.getElementById('ticket-subject');
 if (editableDiv.contentEditable.toLowerCase() === 'true') {
 editsubclick = true;
 }
 var editableDiv = document.getElementById('ticket-subject');
 if (editableDiv.contentEditable.toLowerCase() === 'false') {
   var editableimg = document.getElementById('edit_subject');
  editableimg.style.opacity = 1;
  }
 }
 function ChangeSubjectTicketID(ticketid) {
 var editableDiv = document.getElementById('ticket-subject');
 if (editableDiv) {
 editableDiv.setAttribute('ticketid',ticketid);
 }
 }
function mouseovereditsubjimg(that) {
 var editableDiv = document.getElementById('ticket-subject');
 if (editableDiv.contentEditable.toLowerCase() === 'false') {
   var editableimg = document.getElementById('edit_subject');
   editableimg.style.opacity = 1;
   }
 }
 function hideeditsubjectimg(){
   var editableimg = document.getElementById('edit_subject');
   editableimg.style.opacity = 0;
 }
 function mouseouteditsubjimg(that) {
   var editableimg = document.getElementById('edit_subject');
   editableimg.style.opacity = 0;
 }
function mouseoutsubject(that) {
  var editableDiv = document.getElementById('ticket-subject');
 if (editableDiv.contentEditable.toLowerCase() === 'true') {
 editsubclick = false;
 }
 var editableimg = document.getElementById('edit_subject');
   editableimg.style.opacity = 0;
 
 }
 
function onFocusOutSubject() {
  if (editsubclick == false ){ 
  var editableDiv = document.getElementById('ticket-subject');
   editableDiv.contentEditable = 'false';
  editableDiv.classList.remove('subject-border');
  editsub=false;
  editsubclick = false;
  var editableDiv = document.getElementById('ticket-subject');
  var tid = editableDiv.getAttribute('ticketid');
  window.external.SendSubjectEdit(editableDiv.innerText,tid);
  }
}

 function EditSubject() {
     var editableDiv = document.getElementById('ticket-subject');
    // Toggle contenteditable attribute
    editableDiv.contentEditable = 'true';
    // Set focus if contenteditable is true
    if (editableDiv.contentEditable.toLowerCase() === 'true') {
      editsub=true;
      var editableimg = document.getElementById('edit_subject');
      editableimg.style.opacity = 0;
      editableDiv.classList.add('subject-border');
      editableDiv.focus();
      moveCursorToEnd();
    }
  }

  function moveCursorToEnd() {
    var editableDiv = document.getElementById('ticket-subject');
    // Move the cursor to the end
    var range = document.createRange();
    var selection = window.getSelection();
    range.selectNodeContents(editableDiv);
    range.collapse(false);
    selection.removeAllRanges();
    selection.addRange(range);
    // Set focus to the div
    editableDiv.focus();
  }
function mouseovereditimg(that,nimg){
 that.src = nimg;
  }
function mouseouteditimg(that,nimg){
 that.src = nimg;
}
function mouseoveroutimage(that,nimg){
var imgele = that.getElementsByTagName(""img"")[0];
 imgele.src = nimg;
}
function hiderepltab(type, val) {
  var li = document.getElementById('reply-tab-' + type);
  if (val == 1) {
    li.className = 'showw';
  } else {
    li.className = 'hidee';
  }
}
function changeticketstatus(status) {
  var btn = document.getElementById('btn-status');
  btn.innerHTML = status;
}
function getbuttonstatus() {
  var btn = document.getElementById('btn-status');
  return btn.innerHTML;
}
function onreplyboxdblclick(that){
document.execCommand('selectAll',false,null);
focusreplybox();
}
function assignmessage(msg) {
  var box = document.getElementById('reply-box');
  if(box.innerText==''){
    box.innerHTML = msg;
  }else{
    box.innerHTML += msg;
  }
  resizeticketchat();
}
function clearmsgbox() {
  var box = document.getElementById('reply-box');
  box.innerHTML = '';
  resizeticketchat();
}
function havemessageinbox() {
  var box = document.getElementById('reply-box');
  if( box.innerText != ''){
		return true;
	}else{
		return false;
	}
}
function changestatusandsendmsg(that) {
  changeticketstatus(that.innerText);
  var btn = document.getElementById('btn-status');
  sendmsg(btn);
}
function resizeticketchat(from) {
  var chatcontainer = document.getElementById('ticket-chats');
  var replycontainer = getElementsByClassName(document, 'reply-container')[0];
  chatcontainer.style.bottom = replycontainer.offsetHeight + 'px';
  adjustsplitterheight();
  if (from != 'setreplyboxmaxheight') {
    //setreplyboxmaxheight('resizeticketchat');
  }
}
function getSelectedMsgTicketChat() {
  var par = document.getElementsByClassName('ticket-chats')[0];
  if (par) {
    var selection = window.getSelection();
    if (selection.rangeCount > 0) {
      return selection.toString(); // Returns the selected text
    }
  }
  return ''; // Return empty string if nothing is selected
}

function setreplyboxmaxheight(from) {
  var chatbox = document.getElementById('ticket-chats');
  var sendbox = document.getElementById('reply-box');
  var maxHeight = parseInt(chatbox.offsetHeight / 2) ;

  //chatbox.style.height = 'auto';
	adjustsplitterheight();
  if (sendbox.style.height == '') {
    sendbox.style.maxHeight = maxHeight  + 'px';
  } else {
    if (sendbox.offsetHeight > maxHeight) {
      sendbox.style.maxHeight = sendbox.style.height;
    } else {
      sendbox.style.maxHeight = maxHeight + 'px';
      //sendbox.style.height = 'auto';
    }
  }
  if (from != 'resizeticketchat') {
    //resizeticketchat('setreplyboxmaxheight');
  }
  overlapvisitorpanel();
}
function timercallresizeticketchat() {
  setTimeout(function () { resizeticketchat() }, 10);
}
function sendmsg(that) {
  var box = document.getElementById('reply-box');
  window.external.SendMessage(that.getAttribute('ttype'), box.innerHTML);
}
function openattachment() {
  window.external.OpenAttachment();
}
function showattachment() {
  var ul = getElementsByClassName(document, 'reply-attachemnt-list')[0];
  var lis = ul.getElementsByTagName('li');
  if (lis.length > 0) {
    ul.style.display = 'block';
  } else {
    ul.style.display = 'none';
  }
  focusreplybox();
  resizeticketchat();
  adjustsplitterheight();
}
var TYPING_TIMEOUT = 0;
var OPERATOR_TYPING_MSG = '';
function showtypingmessage(msg, isoperator) {
  var typebox = document.getElementById('reply-typing-box');
  typebox.innerHTML = msg;
  clearTimeout(TYPING_TIMEOUT);
  if (isoperator == 1) {
    OPERATOR_TYPING_MSG = msg;
    return;
  }
  TYPING_TIMEOUT = setTimeout(function () {
    cleartypingmessage();
  }, 3000);
}
function gettypingmessage() {
  var typebox = document.getElementById('reply-typing-box');
    return typebox.innerText;
}

function clearoperatortypingmessage() {
  OPERATOR_TYPING_MSG = '';
  cleartypingmessage();
}
function cleartypingmessage() {
  var typebox = document.getElementById('reply-typing-box');
  if (OPERATOR_TYPING_MSG != '') {
    typebox.innerHTML = OPERATOR_TYPING_MSG;
  }else{
    typebox.innerHTML = '';
  }
}
var CONN_STATUS_TIMEOUT;
function showconnectionalert(msg, statusclass) {
  var status = getElementsByClassName(document, 'server-status')[0];
  if (!status) return;
  status.className = status.className.replace('alert', '');
  status.className = status.className.replace('waiting', '');
  status.className = status.className.replace('success', '');
  status.className = status.className + ' ' + statusclass;

  status.className = status.className.replace('hide', '');
  status.className = status.className.replace('show', '');

  status.className = status.className + ' show';
  status.innerHTML = msg;
  clearTimeout(CONN_STATUS_TIMEOUT);
  CONN_STATUS_TIMEOUT = setTimeout(function () {
    status.className = status.className.replace('show', '');
    status.className = status.className + ' hide';
  }, 5000);
}
function seenusersexists(msgid) {
  var par = document.getElementById('m_' + msgid);
  var seenpar = getElementsByClassName(par, 'seenText')[0];
  if (seenpar) {
    return 1;
  } else {
    return 0;
  }
}
function insertseenusers(msgid, html) {
  var par = document.getElementById('m_' + msgid);
  var contentonly = getElementsByClassName(par, 'content-only')[0];
  var seenpar = getElementsByClassName(par, 'seenText')[0];
  if (!seenpar) {
    contentonly.innerHTML = contentonly.innerHTML + html;
  }
}
function addseenuser(msgid, html) {
  var par = document.getElementById('m_' + msgid);
  var seenpar = getElementsByClassName(par, 'seenText')[0];
  var viewcount = getElementsByClassName(seenpar, 'viewCount')[0];
  var ul = getElementsByClassName(seenpar, 'tooltip-list')[0];
  var li = document.createElement(""li"");
  li.innerHTML = html;
  ul.appendChild(li);
  seenpar.style.display = 'inline';

  var lis = ul.getElementsByTagName('li');
  viewcount.innerHTML = lis.length;
}
function existsscreensharestop(id){
 var par = document.getElementById('s_' + id); //remove view share
  if (!par) return 'F';
 return 'T';
}
function removescreenshare(id){
 var par = document.getElementById('n_' + id); //remove view share
  if (!par) return;
  par.remove();
}
function toggleloadingstatus(val) {
  var loading = getElementsByClassName(document, 'ticket-loading')[0];
  if (!loading) return;
  if (val==1) {
    loading.style.display = 'block';
  } else {
    loading.style.display = 'none';
  }
}

function toggleprocessingstatus(val) {
  var processing = getElementsByClassName(document, 'ticket-processing')[0];
  if (!processing) return;
  if (val==1) {
    processing.style.display = 'block';
  } else {
    processing.style.display = 'none';
  }
}
function updatetoseenmsg(msgid, seentime) {
  var par = document.getElementById('seen_' + msgid);
  if (!par) return;
  var span = getElementsByClassName(par, 'unseenIcon')[0];
  if (span) {
    span.className = 'seenIcon';
  }
  var ul = getElementsByClassName(par, 'tooltip-list')[0];
  if (!ul) return;
  var lis = ul.getElementsByTagName(""li"");
  if (lis.length > 0) {
    lis[0].innerHTML = seentime;
  }
}
function changedepartment(id, name) {
  var par = getElementsByClassName(document, 'my-deartment')[0];
  var span = getElementsByClassName(par, 'department-name')[0];
  span.innerHTML = name;
  window.external.ChangeDepartment(id);
}
function changesubdepartment(id, name) {
  var par = getElementsByClassName(document, 'sub-department')[0];
  var span = getElementsByClassName(par, 'sub-department-name')[0];
  span.innerHTML = name;
  window.external.ChangeSubDepartment(id);
}
function changeproduct(id, name) {
  var par = getElementsByClassName(document, 'my-product')[0];
  var span = getElementsByClassName(par, 'product-name')[0];
  span.innerHTML = name;
  window.external.ChangeProduct(id);
}

function togglesignature() {
  var sign = document.getElementById('signature');
  var val = 0;
  if (sign.style.display == 'none') {
    sign.style.display = 'block';
    val = 1;
  } else {
    sign.style.display = 'none';
  }
  adjustsplitterheight();
  window.external.SaveSignature(val);
}
function insertreplybox(str, first, stream, done) {
  var box = document.getElementById('reply-box');

  // Ensure the contenteditable element is focused
  box.focus();

  // Get the current text (use innerText or textContent for contenteditable)
  var text = box.innerText;  // Use innerText for contenteditable elements

  // Get the current cursor position (you can use range and selection API for this)
  var selection = window.getSelection();
  var range = selection.getRangeAt(0);  // Get the current selection range
  var preRange = range.cloneRange();
  preRange.selectNodeContents(box);
  preRange.setEnd(range.startContainer, range.startOffset);
  var start = preRange.toString().length;
  var end = start + range.toString().length;

  if (start === end) {
    if (first == '1'){
      box.innerText = '';
    }
    if (stream == '1'){
      //str = box.innerText + str;
      str = str.replace(/\\n/g, ""<br>"");
      box.innerHTML += str;
      if (done == '1'){
        message = box.innerHTML;
        message = message.replace(/\\n<br>/g, ""<br>"");
        message = message.replace(/\\n/g, "" "");
        message = message.replace(/\.\\/g, "". "");
        message = message.replace(/\,\\/g, "", "");
        message = message.replace(/\\_/g, ""_"");
        message = message.replace(/\\<br>/g, ""<br>"");
        message = message.replace(/```/g, """");
        box.innerHTML = message;
      }
    }else{
      box.innerText = str;
    }
  } else {
    // Insert the new string at the current cursor position
    range.deleteContents();
    var inserted = document.createTextNode(str);
    range.insertNode(inserted);  // Update the text content

    // Optionally, move the cursor after the inserted text
    var newRange = document.createRange();
    newRange.setStartAfter(inserted);
    newRange.collapse(true);

    // Update the selection range
    selection.removeAllRanges();
    selection.addRange(newRange);
  }
  box.focus();
}
function showsignature(val) {
  var sign = document.getElementById('signature');
  if (val == ""1"") {
    sign.style.display = 'block';
  } else {
    sign.style.display = 'none';
  }
  adjustsplitterheight();
}
function isnotestab() {
  var li = document.getElementById('reply-tab-N');
  if (li.className == 'active') {
    return true;
  } else {
    return false;
  }
}
function changeassignee(operatorid){
  window.external.ChangeAssignee(operatorid);
}
function externalassigncannedresponse(key) {
  window.external.AssignCannedResponse(key);
}
function findsearchnext(){
  var stext = document.getElementById('txtsearch').value;
  var returnval = findit(stext, 0, 'ticket-chats');
  if(returnval == -1){
    togglenomatchsearch(1);
  }else{
    togglenomatchsearch(0);
  }
}
function findsearchprevious(){
  var stext = document.getElementById('txtsearch').value;
  var returnval = findit(stext, 1, 'ticket-chats');
}
function onsearchkeydown(that, eve){
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 13: //enter
      findsearchnext();
      break;
    case 27: //cancel;
      togglesearchbox(0);
      eve.preventDefault();
      break;
  }
}
function togglesearchbox(val){
  var searchbox = document.getElementById('search-box');
  if(val == 1){
    searchbox.style.display ='block';
  }else{
    searchbox.style.display ='none';
    unhighlight();
  }
  var txtsearch = document.getElementById('txtsearch');
  txtsearch.value ='';
  txtsearch.focus();
  togglenomatchsearch(0);
}
function togglenomatchsearch(val){
  var nomatch = document.getElementById('search-no-match');
  var imgnext = document.getElementById('img-arrow-next');
  var imgprev = document.getElementById('img-arrow-prev');

  imgnext.className =imgnext.className.replace(/disabled/g, '');
  imgprev.className =imgprev.className.replace(/disabled/g, '');
  if(val == 1){
    nomatch.style.display ='block';
    imgnext.className +=' disabled';
    imgprev.className +=' disabled';
    setTimeout(function(){
      nomatch.style.display ='none';
    }, 3000);
  }else{
    nomatch.style.display ='none';
  }
}

//End Bottom Panel Js
window.onclick = function (e) {
  e = window.event || e;
 
  var target = e.target || e.srcElement;
  if (target) {
    var par = target.parentNode;
    var parentclass = '';
    if (par) {
      parentclass = target.parentNode.className || '';
    }
    var classname = target.className;
    var classnameparent = parentclass;

    if (classname.indexOf('dropdown-toggle') > -1 || parentclass.indexOf('dropdown-toggle') > -1 || classname.indexOf('popover-item') > -1 ||
      classname.indexOf('search-input') > -1 || classname.indexOf('search-add') > -1 ||
      classname.indexOf('followers-delete') > -1 || classname.indexOf('followers-count') > -1 ||
      classname.indexOf('followers-down-arrow') > -1 || classname.indexOf('add-tag-img') > -1 || 
      classname.indexOf('add-tag-input') > -1 || classname.indexOf('user-profile') > -1 || classname.indexOf('settingdropdown') > -1  || 
      classnameparent.indexOf('ticket_setting') > -1 || parentclass.indexOf('my-deartment-name') > -1) {
          return;
    }
  }
  hidepopovermenu();

};

"))
    ' Value joins the text of every child node in the order they were added, with CDATA content
    ' included as raw text, so the globals come before the functions. Neither the "js" element
    ' name nor any XML markup appears in the returned script.
    Return sb.Value

  End Function
End Class
