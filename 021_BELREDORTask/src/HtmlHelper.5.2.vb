' Builds the client-side script and stylesheets for the task page as shared string factories. The
' pieces are a drag-and-drop script that reorders the task list and reports the new sort orders to
' the host object exposed as window.external, a popover and settings-menu script, and light and
' dark stylesheets for the date picker's rd- classes. Each function wraps its text in a VB XML
' literal and returns the element's Value, so the wrapper tags never reach the page. The scripts
' share page-level globals such as DRAGGING and call page helpers such as getElementsByClassName
' and togglehidescroll by name. The dark stylesheet overrides the light one without depending on
' load order, because its body.dark-theme selectors are more specific.
Imports System.Globalization
Imports System.Windows.Forms
Imports BELREDOR.Common
Imports BELREDOR.User
Imports System.Xml.Linq
Imports OM.Workflow
Imports Newtonsoft.Json

Partial Public Class HtmlHelper
    
#Region "Tasks Database Functions"
    ''' <summary>
    ''' Returns the task-list script. A drag may end only on an li that has a sortorder attribute
    ''' and the same taskdate as the dragged item; otherwise dragOverHandler clears CONTINUEDRAG and
    ''' dropHandler ignores the drop. While DRAGGING is set, onMouseMove scrolls the task container
    ''' by 20 px through mCustomScrollbar whenever the pointer is within 120 px of its top or bottom
    ''' edge. scrollDown and scrollUp act only if their pY still equals the latest PAGEY.
    ''' updatesortlist moves an unchecked task ahead of the first later-edate item among items of
    ''' equal or higher tpriority, and it stops at any checked item or an equal edate.
    ''' </summary>
    Private Shared Function GetTaskSortOrderJS() As String
        ' After moving the node, dropHandler leaves the sortorder values fixed by position and
        ' shifts them across the items between source and target. For A10 B20 C30 D40, dragging A
        ' onto D gives B C D A. The loops then set A40, D30, C20 and finally B10, and send
        ' "A||40,D||30,C||20,B||10," where each id is the li id's text after "task_" up to the
        ' next underscore. Dragging D onto A gives D10 A20 B30 C40. CDATA keeps the script's < and
        ' && characters from being parsed as XML.
        Dim js = <js><![CDATA[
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
    event.dataTransfer.setData("Text", event.target.id); //support only in ie
    //event.dataTransfer.setData("Text2", event.target.id); //firefox
    event.target.className = event.target.className + ' highlight';
    event.dataTransfer.effectAllowed = 'move'; // only allow moves
    DRAGGING = true;
    CONTINUEDRAG = true;
    SOURCEDATE = event.target.getAttribute('taskdate');
    SOURCE_DRAG_ID = event.target.id;
    togglehidescroll("h", document.getElementById("task-container"), 0);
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
  if (destli.tagName != "LI") {
    destli = getparentnode(destli, "li");
  }
  if (!destli) return;
  if (destli.hasAttribute("sortorder") == false || SOURCEDATE != destli.getAttribute("taskdate")) {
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
  var data = event.dataTransfer.getData("Text");
  var destli = event.target;
  if (destli.tagName != "LI") {
    destli = getparentnode(destli, "li");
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
  var lielements = ul.getElementsByTagName("li");
  var targetindex = 0;
  var taskidsortorder = '';
  if (destindx > sourceindx) { //move to down
    var sourcesortorder = lielements[destindx].getAttribute("sortorder")
    for (var i = destindx; i > sourceindx; i--) {
      if (lielements[i].hasAttribute("sortorder") == false) continue;
        for (var k = i - 1; k >= sourceindx; k--) {
          if (lielements[k].hasAttribute("sortorder")) {
            lielements[i].setAttribute("sortorder", lielements[k].getAttribute("sortorder"));
            taskidsortorder += lielements[i].id.replace("task_", "").split('_')[0] + '||' + lielements[i].getAttribute("sortorder") + ',';
            break;
          }
        }
    }
    for (var j = sourceindx; j < destindx ; j++) {
      if (lielements[j].hasAttribute("sortorder")) {
        lielements[j].setAttribute("sortorder", sourcesortorder);
        taskidsortorder += lielements[j].id.replace("task_", "").split('_')[0] + '||' + lielements[j].getAttribute("sortorder") + ',';
        break;
      }
    }
  } else { //move to up
    var sourcesortorder = lielements[destindx].getAttribute("sortorder")
    for (var i = destindx; i < sourceindx; i++) {
      if (lielements[i].hasAttribute("sortorder") == false) continue;
      for (var k = i + 1; k <= sourceindx; k++) {
        if (lielements[k].hasAttribute("sortorder")) {
          lielements[i].setAttribute("sortorder", lielements[k].getAttribute("sortorder"));
          taskidsortorder += lielements[i].id.replace("task_", "").split('_')[0] + '||' + lielements[i].getAttribute("sortorder") + ',';
          break;
        }
      }
    }
    for (var j = sourceindx; j > destindx ; j--) {
      if (lielements[j].hasAttribute("sortorder")) {
        lielements[j].setAttribute("sortorder", sourcesortorder);
        taskidsortorder += lielements[j].id.replace("task_", "").split('_')[0] + '||' + lielements[j].getAttribute("sortorder") + ',';
        break;
      }
    }
  }
  window.external.UpdateTaskSortOrder(taskidsortorder);
}
function getliindex(ul, targetid) {
  var lielements = ul.getElementsByTagName("li");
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
  var oldlis = ul.getElementsByTagName("li");
  var new_ul = ul.cloneNode(false);
  var lis = [];

  for (var i = oldlis.length; i--;) {
    lis.push(oldlis[i]);
  }
  lis.sort(function (a, b) {
    if (a.hasAttribute("sortorder") == false || b.hasAttribute("sortorder") == false) return -1;
    return parseInt(b.getAttribute("sortorder"), 10) - parseInt(a.getAttribute("sortorder"), 10);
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
    var container = document.getElementById("task-container");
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
  var lis = ul.getElementsByTagName("li");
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
  var container = document.getElementById("task-container");
  if (DRAGGING && pY === PAGEY) {
    //container.scrollTop += 20;
    $(".task-container").mCustomScrollbar("scrollTo", "-=20");
  }
}
function scrollUp(container, pY) {
  var container = document.getElementById("task-container");
  if (DRAGGING && pY === PAGEY) {
    //container.scrollTop -= 20;
    $(".task-container").mCustomScrollbar("scrollTo", "+=20");
  }
}
function scrolltoelement(ele) {
  //ele.scrollIntoView();
  //$(".task-container").mCustomScrollbar("scrollTo", ele);
  scrollToElementIfNotVisible('.task-container', ele);
}
function scrollToElementIfNotVisible(containerSelector, elementSelector) {
  var $container = $(containerSelector);
  var $element = $(elementSelector);
    
  // Get the container's scrollable area dimensions
  var containerTop = $container.find(".mCSB_container").position().top;
  var containerHeight = $container.find(".mCustomScrollBox").height();
    
  // Get the element's position relative to the container
  var elementTop = $element.position().top + containerTop;
  var elementBottom = elementTop + $element.outerHeight();
    
  // Check if the element is outside the visible area
  if (elementTop < 0 || elementBottom > containerHeight) {
    // Scroll to the element if it's not fully visible
    $container.mCustomScrollbar("scrollTo", $element);
  }
}
]]></js>
        ' Value yields only the CDATA text, without the enclosing js tags.
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the popover script. showsettingsmenu passes straight to the host's ShowContextMenu.
    ''' togglecontextmenu hides or shows the element whose id is 'au_' + mid, and it does nothing
    ''' when no such element exists. hidepopovermenu hides every .popover element and removes the
    ''' 'show' class from each open settingdropdown-content, so the popovers and the dropdowns are
    ''' closed together.
    ''' </summary>
    Private Shared Function GetContextMenuJS() As String
        ' showackusers first shows the popover to measure it, capping its content at 200px when
        ' the popover is taller than that, and then hides it again while it computes the position.
        ' The start value is top = -(popheight/2 - adjusttop). The value is raised to the visible
        ' scroll top relative to the parent, or lifted when it would run past scrollHeight, with
        ' the arrow moved to match. It is then clamped at 0 and adjusttop is added. Example:
        ' popheight 300, adjusttop 10, scrollTop 0, parent offsetTop 100 gives -140, raised to
        ' -100, clamped to 0, final 10px.
        Dim js = <js><![CDATA[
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
      if (openDropdown.classList.contains('show')) {
                    openDropdown.classList.remove('show');
      }
    }
}
]]></js>
        Return js.Value
    End Function
    ''' <summary>
    ''' Returns the light date-picker stylesheet with the clock resource embedded for the
    ''' selected-time row.
    ''' </summary>
    Private Shared Function GetRomeCss() As Object
        ' The result is placed inside url() in the .rd-time-selected::before rule, so the icon
        ' appears before the selected time; time-only pickers hide that row entirely.
        Dim timeforeground As String = HtmlHelper.EmbedImageToSourcePath(Global.BELREDOR.Task.My.Resources.clock_16, "clock_16.png")

        ' A plain element is used here instead of CDATA so that the embedded expression is
        ' evaluated. For the same reason, the arrow glyphs are written as the CSS escapes \003C
        ' and \003E rather than as literal angle brackets. The container's pointer is a 6px :after
        ' triangle filled with the container background, laid over a 7px :before triangle in the
        ' border colour. Together they form a bordered arrow, and show-top removes it by setting
        ' both widths to zero.
        Dim css = <css>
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
content: " ";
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
content: url('<%= timeforeground %>');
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

</css>
        Return css.Value
    End Function
    ''' <summary>
    ''' Returns dark-theme overrides for the same date-picker classes, filled with the current
    ''' template colours. Every rule is scoped under body.dark-theme, so the overrides take effect
    ''' only while the body has that class.
    ''' </summary>
    Public Shared Function GetRomeDarkThemeCss() As String
        Dim timeforeground As String = HtmlHelper.EmbedImageToSourcePath(Global.BELREDOR.Task.My.Resources.historyy, "timeimgg2.png")

        ' Takes column 0 of the template colour row selected by TEMPLATE_COLOR_INDEX and uses it
        ' as the background of the time drop-down list.
        Dim colors As String = Common.FromColor(Common.Template.TEMPLATE_COLORS(Common.Template.TEMPLATE_COLOR_INDEX, 0))
        ' Used as the text colour for days, months, headings, today, clear, time options and the
        ' navigation arrows.
        Dim fgcolor As String = Common.FromColor(Common.Template.HEADER_FORE_COLOR)
        ' Used for the borders of the container and the time list.
        Dim splitpanelbordercolor As String = Common.FromColor(Common.Template.PANEL_SPLIT_COLOR)
        ' Used as the container background and as the fill of the :after arrow, so the arrow
        ' matches the panel it points from.
        Dim daydisabledbgcolor As String = Common.FromColor(Common.Template.DISABLED_COLOR)

        ' Uses the same two-triangle arrow as the light sheet, with #999 as the outer triangle so
        ' the outline stays visible on the dark background.
        Dim css = <style>
/*** Rome Calendar ***/
body.dark-theme .rd-day-body{
color: <%= fgcolor %>;
}
body.dark-theme .rd-month{
color: <%= fgcolor %>;
}
body.dark-theme .rd-today{
color: <%= fgcolor %>;
}
body.dark-theme .rd-clear{
color: <%= fgcolor %>;
}
body.dark-theme .rd-day-head{
color: <%= fgcolor %>;
}
body.dark-theme .rd-time-option{
color: <%= fgcolor %>;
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
color: <%= fgcolor %>;
}
body.dark-theme .rd-back:before {
content: '\003C';
color: <%= fgcolor %>;
}
body.dark-theme .rd-next:before {
content: '\003E';
color: <%= fgcolor %>;
}
body.dark-theme .rd-container {
border: 1px solid <%= splitpanelbordercolor %>;
box-shadow: 0px 4px 8px 0px rgba(0,0,0,0.2);
background-color: <%= daydisabledbgcolor %>;
}
body.dark-theme .rd-container:after, body.dark-theme .rd-container:before {
bottom: 100%;
left: 15px;
border: solid transparent;
content: " ";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
body.dark-theme .rd-container:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: <%= daydisabledbgcolor %>;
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
background:<%= colors %>;
border: 1px solid <%= splitpanelbordercolor %>;
}
/*** End Rome Calendar ***/
               </style>
        ' Value returns the rule text with the colours already substituted and without the style
        ' tags.
        Return css.Value
    End Function
#End Region

End Class
