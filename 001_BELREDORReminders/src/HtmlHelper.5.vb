' Builds the browser-side JavaScript for the reminder calendar page as plain strings, which the
' host can inject into an embedded page whose script calls back into it through window.external.
' Each script is written inside a VB CDATA XML literal so multi-line JavaScript needs no quote or
' escape handling. GetCalendarJS joins the week/day calendar script, the GetRomeJS output and the
' slim scroll bar script into one block. The popover script from GetContextMenuJS calls
' getElementsByClassName, which is defined in the week calendar script, so both must be loaded in
' the same page before any popover function runs.
Imports BELREDOR.Common

Partial Public Class HtmlHelper

  ''' <summary>
  ''' Returns the popover and menu script. togglecontextmenu acts on the element with id 'au_' +
  ''' mid: it hides the element if it is showing, otherwise it positions and shows it.
  ''' hidepopovermenu hides every .popover element and strips the substring 'show' from the class of
  ''' every settingdropdown-content element, so any open dropdown closes.
  ''' </summary>
  Public Shared Function GetContextMenuJS() As String
    ' The element name only wraps the CDATA text and never appears in the returned string.
    Dim js As New XElement(XName.Get("js", ""))
    ' showackusers briefly displays the popover to measure it and fixes the content area at 200px
    ' when the popover is taller than 200px. It starts from a top centred on the anchor, then
    ' keeps it inside the scrolled area or the parent's bottom, and finally clamps it to 0 before
    ' adding adjusttop. Example: popheight 300 and adjusttop 20 give top -130; with scrollTop 0
    ' and parent offsetTop 100, -130 < -100, so top becomes -100, then 0, then 20px.
    js.Add(New XCData(<![CDATA[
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
]]>.Value))
    ' Value yields the element's text, which is the raw script without XML escaping.
    Return js.Value
  End Function

  ''' <summary>
  ''' Scripts are joined with CRLF in a fixed order: week calendar, then GetRomeJS, then the slim
  ''' scroll bar. If GetWeekSlimScrollBarJS fails it contributes an empty string, and the other two
  ''' parts are still returned.
  ''' </summary>
  Public Shared Function GetCalendarJS() As String
    Return GetWeekCalendarJS() + vbCrLf + GetRomeJS() + vbCrLf + GetWeekSlimScrollBarJS()
  End Function

  ''' <summary>
  ''' Returns the SlimScrollBarHtml script followed by a SLIM_FINDER assignment. SLIM_FINDER returns
  ''' a list holding #event-holder, flagged narrow, only when that element exists and has a height
  ''' above zero; otherwise the list is empty.
  ''' </summary>
  Public Shared Function GetWeekSlimScrollBarJS() As String
    Try
      Dim strings As New XElement(XName.Get("string", ""))
      strings.Add(New XCData(<![CDATA[
SLIM_FINDER = function () {
  var out = [];
  var holder = document.getElementById('event-holder');
  if (holder && holder.offsetHeight > 0) out.push({ el: holder, narrow: true });
  return out;
};
]]>.Value))
      Dim js As String = strings.Value
      ' The finder is appended after the shared scroll bar script, so this assignment runs after
      ' that script has loaded.
      Return SlimScrollBarHtml.GetJS() + vbCrLf + js
    Catch ex As Exception
      ' Any failure is logged and then falls through to the empty string below, rather than being
      ' thrown to the caller.
      Func.LogData("Calendar GetWeekSlimScrollBarJS", ex)
    End Try
    Return String.Empty
  End Function

  ''' <summary>
  ''' Returns the week and day view script. Its getElementsByClassName matches whole class tokens
  ''' through a regex, so 'event' matches "event last" but not "event-group". The isnextweek and
  ''' ispreviousweek flags are cleared right after the synchronous host call returns, so they only
  ''' block re-entry during that call. nextday and previousday reuse the same two flags. init must
  ''' run before setdatetbox, because setdatetbox uses the WEEKDPICKER that init creates.
  ''' </summary>
  Public Shared Function GetWeekCalendarJS() As String
    Dim js As New XElement(XName.Get("js", ""))
    ' refreshweekdots rebuilds each li of every .week-day list from groups eg0 to eg6. Example:
    ' with events only on day 0 and WEEKTODAYIDX 2, the first three li get '', 'empty' and 'empty
    ' today'. addevent appends the new row, then moves it before the first older row whose sorder
    ' is larger; existing 1 and 5 with a new 3 give 1, 3, 5. removelastborder marks the last row
    ' of each group except the final non-empty one. A row can exist once per day as dvid_0 to
    ' dvid_6, so deleteevent removes all seven ids.
    js.Add(New XCData(
<![CDATA[
var isnextweek = false, ispreviousweek = false;
Element.prototype.remove = function () {
  this.parentElement.removeChild(this);
}
Date.prototype.addDate = function (day) {
	var currentDate = new Date(this);
	currentDate.setDate(currentDate.getDate() + day);
	return currentDate;
}
function setbodyclassname(classname){
   document.body.className =classname;
}
function focusbody() {
  var el = document.getElementsByTagName("body")[0];
  el.focus();
  return;
  var myvar = setTimeout(
     function () {
       var el = document.getElementsByTagName("body")[0];
       if (el != null) {
         clearTimeout(myvar);
         el.focus();
       }
     }
  , 2);
}
function getElementsByClassName(node, classname) {
	var a = [];
	var re = new RegExp('(^| )' + classname + '( |$)');
	if (node) {
		var els = node.getElementsByTagName("*");
		for (var i = 0, j = els.length; i < j; i++)
			if (re.test(els[i].className)) a.push(els[i]);
	}
	return a;
}
function mouseoveroutimage(that,img){
 that.src = img;
}
function clearweek() {
	document.getElementById('event-container').innerHTML = '';
}
function nextweek() {
	if (isnextweek == false) {
		isnextweek = true;
		window.external.GoNextWeek();
		isnextweek = false;
	}
}
function previousweek() {
	if (ispreviousweek == false) {
		ispreviousweek = true;
		window.external.GoPreviousWeek();
		ispreviousweek = false;
	}
}
function addmyevents(html) {
	var eventholder = document.getElementById("event-container");
	eventholder.innerHTML = html;
	removelastborder();
}
function focustoday(eid) {
	var ele = document.getElementById(eid);
	if (!ele) return;
	/*Plain offsetTop maths against the scroller, replacing the jQuery custom
	  scrollbar's scrollTo. The offsetParent chain is walked up to #event-holder
	  rather than trusting one offsetTop, so a positioned wrapper around a row
	  cannot throw the measurement off.*/
	var holder = document.getElementById('event-holder');
	if (!holder) return;
	var top = 0, node = ele;
	while (node && node != holder) {
		top += node.offsetTop;
		node = node.offsetParent;
	}
	holder.scrollTop = top;
}
function updateweekheader(html) {
	var ele = document.getElementById('weektitle');
	ele.innerHTML = html;
  setweektextboxwidth();
}
function setweektextboxwidth() {
  var ele = document.getElementById('weektitle');
  var tbox = document.getElementById('txtweekcalendar');
  tbox.style.width = ele.offsetWidth + 'px';
  tbox.style.marginLeft = ((ele.offsetWidth + 8) * -1) + 'px';
}
var WEEKTODAYIDX = -1;
function updateweekdays(todayidx) {
  WEEKTODAYIDX = parseInt(todayidx);
  refreshweekdots();
}
//the dot under a day letter means that day holds at least one event. always derive it
//from the list itself, so add / delete keep it right without a full week reload.
function refreshweekdots() {
  var has = [];
  for (var d = 0; d <= 6; d++) {
    var par = document.getElementById('eg' + d);
    has[d] = (par && getElementsByClassName(par, 'event').length > 0) ? 1 : 0;
  }
  var uls = getElementsByClassName(document.body, 'week-day');
  for (var u = 0; u < uls.length; u++) {
    var lis = uls[u].getElementsByTagName('li');
    for (var i = 0; i < lis.length; i++) {
      var c = has[i] ? '' : 'empty';
      if (i == WEEKTODAYIDX) c = c + ' today';
      lis[i].className = c;
    }
  }
}
function removelastborder() {
	var evegroups = getElementsByClassName(document.body, 'event-group')
	var dayevents;
	for (var i = 0; i < evegroups.length; i++) {
		dayevents = getElementsByClassName(evegroups[i], 'event');
		for (var j = 0; j < dayevents.length; j++) {
			dayevents[j].className = dayevents[j].className.replace(/last/g, '');
		}
		if (dayevents.length > 0 && i < evegroups.length - 1) {
			dayevents[dayevents.length - 1].className = dayevents[dayevents.length - 1].className + ' last';
		}
	}
  for (var i = evegroups.length - 1; i >= 0; i--) {
	  dayevents = getElementsByClassName(evegroups[i], 'event');
	  if (dayevents.length > 0) {
	    dayevents[dayevents.length - 1].className = dayevents[dayevents.length - 1].className.replace(/last/g, '');
	    break;
	  }
	}
  //event-header
	var eheaders = getElementsByClassName(document.body, 'event-header');
	if (eheaders.length > 0) {
	  for (var i = 0; i < eheaders.length; i++) {
	    eheaders[i].className = eheaders[i].className.replace(/first/g, '');
	  }
	  eheaders[0].className = eheaders[0].className + ' first';
	}
}
function reseteventheader() {
	var evegroups = getElementsByClassName(document.body, 'event-group')
	var dayevents;
	for (var i = 0; i < evegroups.length; i++) {
		dayevents = getElementsByClassName(evegroups[i], 'event');
		if (dayevents.length == 0) {
      if (getElementsByClassName(evegroups[i], 'event-header').length > 0) {
        getElementsByClassName(evegroups[i], 'event-header')[0].remove();
      }
		}
	}
	refreshweekdots();
}
function deleteevent(dvid) {
	var ele;
	for (var i = 0; i <= 6; i++) {
		ele = document.getElementById(dvid + '_' + i);
		if (ele) ele.remove();
	}
	refreshweekdots();
}
function addevent(dindx, dvid, headerhtml, html, sorder) {
	var par = document.getElementById("eg" + dindx);
	if (!par) return;
	var dvheader = document.getElementById("day" + dindx);
	if (!dvheader) {
		par.innerHTML = headerhtml;
	}
	sorder = parseInt(sorder);
	par.innerHTML = par.innerHTML + html;
	var dayevents = getElementsByClassName(par, 'event');
	var daysorder = 0;
	var curevent = document.getElementById(dvid + '_' + dindx);
	for (var j = 0; j < dayevents.length - 1; j++) {
		daysorder = parseInt(dayevents[j].getAttribute('sorder'));
		if (daysorder > sorder) {
			par.insertBefore(curevent, dayevents[j]);
			break;
		}
	}
	refreshweekdots();
}
function openevent(that, e) {
  that.setAttribute('selected','1');
  window.external.OpenEvent(that.getAttribute('eid'),that.getAttribute('etype'),that.getAttribute('edate'), 0, that.getAttribute('rsid'));
}
function editevent(dvid, e) {
  e.preventDefault();
  var par = document.getElementById(dvid);
  par.setAttribute('selected','1');
  window.external.OpenEvent(par.getAttribute('eid'),par.getAttribute('etype'),par.getAttribute('edate'), 1, par.getAttribute('rsid'));
}
function ondatechange(that) {
  window.external.OnDateChange(that.value);
}
function setdatetbox(dt) {
  var tbox = document.getElementById('txtweekcalendar');
  if(tbox.value == dt) return;
  WEEKDPICKER.destroy();
  tbox.value = dt;
  WEEKDPICKER.restore();
}

function changecalendarview(isdayview) {
  var dayview = getElementsByClassName(document.body, 'day-view')[0];
  var weekview = getElementsByClassName(document.body, 'week-view')[0];

  dayview.style.display = 'none';
  weekview.style.display = 'none';
  if (isdayview == '1') {
    dayview.style.display = 'block';
  } else {
    weekview.style.display = 'block';
  }
}
function setdayviewdatetbox(dt) {
  //DAYDPICKER.destroy();
  document.getElementById('txtdaycalendar').value = dt;
  //DAYDPICKER.restore();
}
function updatedayheader(html) {
  var ele = document.getElementById('daytitle');
  ele.innerHTML = html;
  setdaytextboxwidth();
}
function setdaytextboxwidth() {
  var ele = document.getElementById('daytitle');
  var tbox = document.getElementById('txtdaycalendar');
  tbox.style.width = ele.offsetWidth + 'px';
  tbox.style.marginLeft = ((ele.offsetWidth + 8) * -1) + 'px';
}
function nextday() {
	if (isnextweek == false) {
		isnextweek = true;
		window.external.GoNextDay();
		isnextweek = false;
	}
}
function previousday() {
	if (ispreviousweek == false) {
		ispreviousweek = true;
		window.external.GoPreviousDay();
		ispreviousweek = false;
	}
}
function mediamatch(x) {
  if (x.matches) { // If media query matches
    setweektextboxwidth();
  }
}
function deselectallevent() {
  var par = document.getElementById('event-container');
  var events = getElementsByClassName(par, 'event');
  for (var i = 0; i < events.length; i++) {
    events[i].className = events[i].className.replace(/active/g, '');
  }
}
function selectevent(eventid) {
  var ele = document.getElementById(eventid);
  if (ele) {
    deselectallevent();
    ele.className = ele.className + ' active';
  }
}
function getactiveeventdate() {
  var par = document.getElementById('event-container');
  var events = getElementsByClassName(par, 'event');
  for (var i = 0; i < events.length; i++) {
    if (events[i].className.indexOf('active') > -1) {
      return events[i].getAttribute('edate');
    }
  }
}
function toggleselectevent(eventid) {
  var ele = document.getElementById(eventid);
  if (ele) {
    if(ele.hasAttribute('selected')){
      ele.removeAttribute('selected');
      return;
    }
    if (ele.className.indexOf('active') == -1) {
      deselectallevent();
      ele.className = ele.className + ' active';
    } else {
      deselectallevent();
    }
  }
}
function selecteventandassign(eventid) {
  toggleselectevent(eventid);
  window.external.SelectedEvent(eventid);
}
function selecteventinweek(eventid){
  var matchele;
  var par;
  for (i = 0 ; i <= 6; i++) {
    par = document.getElementById('eg' + i);
    var ele = document.getElementById(eventid + '_'+i);
    if (ele) {
      if (!matchele) matchele = ele;
      if (par.className.indexOf('finished') > -1) continue;
      matchele = ele;
      break;
    }
  }
  if (matchele) {
    deselectallevent();
    matchele.className = matchele.className + ' active';
  }
}
function showpastevents(that) {
  var evegroups = getElementsByClassName(document.body, 'event-group')
  var dayevents;
  for (var i = 0; i < evegroups.length; i++) {
    if (evegroups[i].className.indexOf('finished') > -1) {
      evegroups[i].className = evegroups[i].className.replace(/hide/g, '');
    }
  }
  that.style.display = 'none';
}
function checkpasteventsexists() {
  var evegroups = getElementsByClassName(document.body, 'event-group')
  var headercnt = 0;
  for (var i = 0; i < evegroups.length; i++) {
    if (evegroups[i].className.indexOf('finished') > -1) {
      if (getElementsByClassName(evegroups[i], 'event-header').length > 0) {
        headercnt += 1;
        break;
      }
    }
  }
  if (headercnt == 0) {
    document.getElementById('prevmsg').style.display = 'none';
  }
}
function updateeventdismissed(dvid, dindx) {
  var ele = document.getElementById(dvid + '_' + dindx);
  ele.className += ' dismissed';
}
function changeimgonmouseover(that) {
  if (that.className.indexOf('active') > -1) return;
  var mouseinimg = that.getAttribute('mouseinimg');
  var mouseoutimg = that.getAttribute('mouseoutimg');

  if (that.src.indexOf(mouseinimg) > -1) {
    that.src = that.src.replace(mouseinimg, mouseoutimg);
  } else {
    that.src = that.src.replace(mouseoutimg, mouseinimg);
  }
}
function activecalendarview(view) {
  var imgweekview = document.getElementById('img-weekview');
  var imgdayview = document.getElementById('img-dayview');
  var img;

  imgweekview.className = imgweekview.className.replace(/active/g, '');
  imgdayview.className = imgdayview.className.replace(/active/g, '');
  imgweekview.src = imgweekview.src.replace(imgweekview.getAttribute('mouseinimg'), imgweekview.getAttribute('mouseoutimg'));
  imgdayview.src = imgdayview.src.replace(imgdayview.getAttribute('mouseinimg'), imgdayview.getAttribute('mouseoutimg'));

  if (view == 'D') {
    imgdayview.className += ' active';
    img = imgdayview;
  } else {
    imgweekview.className += ' active';
    img = imgweekview;
  }
  var mouseinimg = img.getAttribute('mouseinimg');
  var mouseoutimg = img.getAttribute('mouseoutimg');
  img.src = img.src.replace(mouseoutimg, mouseinimg);
}
function setalerleavemanagment(val, src) {
  //var img = document.getElementById('img-monthview');
  var lileaveapprove = document.getElementById('lileaveapprove');

  //img.className = img.className.replace(/active/g, '');
  lileaveapprove.style.display = 'none';
  if (parseInt(val) > 0) {
    //img.className += ' active';
    lileaveapprove.style.display = 'inline-block';
  }
  //img.src = src;
}
function toggleleavemanagment(val) {
  var img = document.getElementById('img-lemanage');
  if(val =='1'){
    img.style.display='inline-block';
  }else {
    img.style.display='none';
  }
}
function togglemonthviewimg(val) {
  var img = document.getElementById('img-monthview');
  if(val =='1'){
    img.style.display='inline-block';
  }else {
    img.style.display='none';
  }
}
function togglelodingimg(val) {
  var liloading = document.getElementById('liloading')
  if ( parseInt(val) == 1) {
    liloading.style.display = 'inline';
  } else {
    liloading.style.display = 'none';
  }
}
function mediainit() {
  if (!window.matchMedia) return; //ie >= 10
  var x250 = window.matchMedia("(max-width: 250px)");
  //mediamatch(x); // Call listener function at run time
  x250.addListener(mediamatch); // Attach listener function on state changes

  var x300 = window.matchMedia("(max-width: 300px)");
  x300.addListener(mediamatch);

  var x400 = window.matchMedia("(max-width: 400px)");
  x400.addListener(mediamatch);

  var x500 = window.matchMedia("(max-width: 500px)");
  x500.addListener(mediamatch);

  var xmin500 = window.matchMedia("(min-width: 500px)");
  xmin500.addListener(mediamatch);
}
var WEEKDPICKER, DAYDPICKER;
function init(){
  WEEKDPICKER = rome(txtweekcalendar, { time: false, weekStart: 1 });
  //DAYDPICKER = rome(txtdaycalendar, { time: false, weekStart: 1 });
  mediainit();
}
]]>.Value))
    ' openevent and editevent set a 'selected' attribute on the row, passing 0 or 1 to OpenEvent.
    ' The next toggleselectevent on that row only removes the attribute and returns without
    ' changing the active state. setweektextboxwidth lays the textbox over the title; a 120px
    ' title gives a 120px box with margin-left -128px. selecteventinweek prefers a copy outside a
    ' 'finished' group and falls back to the first copy it found.
    Return js.Value
  End Function


End Class
