' Builds the JavaScript and CSS text that the partial HtmlHelper class embeds in its task page.
' The page is hosted in a browser control that exposes window.external. The task-sort script lets
' the user drag rows of the 'task-list' list, rewrites their sortorder attributes and sends the
' changed ids and orders to the host through UpdateTaskSortOrder. The context-menu script shows
' and positions the 'au_' popovers, and the two style functions return light and dark styles for
' the date picker's rd- classes. Each function builds its text inside a throwaway XElement and
' returns its Value, which is only the text and never the element tags.
Imports BELREDOR.Plugin
Imports BELREDOR.Plugin.Editor
Imports BELREDOR.OMDB.User
Imports OM.Packet.ReservedData

Imports BELREDOR.User.User
Imports System.Drawing.Imaging
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.CSS
Imports BELREDOR.Common.Template
Imports BELREDOR.Common.ApplicationSettings
Imports OM.Packet.PacketType
Imports OM.Workflow
Imports System.Web

Partial Public Class HtmlHelper

#Region "JS"

#Region "Task Sort"
  ''' <summary>
  ''' Drag state is held in page globals. dragStartHandler records the source row's id and its
  ''' taskdate and sets DRAGGING and CONTINUEDRAG. dragOverHandler clears CONTINUEDRAG whenever the
  ''' hovered row has no sortorder attribute or carries a different taskdate, so rows can only be
  ''' dropped within the same date. dropHandler does nothing unless CONTINUEDRAG is still true. Only
  ''' LI elements can start a drag. The hovered row gets 'highlight-green', and PREV_DRAG_ID lets
  ''' the previous row's highlight be removed. Each dragover also calls onMouseMove, which scrolls
  ''' the 'task-container' by 20px when the pointer is within 120px of its top or bottom edge.
  ''' </summary>
  Private Shared Function GetTaskSortOrderJS() As String
    ' The script goes into an XCData node so that characters such as quotes, < and && are kept
    ' literally. Inside the VB string, each doubled quote becomes a single quote in the
    ' JavaScript.
    Dim js As New XElement("js")
    ' For example, when dropHandler moves a row down, rows 0 to 3 start with sortorders 10, 20, 30
    ' and 40, and row 1 is dropped on row 3. The list becomes 0,2,3,1. The moved row takes 40, the
    ' two rows it passed take 20 and 30, and the host receives "id||40,id||30,id||20,". Each id is
    ' taken from an element id shaped like task_123_5, which yields 123. An upward move mirrors
    ' this. The existing values are only redistributed, and rows without sortorder are skipped.
    ' getliindex returns 0 for an id it cannot find.
    js.Add(New XCData("
var CONTINUEDRAG = false;
var SOURCEDATE = '';
var SOURCE_DRAG_ID = '';
var PREV_DRAG_ID = '';
function removeprevdraghighlighter() {
  if (PREV_DRAG_ID != '') {
    var prevli = document.getElementById(PREV_DRAG_ID);
    if (prevli) {
    	prevli.className = prevli.className.replace('highlight-green', '');
    }
  }
  PREV_DRAG_ID = '';
}
function dragStartHandler(event) {
  if (event.target instanceof HTMLLIElement) {
    event.dataTransfer.setData(""Text"", event.target.id); //support only in ie
    //event.dataTransfer.setData(""Text2"", event.target.id); //firefox
    event.target.className = event.target.className + ' highlight';
    event.dataTransfer.effectAllowed = 'move'; // only allow moves
    DRAGGING = true;
    CONTINUEDRAG = true;
    SOURCEDATE = event.target.getAttribute('taskdate');
    SOURCE_DRAG_ID = event.target.id;
  } else {
    event.preventDefault(); // don't allow selection to be dragged
  }
}
function dragEndHandler(event) {
  event.target.className = event.target.className.replace('highlight', '');
  DRAGGING =false;
  CONTINUEDRAG = false;
  SOURCEDATE = '';
	removeprevdraghighlighter();
}
function dragEnterHandler(event) {
  event.preventDefault();
}
function dragOverHandler(event) {
  event.dataTransfer.dropEffect = 'move';
  var destli = event.target;
  if (destli.tagName != ""LI"") {
    destli = getparentnode(destli, ""li"");
  }
  if (!destli) return;
  if (destli.hasAttribute(""sortorder"") == false || SOURCEDATE != destli.getAttribute(""taskdate"")) {
    event.dataTransfer.dropEffect = 'no-drop';
    CONTINUEDRAG = false;
    return false;
  }else if (SOURCE_DRAG_ID != destli.id) {
    destli.className = destli.className + ' highlight-green';
    removeprevdraghighlighter();
    PREV_DRAG_ID = destli.id;
  }
  CONTINUEDRAG = true;
  event.preventDefault();
  onMouseMove(event);
}
function dropHandler(event) {
  if (CONTINUEDRAG == false) return;
  var li = document.createElement('li');
  var data = event.dataTransfer.getData(""Text"");
  var destli = event.target;
  if (destli.tagName != ""LI"") {
    destli = getparentnode(destli, ""li"");
  }
  if (!destli) return;
  if (data == destli.id || destli.hasAttribute('sortorder') ==false) return;
  var sourceli = document.getElementById(data);
  var ul = getElementsByClassName(document, 'task-list')[0];
  var sourceindx = getliindex(ul, sourceli.id);
  var destindx = getliindex(ul, destli.id);
  if (sourceindx > destindx) {
    ul.insertBefore(sourceli, destli);
  } else {
    ul.insertBefore(sourceli, destli.nextSibling);
  }
  var lielements = ul.getElementsByTagName(""li"");
  var targetindex = 0;
  var taskidsortorder = '';
  if (destindx > sourceindx) { //move to down
    var sourcesortorder = lielements[destindx].getAttribute(""sortorder"")
    for (var i = destindx; i > sourceindx; i--) {
      if (lielements[i].hasAttribute(""sortorder"") == false) continue;
        for (var k = i - 1; k >= sourceindx; k--) {
          if (lielements[k].hasAttribute(""sortorder"")) {
            lielements[i].setAttribute(""sortorder"", lielements[k].getAttribute(""sortorder""));
            taskidsortorder += lielements[i].id.replace(""task_"", """").split('_')[0] + '||' + lielements[i].getAttribute(""sortorder"") + ',';
            break;
          }
        }
    }
    for (var j = sourceindx; j < destindx ; j++) {
      if (lielements[j].hasAttribute(""sortorder"")) {
        lielements[j].setAttribute(""sortorder"", sourcesortorder);
        taskidsortorder += lielements[j].id.replace(""task_"", """").split('_')[0] + '||' + lielements[j].getAttribute(""sortorder"") + ',';
        break;
      }
    }
  } else { //move to up
    var sourcesortorder = lielements[destindx].getAttribute(""sortorder"")
    for (var i = destindx; i < sourceindx; i++) {
      if (lielements[i].hasAttribute(""sortorder"") == false) continue;
      for (var k = i + 1; k <= sourceindx; k++) {
        if (lielements[k].hasAttribute(""sortorder"")) {
          lielements[i].setAttribute(""sortorder"", lielements[k].getAttribute(""sortorder""));
          taskidsortorder += lielements[i].id.replace(""task_"", """").split('_')[0] + '||' + lielements[i].getAttribute(""sortorder"") + ',';
          break;
        }
      }
    }
    for (var j = sourceindx; j > destindx ; j--) {
      if (lielements[j].hasAttribute(""sortorder"")) {
        lielements[j].setAttribute(""sortorder"", sourcesortorder);
        taskidsortorder += lielements[j].id.replace(""task_"", """").split('_')[0] + '||' + lielements[j].getAttribute(""sortorder"") + ',';
        break;
      }
    }
  }
  window.external.UpdateTaskSortOrder(taskidsortorder);
}
function getliindex(ul, targetid) {
  var lielements = ul.getElementsByTagName(""li"");
  var targetindex = 0;
  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].id == targetid) {
      targetindex = i;
      break;
    }
  }
  return targetindex;
}
function getparentnode(el, tagName) {
  tagName = tagName.toLowerCase();

  while (el && el.parentNode) {
    el = el.parentNode;
    if (el.tagName && el.tagName.toLowerCase() == tagName) {
      return el;
    }
  }
  return null;
}
function sortlist() {
  return;
  var ul = getElementsByClassName(document, 'task-list')[0];
  var oldlis = ul.getElementsByTagName(""li"");
  var new_ul = ul.cloneNode(false);
  var lis = [];

  for (var i = oldlis.length; i--;) {
    lis.push(oldlis[i]);
  }
  lis.sort(function (a, b) {
    if (a.hasAttribute(""sortorder"") == false || b.hasAttribute(""sortorder"") == false) return -1;
    return parseInt(b.getAttribute(""sortorder""), 10) - parseInt(a.getAttribute(""sortorder""), 10);
  });
  for (var i = 0; i < lis.length; i++)
    new_ul.appendChild(lis[i]);
  ul.parentNode.replaceChild(new_ul, ul);
}
var PAGEY = 0;
var DRAGGING = false;
function onMouseMove(e) {
  PAGEY = e.pageY;
  if (DRAGGING) {
    //scroll while drag
    var  y = this.PAGEY;
    var container = document.getElementById(""task-container"");
    var  containerBottom = container.offsetTop + container.offsetHeight;
    var  containerTop = container.offsetTop;

    if (containerBottom - y < 120) {
      scrollDown(container, y);
    } else if (y - containerTop < 120) {
      scrollUp(container, y);
    }
  }
}
function updatesortlist(id, rsid) {
  var ul = getElementsByClassName(document, 'task-list')[0];
  var lis = ul.getElementsByTagName(""li"");
  var targetli = document.getElementById('task_' + id + '_' + rsid);
  var edate1 = parseFloat(targetli.getAttribute('edate'));
  var edate2;
  var priority1 = parseInt(targetli.getAttribute('tpriority'));
  var priority2;
  var cbox1 =document.getElementById('chk_' + targetli.id.replace('task_',''));
  var cbox2;
  var targetindx = 0;

  if(cbox1.checked) return;
  for (var i = 0; i < lis.length; i++) {
    if (lis[i].id == targetli.id) {
      targetindx = i;
      break;
    }
  }
  for (var i = 0; i < lis.length; i++) {
    cbox2 = document.getElementById('chk_' + lis[i].id.replace('task_', ''));
    if (cbox2.checked) return;
    priority2 = parseInt(lis[i].getAttribute('tpriority'));
    if (priority1 > priority2) continue;
    if (targetli.id == lis[i].id) continue; //same item
    edate2 = parseFloat(lis[i].getAttribute('edate'));
    if (edate1 < edate2) {
      ul.insertBefore(targetli, lis[i]);
      return;
    } else if (edate1 == edate2) {
      return;
    } else if (targetindx < i) {
      ul.insertBefore(lis[i], targetli);
    }
  }
}
function scrollDown(container, pY) {
  var container = document.getElementById(""task-container"");
  if (DRAGGING && pY === PAGEY) {
    container.scrollTop += 20;
  }
}
function scrollUp(container, pY) {
  var container = document.getElementById(""task-container"");
  if (DRAGGING && pY === PAGEY) {
    container.scrollTop -= 20;
  }
}
function scrolltoelement(ele) {
  scrollToElementIfNotVisible(ele);
}
/*Plain offsetTop maths against the scroller, replacing the jQuery custom
  scrollbar's scrollTo. The offsetParent chain is walked up to the container rather
  than trusting one offsetTop, so a positioned wrapper around a row cannot throw the
  measurement off.*/
function scrollToElementIfNotVisible(ele) {
  var container = document.getElementById(""task-container"");
  if (!container || !ele) return;
  var top = 0, node = ele;
  while (node && node != container) {
    top += node.offsetTop;
    node = node.offsetParent;
  }
  var elementTop = top - container.scrollTop;
  var elementBottom = elementTop + ele.offsetHeight;
  if (elementTop < 0) {
    container.scrollTop = top;
  } else if (elementBottom > container.clientHeight) {
    container.scrollTop = top + ele.offsetHeight - container.clientHeight;
  }
}
"))
    ' The returned text also defines updatesortlist. It leaves the row alone when its own checkbox
    ' is checked, and it stops at the first checked row, so it expects every row to have a
    ' matching 'chk_' element. It skips rows whose tpriority is lower than the target's. It
    ' inserts the target before the first remaining row with a later edate, stops on an equal
    ' edate, and pulls earlier-dated rows below the target above it. In
    ' scrollToElementIfNotVisible, take a row with top 500, height 30, scrollTop 300 and
    ' clientHeight 150. Its bottom sits at 230, past 150, so scrollTop becomes 380 and the row's
    ' bottom lines up with the container's bottom.
    Return js.Value
  End Function


  ''' <summary>
  ''' Popovers use ids of the form 'au_' + mid. togglecontextmenu hides a popover that is showing.
  ''' Otherwise it opens it through showfiltermenu when mid is 'menus', or through showackusers for
  ''' any other mid, and then calls scrolltotop. showsettingsmenu ignores its arguments and asks the
  ''' host to show its own context menu.
  ''' </summary>
  Private Shared Function GetContextMenuJS() As String
    ' Same container approach as the task-sort script: the XElement exists only to hold the CDATA
    ' text.
    Dim js As New XElement("js")
    ' In showfiltermenu, take a pill whose real top is 450 and whose height is 23, on a 600px
    ' page. That leaves room = 600 - 450 - 23 - 8 = 119. A 250px card whose rows take 220px has
    ' chrome 30, so the rows are shrunk to max(89, 100) = 100px. The height is cleared before
    ' measuring so that an earlier shrink does not skew the result. showackusers caps the rows at
    ' 200px once the card grows taller than that. It places the card by its measured height, the
    ' parent's offsetTop and the page scroll, then clamps the result to at least 0 before adding
    ' adjusttop. hidepopovermenu hides every 'popover' element and removes 'show' from every
    ' 'settingdropdown-content' element.
    js.Add(New XCData("
function showsettingsmenu(mid, adjusttop) {
	window.external.ShowContextMenu();
}
function togglecontextmenu(mid, adjusttop) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  if (pop.style.display == 'none') {
    if (mid == 'menus') {
      showfiltermenu(pop);
    } else {
      showackusers(mid, adjusttop);
    }
    scrolltotop('popover-content');
  } else {
    pop.style.display = 'none';
  }
}
/*The ""My / All / #room"" card hangs straight under the filter pill, and only this
  menu does - showackusers() cannot place it there. That one centres the card on its
  trigger (top = adjusttop - popheight/2) and then clamps its way out through
  ""if (top < 0) top = 0"", so whatever the list holds it always ended on adjusttop
  alone: 14px below the TOP of a 23px pill, printing the first row behind it.
  Measure the pill instead. The 2px of daylight under it is the margin-top in
  GetFilterMenuCSS, not part of this offset.*/
function showfiltermenu(pop) {
  var li = pop.parentElement;
  if (!li) return;
  var content = getElementsByClassName(pop, 'popover-content')[0];
  if (content) content.style.height = '';
  pop.style.top = li.offsetHeight + 'px';
  pop.style.display = 'block';
  /*A short panel would otherwise push the card past the bottom and grow body's own
    scrollbar - shrink the rows instead, they already scroll. offsetTop is measured
    per offsetParent, so walk the chain up for the pill's real top.*/
  if (!content) return;
  var abstop = 0;
  var node = li;
  while (node) {
    abstop += node.offsetTop;
    node = node.offsetParent;
  }
  var pageheight = (document.documentElement && document.documentElement.clientHeight) || document.body.clientHeight;
  var room = pageheight - abstop - li.offsetHeight - 8;
  var chrome = pop.offsetHeight - content.offsetHeight;
  if (room > 0 && pop.offsetHeight > room) {
    content.style.height = Math.max(room - chrome, 100) + 'px';
  }
}
function showackusers(mid, adjusttop) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  //var acklist = getElementsByClassName(pop, 'popover-list')[0];
  //if (!acklist) return;
  //var lielements = acklist.getElementsByTagName(""li"");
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
  var arrowtop = ""50%"";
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
      if (openDropdown.classList.contains('show')) {
                    openDropdown.classList.remove('show');
      }
    }
}
"))

    ' Value returns the CDATA text unescaped, ready to be placed in a script block.
    Return js.Value
  End Function
#End Region

#Region "CSS"
  ''' <summary>
  ''' Declared without an As clause, so the caller receives the style text typed as Object. The date
  ''' picker container starts hidden with display none. Its pointer is built from two empty
  ''' pseudo-elements: a 6px white triangle drawn over a 7px grey one, offset by -6px and -7px, so a
  ''' 1px grey outline shows around it.
  ''' </summary>
  Private Shared Function GetRomeCss()
    ' The returned string is placed between url(' and '), so it must not contain an unescaped
    ' single quote.
    Dim clockimgurl As String = EmbedImageToSourcePath(My.Resources.clock_16, "clock_16.png")
    ' A text container only: Value concatenates the added strings and drops the element tag.
    Dim csscontent As New XElement("css")
    ' The last two cells of every days row are coloured blue. The later, more specific rules dim
    ' those cells again when they belong to the previous or next month.
    csscontent.Add("
/**
* @bevacqua/rome - Customizable date (and time) picker. Opt-in UI, no jQuery!
* @version v3.0.3
* @link https://github.com/bevacqua/rome
* @license MIT
*/
.rd-container {
display: none;
margin-top: 5px;
border: 1px solid #DCDCDC;
box-shadow: 0px 4px 8px 0px rgba(0,0,0,0.2);
background-color: #fff;
padding: 0px;
text-align: center;
z-index:1000;
}
.rd-container-time-only{
padding: 0px;
border: 0px;
box-shadow: 0px 0px 0px 0px rgba(0,0,0,0.2);
margin-left:13px;
}
.rd-container:after, .rd-container:before {
bottom: 100%;
left: 15px;
border: solid transparent;
content: "" "";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
.rd-container:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: #fff;
border-width: 6px;
margin-left: -6px;
}
.rd-container:before {
border-color: rgba(194, 225, 245, 0);
border-bottom-color:#DCDCDC;
border-width: 7px;
margin-left: -7px;
}
.rd-container.show-top:before, .rd-container.show-top:after{
border-width: 0px;
}
.rd-container-attachment {
position: absolute;
}
.rd-date{
min-width:180px;
margin: 5px;
}
.rd-month {
display: inline-block;
margin-right: 25px;
font-family: Arial;
color:#696969;
font-size: 14px;
}
.rd-month:last-child {
margin-right: 0;
}
.rd-back,
.rd-next {
cursor: pointer;
border: none;
outline: none;
background: none;
padding: 0;
margin: 0;

}
.rd-back[disabled],
.rd-next[disabled] {
cursor: default;
}
.rd-back {
float: left;
}
.rd-next {
float: right;
}
.rd-back:before {
 display: block;
 content: '\003C';
color:#696969; 
}
.rd-next:before {
display: block;
content: '\003E';
color:#696969;
}
.rd-days{
border-spacing: 0px;
}
.rd-day-body {
cursor: pointer;
text-align: center;
font-family: Arial;
color: #7D7D7D;
font-size: 12px;
padding:0px;
margin:0px;
width: 26px;
height: 21px;
}
.rd-day-selected{
cursor: pointer;
background-color: #0078D7;
color: white !important;
/*border-radius: 5px;
border: 1px solid #73AD21;*/
}
.rd-day-prev-month,
.rd-day-next-month {
color: #999;
}
.rd-day-disabled {
cursor: default;
color: #fcc;
}
.rd-today{
font-family: Arial;
color:#9E9B9C;
font-size:12px;
display: table-cell;
flex-basis: 45%;
padding-top: 7px;
padding-left: 3px;
cursor:pointer;
}
.rd-clear{
font-family: Arial;
color:#9E9B9C;
font-size:12px;
display: table-cell;
flex-basis: 40%;
padding-top: 7px;
padding-right: 14px;
cursor:pointer;
}
.rd-time {
display: flex;
display: table;
position: relative;
margin-top: 5px;
min-width: 180px;
}
.rd-time-only{
min-width: 80px;
}
.rd-time-only .rd-time-list{
margin-top: -6px;
}
.rd-time-only .rd-time-selected{
display:none;
}
.rd-time-selected::before{
display: inline-flex;
vertical-align:middle;
content: url('")
    ' The three Add calls build one continuous text, so the order matters: the opening url(' text,
    ' then the image path, then the closing quote and bracket.
    csscontent.Add(clockimgurl)
    ' The time-only variant hides the selected-time bar and pulls its list up by 6px. The time
    ' list is absolutely positioned and scrolls once it grows past 160px.
    csscontent.Add("');
/*width:12px;
height:12px;*/
margin-right:3px;
margin-top:-4px;
}
.rd-time-list {
display: none;
position: absolute;
overflow-y: scroll;
max-height: 160px;
left: 0;
right: 0;
background-color: #fff;
color: #333;
max-width: 80px;
margin-top: 5px;
font-size:12px;
border: 1px solid   #DCDCDC;
}
.rd-time-selected {
position: relative;
flex-basis:90%;
background-color: #0078D7;
color:white;
font-size:12px;
vertical-align:middle;
padding-top: 5px;
padding-bottom: 5px;
padding-left: 0px;
}
.rd-time-current {
background-color: #0078D7;
}
.rd-time-option:hover, .rd-time-option.rd-time-current{
cursor: pointer;
background-color: #0078D7;
color: #ffffff;
}
.rd-time-option {
color:#9E9B9C;
padding: 5px;
}
.rd-day-concealed {
visibility: hidden;
}
.rd-day-head{
font-weight:normal;
color:#9E9B9C;
font-family: Arial;
font-size: 12px;
padding: 5px 2px;
}
.rd-days-row .rd-day-body:nth-last-child(-n+2){
color: #3498DB;
}
.rd-days-row .rd-day-body.rd-day-next-month:nth-last-child(-n+2){
color: #E1E1E1;
}
.rd-days-row .rd-day-body.rd-day-prev-month:nth-last-child(-n+2){
color: #D2D2D2;
}
.rd-day-prev-month, .rd-day-next-month{
color:#d7d7d7;
}

")
    ' Only the CSS text is returned, without any style tag.
    Return csscontent.Value
  End Function
  ''' <summary>
  ''' Every selector is prefixed with body.dark-theme, so these rules apply only while the body
  ''' carries that class. At that point their higher specificity overrides the light rules from
  ''' GetRomeCss. All colours are read from the theme globals each time this function is called, so
  ''' calling it again after a theme change picks up the new values.
  ''' </summary>
  Public Shared Function GetRomeDarkThemeCss() As String
    ' Uses a different embedded image and file name from the light theme, although no dark rule
    ' shown here references clockimgurl.
    Dim clockimgurl As String = EmbedImageToSourcePath(My.Resources.historyy, "timeimgg2.png")
    ' The page background is taken from column 0 of the current TEMPLATE_COLORS row. It is used
    ' only as the time list's background.
    Dim pageColor As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
    ' The header text colour serves as the text colour for the days, the month, the today and
    ' clear links, the column heads, the time options and the arrows.
    Dim TEXTCOLOR As String = FromColor(HEADER_FORE_COLOR)
    ' The panel split colour draws the borders of both the container and the time list.
    Dim column_panel_split_color As String = FromColor(PANEL_SPLIT_COLOR)
    ' The disabled colour becomes the container's background.
    Dim theme_disabled_color As String = FromColor(DISABLED_COLOR)
    ' The element name is irrelevant, because only its text is returned.
    Dim style As New XElement("style")
    style.Add("
/*** Rome Calendar ***/
body.dark-theme .rd-day-body{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-month{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-today{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-clear{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-day-head{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-time-option{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-day-next-month{
color: #999;
}
body.dark-theme .rd-day-prev-month{
color: #999;
}
body.dark-theme .rd-day-disabled {
color: #fcc;
}
body.dark-theme .rd-days-row .rd-day-body.rd-day-next-month:nth-last-child(-n+2){
color: #999;
}
body.dark-theme .rd-days-row .rd-day-body.rd-day-prev-month:nth-last-child(-n+2){
color: #999;
}
body.dark-theme .rd-time{
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-back:before {
content: '\003C';
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-next:before {
content: '\003E';
color: ")
    style.Add(TEXTCOLOR)
    style.Add(";
}
body.dark-theme .rd-container {
border: 1px solid ")
    ' The container border uses the panel split colour, replacing the light theme's #DCDCDC
    ' border.
    style.Add(column_panel_split_color)
    style.Add(";
box-shadow: 0px 4px 8px 0px rgba(0,0,0,0.2);
background-color: ")
    ' The container background uses the disabled colour, replacing the light theme's white
    ' background.
    style.Add(theme_disabled_color)
    style.Add(";
}
body.dark-theme .rd-container:after, body.dark-theme .rd-container:before {
bottom: 100%;
left: 15px;
border: solid transparent;
content: "" "";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
body.dark-theme .rd-container:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: ")
    ' The inner 6px triangle must use the same colour as the container background, so that the
    ' pointer blends into the card. The 7px #999 triangle behind it then shows as the pointer's
    ' outline.
    style.Add(theme_disabled_color)
    style.Add(";
border-width: 6px;
margin-left: -6px;
}
body.dark-theme .rd-container:before {
border-color: rgba(194, 225, 245, 0);
border-bottom-color:#999;
border-width: 7px;
margin-left: -7px;
}
body.dark-theme .rd-container.show-top:before, body.dark-theme .rd-container.show-top:after{
border-width: 0px;
}
body.dark-theme .rd-time-list{
background:")
    ' The dropdown time list takes the page colour rather than the container's colour.
    style.Add(pageColor)
    style.Add(";
border: 1px solid ")
    style.Add(column_panel_split_color)
    style.Add(";
}
/*** End Rome Calendar ***/
               ")
    ' The text carries its closing marker followed by trailing whitespace, which has no effect on
    ' the CSS.
    Return style.Value
  End Function

#End Region

#End Region

End Class
