Partial Public Class HtmlHelper
  ''' <summary>
  ''' Returns the JavaScript for the popover and dropdown menus as a single string for the page.
  ''' </summary>
  Public Shared Function GetContextMenuJS() As String
    ' Popover script for acknowledgement lists. It calls getElementsByClassName from
    ' GetWeekCalendarJS, so both scripts must be on the same page. showackusers shows the popover
    ' briefly as a block so offsetHeight and offsetWidth can be measured, then hides it while it
    ' computes the position. The content is capped at 200px only when the whole popover is taller
    ' than 200px. The first estimate centres it on adjusttop. With a popheight of 300 and an
    ' adjusttop of 10, top is -140. That is then limited by the scroll position or the document
    ' height, raised to 0 if it is negative, and adjusttop is added. In this example the final top
    ' is 10px. Inside a reminder-round-box the page scroll is ignored by setting scrollTop to 0.
    ' showsettingsmenu ignores its arguments and leaves the menu to the host.
    Dim xele As XElement = <js><![CDATA[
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
    ' Value returns the CDATA text as written, so the script can contain < and & without XML
    ' escaping.
    Return xele.Value
  End Function

  ''' <summary>
  ''' Returns the full calendar script: the week and day view code followed by the date picker
  ''' library.
  ''' </summary>
  Public Shared Function GetCalendarJS() As String
    ' The week script's init calls rome() and the picker's destroy and restore, so the rome script
    ' has to be part of the same injected text and be loaded before init runs.
    Return GetWeekCalendarJS() & vbCrLf & GetRomeJS()
  End Function

  ''' <summary>
  ''' Returns only the calendar view script. Calls to window.external go to the host window, which
  ''' has to provide GoNextWeek, GoPreviousWeek, GoNextDay, GoPreviousDay, OpenEvent, OnDateChange,
  ''' SelectedEvent and ShowContextMenu.
  ''' </summary>
  Public Shared Function GetWeekCalendarJS() As String
    ' Page globals hold the script's state: WEEKTODAYIDX, WEEKDPICKER (set by init), and the
    ' isnextweek and ispreviousweek flags, which week and day navigation share. Each day d from 0
    ' to 6 has a group 'eg'+d, and an event's element id is its id plus '_'+d, so deleteevent
    ' tries 'r5_0' through 'r5_6'. addevent appends the new html, then moves it before the first
    ' earlier event with a larger sorder. With existing orders 1 and 4, a new order 3 lands
    ' between them, and a tie stays after. Adding and deleting both end with refreshweekdots,
    ' which rebuilds the day dots from the lists.
    Dim xele As XElement = <js><![CDATA[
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
	//ele.scrollIntoView();
  $("#event-holder").mCustomScrollbar("scrollTo", ele);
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
function changecustomscrollbartheme(theme) {
  $("#event-holder").mCustomScrollbar("destroy"); // Destroy the current instance
  setcustomscrollbar(theme);
}
function setcustomscrollbar(theme) {
  $("#event-holder").mCustomScrollbar({
    theme: theme,
    scrollInertia: 300,
    autoExpandScrollbar: false
  });
}

var WEEKDPICKER, DAYDPICKER;
function init(theme){
  WEEKDPICKER = rome(txtweekcalendar, { time: false, weekStart: 1 });
  //DAYDPICKER = rome(txtdaycalendar, { time: false, weekStart: 1 });
  mediainit();
  setcustomscrollbar(theme);
}
]]></js>
    ' Returns the script text exactly as written in the CDATA section above.
    Return xele.Value
  End Function
End Class
