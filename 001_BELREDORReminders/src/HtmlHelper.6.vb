' Supplies two browser scripts as plain strings, each built by putting a multi-line JavaScript
' literal into a CDATA node of a throwaway <js/> element and reading its text back. The leave
' script drives a leave-request form. Duration changes rebuild the layout, while half-day buttons,
' date fields and day counts all end in updatehalfdaydetails. That function asks the host through
' window.external for values returned as '||'-separated strings and writes them into the page. The
' leave script also switches between the edit form, a loading panel and an event display, and
' fills a read-only leave view. The activity script collapses and expands an activity list.
Partial Public Class HtmlHelper

  ''' <summary>
  ''' The script finds elements by fixed ids such as cboduration, txtstartdate and row-halfday, and
  ''' calls host methods such as GetHalfDayDetails and changelanguage on window.external, so the
  ''' page and the host must provide both. Duration 1 gives an hours layout and 2 a date layout.
  ''' togglehalfday ignores buttons whose class contains 'disabled'; togglehalfdayonly then clears
  ''' 'active' from all three single-day buttons before marking the clicked one, so only one stays
  ''' selected. tooglehalfdayleave stops the click from bubbling and flips a span's day attribute
  ''' between '0.5' and '1', the strings updatehalfdaydetails compares against.
  ''' </summary>
  Public Shared Function GetLeaveJS() As String
    ' The element only holds the script and is never written out as XML; its Value later hands
    ' back the CDATA text exactly as added, without tags or delimiters. Inside the Visual Basic
    ' literal each doubled quote becomes one double quote in the script, so
    ' getElementById(""cboactions"") reaches the browser with ordinary quotes, while single-quoted
    ' JavaScript strings need no doubling.
    Dim js As XElement = <js/>
    ' updatehalfdaydetails returns at once unless cboactions holds ReminderType.LEAVE. For
    ' duration 2 an empty date takes the other's value, and only differing dates count as a range.
    ' A range reads each span's day attribute, a single day reads the 'active' class, and each
    ' flag ends up 1 or undefined. Duration 1 calls GetTotalHoursDetails and uses fields 2 and 3
    ' only. Otherwise GetHalfDayDetails returns five fields: start caption, finish caption, day
    ' count, start label and finish label; an empty reply hides the half-day row. Example: 1.5
    ' days over two dates sets the start span to 0.5, so its label gains ', 2nd half'.
    js.Add(New XCData("
function updatehalfdaydetails(){
  var remindertype = document.getElementById(""cboactions"").value; 
  if(parseInt(remindertype) != ReminderType.LEAVE){
    return;
  }
  var duration = document.getElementById(""cboduration"").value;
  var singledaybox = document.getElementById('singledaybox');
  var rangestartbox = document.getElementById('rangestartbox');
  var rangefinishbox = document.getElementById('rangefinishbox');
  var sdate = document.getElementById('txtstartdate').value;
  var edate = document.getElementById('txtenddate').value;
  var txtstarttime = document.getElementById(""txtstartdatetime"");
  var txtendtime = document.getElementById(""txtenddatetime"");
  var firstfullday = document.getElementById('firstfullday');
  var firsthalfday = document.getElementById('firsthalfday');
  var secondhalfday = document.getElementById('secondhalfday');
  //var finishsecondhalfday = document.getElementById('finishsecondhalfday');
  var cstarthalfday = document.getElementById('cstarthalfday');
  var crangestartday = document.getElementById('crangestartday');
  var rangestartday = document.getElementById('rangestartday');
  var crangefinishday = document.getElementById('crangefinishday');
  var rangefinishday = document.getElementById('rangefinishday');
  var ctotalleaveday = document.getElementById('ctotalleaveday');
  var rowhalfday = document.getElementById('row-halfday');
  var txtnoofdays = document.getElementById('txtnoofdays');
  var sdpitem1 = document.getElementById('sd-p-item1');
  var sdpitem2 = document.getElementById('sd-p-item2');
  var fdpitem1 = document.getElementById('fd-p-item1');
  var fdpitem2 = document.getElementById('fd-p-item2');
  var isfirsthalfday, issecondhalfday, isfinishsecondhalfday;
  var israngeduration = true;

  if(duration == 2){
    if(sdate =='') sdate = edate;
    if(edate =='') edate = sdate;
  }
  if(sdate==edate || duration != 2){
    israngeduration = false;
  }
  if(israngeduration){
    if(rangestartday.getAttribute('day') == '0.5') isfirsthalfday=1;
    if(rangefinishday.getAttribute('day') == '0.5') isfinishsecondhalfday=1;
  }else{
    if(firsthalfday.className.indexOf('active') > -1) isfirsthalfday=1;
    if(secondhalfday.className.indexOf('active') > -1) issecondhalfday=1;
  }
  var details;
  var adetails;
  if(duration == 1){ //permission
    details = window.external.GetTotalHoursDetails(txtstarttime.value, txtendtime.value);
    rowhalfday.style.display ='none';
    if(details!='') {
      adetails = details.split('||');
      txtnoofdays.value = adetails[2];
      updatesdatealert(adetails[3]);
    }
    return;
  }
  details = window.external.GetHalfDayDetails(duration, sdate, edate, isfirsthalfday, issecondhalfday, isfinishsecondhalfday);
  if(details=='') {
    rowhalfday.style.display ='none';
    return;
  }
  rowhalfday.style.display ='block';
  adetails = details.split('||');
  cstarthalfday.innerHTML = adetails[0];
  crangestartday.innerHTML = adetails[0];
  if(isfirsthalfday ==1){
    rangestartday.innerHTML = adetails[3] + ', 2nd half';
  }else{
    rangestartday.innerHTML = adetails[3];
  }
  sdpitem1.innerHTML =adetails[3];
  sdpitem2.innerHTML =adetails[3] + ', 2nd half';

  //crangestartday.innerHTML = adetails[1]; //old
  //if(adetails[1]==''){
    //rangestartbox.style.display ='none';
  //}else{
    //rangestartbox.style.display ='inline-block';
  //}
  crangefinishday.innerHTML = adetails[1];
  if(isfinishsecondhalfday == 1){
    rangefinishday.innerHTML = adetails[4] + ', 1st half';
  }else{
    rangefinishday.innerHTML = adetails[4];
  }
  fdpitem1.innerHTML = adetails[4];
  fdpitem2.innerHTML = adetails[4] + ', 1st half';

  firstfullday.style.display = 'none';
  
  singledaybox.style.display ='none';
  rangestartbox.style.display ='none';
  rangefinishbox.style.display ='none';

  if(israngeduration == false){
    singledaybox.style.display ='inline-block';
    //rangefinishbox.style.display ='none';
    secondhalfday.className = secondhalfday.className.replace(/disabled/g, '');
    firstfullday.style.display = 'inline-block';
  }else{
    rangestartbox.style.display ='inline-block';
    rangefinishbox.style.display ='inline-block';

    //secondhalfday.className += ' disabled';
    //secondhalfday.className = secondhalfday.className.replace(/active/g, '');
  }
  if(israngeduration == false){ //oneday
    secondhalfday.className = secondhalfday.className.replace(/disabled/g, '');
    firstfullday.style.display = 'inline-block';
  }
  if(firstfullday.style.display == 'inline-block'){
    if(isfirsthalfday != 1 && issecondhalfday != 1){
      firstfullday.className += ' active';
    }
  }
  //ctotalleaveday.innerHTML = 'Total: ' + adetails[3]; //old
  txtnoofdays.value = adetails[2];
}
function togglehalfday(that) {
  if (that.className.indexOf('disabled') > -1) {
    return;
  }
  /*var rangefinishbox = document.getElementById('rangefinishbox');
  if (rangefinishbox.style.display == 'inline-block') {
    togglefinishhalfday(that);
  } else {*/
    togglehalfdayonly(that);
  //}
  updatehalfdaydetails();
}
function togglehalfdayonly(that) {
  var firstfullday, firsthalfday, secondhalfday;
  firstfullday = document.getElementById('firstfullday');
  firsthalfday = document.getElementById('firsthalfday');
  secondhalfday = document.getElementById('secondhalfday');

  firstfullday.className = firstfullday.className.replace(/active/g, '');
  firsthalfday.className = firsthalfday.className.replace(/active/g, '');
  secondhalfday.className = secondhalfday.className.replace(/active/g, '');
  that.className += ' active';
}
function togglefinishhalfday(that) {
  if (that.className.indexOf('active') > -1) {
    that.className = that.className.replace(/active/g, '');
  } else {
    that.className += ' active';
  }
  updatehalfdaydetails();
}
function setdefaultleavetime(){
  var txtstartdate = document.getElementById('txtstartdate');
  var txtstarttime = document.getElementById(""txtstartdatetime"");
  var txtendtime = document.getElementById(""txtenddatetime"");

  if(txtstarttime.value ==''){
    txtstarttime.value = window.external.GetCurrentTime(txtstartdate.value);
    if(STARTIMETPICKER){
      STARTIMETPICKER.setValue(txtstarttime.value);
    }
  }
  if(txtendtime.value ==''){
    txtendtime.value = window.external.GetFinishTime(txtstarttime.value);
    if(ENDTIMEPICKER){
      ENDTIMEPICKER.setValue(txtendtime.value);
    }
  }
}
function leavedurationchange(that) {
  var par = document.getElementById('row-halfday');
  var singledaybox = document.getElementById('singledaybox');
  var rangestartbox = document.getElementById('rangestartbox');
  var rangefinishbox = document.getElementById('rangefinishbox');
  var firstfullday = document.getElementById('firstfullday');
  var firsthalfday = document.getElementById('firsthalfday');
  var secondhalfday = document.getElementById('secondhalfday');
  var rangefinishday = document.getElementById('rangefinishday');
  //var finishsecondhalfday = document.getElementById('finishsecondhalfday');
  var txtstartdate = document.getElementById('txtstartdate');
  var txtenddate = document.getElementById('txtenddate');
  var dvstartdate = document.getElementById('row-date');
  var dvfinishdate = document.getElementById('row-finishdate');
  var txtstarttime = document.getElementById(""txtstartdatetime"");
  var imgstarttime = document.getElementById(""imgstarttime"");
  var txtendtime = document.getElementById(""txtenddatetime"");
  var imgendtime = document.getElementById(""imgendtime"");
  var lblstartdate = document.getElementById('lblstartdate');
  var lblfinishdate = document.getElementById('lblfinishdate');
  var colfinishdate = document.getElementById('col-finishdate');
  var colnoofdays = document.getElementById('col-noofdays');
  var lblnoofdays = document.getElementById('lblnoofdays');

  firstfullday.className = firstfullday.className.replace(/active/g, '');
  firsthalfday.className = firsthalfday.className.replace(/active/g, '');
  secondhalfday.className = secondhalfday.className.replace(/active/g, '');
  rangefinishday.className = rangefinishday.className.replace(/active/g, '');
  //finishsecondhalfday.className = finishsecondhalfday.className.replace(/active/g, '');
  dvstartdate.className = dvstartdate.className.replace(/houronly/g, '');
  dvfinishdate.className = dvfinishdate.className.replace(/houronly/g, '');
  dvstartdate.className = dvstartdate.className.replace(/dateonly/g, '');
  dvfinishdate.className = dvfinishdate.className.replace(/dateonly/g, '');

  txtstartdate.style.display = 'block';
  txtenddate.style.display = 'block';
  dvfinishdate.style.display = 'block';
  txtstarttime.style.display = 'inline';
  imgstarttime.style.display = 'inline';
  txtendtime.style.display = 'inline';
  imgendtime.style.display = 'inline';
  firstfullday.style.display = 'none';
  colnoofdays.style.display = 'none';

  dvstartdate.className = dvstartdate.className.replace(/column-100/g, 'column-only-30');
  colfinishdate.className = colfinishdate.className.replace(/control-box-60/g, '');

  lblstartdate.innerHTML = window.external.changelanguage('Start Date');
  lblfinishdate.innerHTML = window.external.changelanguage('End Date');

  colfinishdate.className += ' control-box-60';
  colnoofdays.style.display = 'inline-block';
  lblnoofdays.innerHTML = window.external.changelanguage('No of Days');

  switch (parseInt(that.value)) {
    case 1: //permission
      par.style.display = 'none';
      //txtstartdate.style.display = 'none';
      txtenddate.style.display = 'none';
      // Marks the START row as well, so the CSS can widen it for this duration
      // only - Time Off is the one layout where the left half carries a date AND
      // a time while the right half carries a time only. The reset at the top of
      // this function already strips houronly from dvstartdate, so no extra
      // clean up is needed when the duration changes back.
      dvstartdate.className += ' houronly';
      dvfinishdate.className += ' houronly';
      lblstartdate.innerHTML = window.external.changelanguage('Start Time');
      lblfinishdate.innerHTML = window.external.changelanguage('End Time');
      lblnoofdays.innerHTML = window.external.changelanguage('Total Hours');
      setdefaultleavetime();
      break;
    case 2: //one day
      par.style.display = 'block';
      firstfullday.style.display = 'inline-block';
      firstfullday.className += ' active';
      rangestartbox.style.display = 'none';
      rangefinishbox.style.display = 'none';
      secondhalfday.className = secondhalfday.className.replace(/disabled/g, '');
      txtstarttime.style.display = 'none';
      imgstarttime.style.display = 'none';
      txtendtime.style.display = 'none';
      imgendtime.style.display = 'none';
      // Both time boxes are hidden for Leave, so each cell holds a DATE alone -
      // but the date keeps the 50pc it is given for sharing a cell with a time,
      // and the end date is inside a 60pc column on top of that, which is what
      // clipped it to ""09/03/"". The class lets the CSS give the dates the whole
      // cell for this duration only; both resets above strip it.
      dvstartdate.className += ' dateonly';
      dvfinishdate.className += ' dateonly';
      //colfinishdate.className += ' control-box-60';
      //colnoofdays.style.display = 'inline-block';
      //txtenddate.style.display = 'none';
      //dvfinishdate.style.display = 'none';
      //dvstartdate.className = dvstartdate.className.replace(/column-only-30/g, 'column-100');
      //lblstartdate.innerHTML = 'Date';
      break;
    case 2: //leave
      par.style.display = 'block';
      rangestartbox.style.display = 'inline-block';
      rangefinishbox.style.display = 'inline-block';
      secondhalfday.className += 'disabled';
      firsthalfday.className += ' active';
      //finishsecondhalfday.className += ' active';
      txtstarttime.style.display = 'none';
      imgstarttime.style.display = 'none';
      txtendtime.style.display = 'none';
      imgendtime.style.display = 'none';
      colfinishdate.className += ' control-box-60';
      colnoofdays.style.display = 'inline-block';

      var resultdate = window.external.GetDefaultStartFinishDate(txtstartdate.value, txtenddate.value);
      if(resultdate != ''){
        var adate = resultdate.split(""||"");
        if(adate[0] != txtstartdate.value){
          txtstartdate.value = adate[0];
          if (STARTDATEPICKER) STARTDATEPICKER.setValue(adate[0]);
        }
        if(adate[1] != txtenddate.value){
          txtenddate.value = adate[1];
          if (ENDDATEPICKER) ENDDATEPICKER.setValue(adate[1]);
        }
      }
      break;
  }
  updatehalfdaydetails();
}
function setleavetypeoptions(options){
  var cboleavetype = document.getElementById('cboleavetype');
  cboleavetype.innerHTML = '';
  var aoptions = options.split("";"");
  var soption,option;
  for(var i=0;i<aoptions.length;i++){
    soption = aoptions[i].split(""^"");
    option = document.createElement(""option"");
    option.text = soption[1];
    option.value = soption[0];
    cboleavetype.add(option);
  }
}
function selectleaveoptions(leavetype, duration, isfirsthalfday, issecondhalfday, isrange){
  document.getElementById('cboleavetype').value = leavetype;
  var cboduration = document.getElementById(""cboduration"");
  var firsthalfday = document.getElementById('firsthalfday');
  var secondhalfday = document.getElementById('secondhalfday');
  //var finishsecondhalfday = document.getElementById('finishsecondhalfday');

  cboduration.value = duration;
  leavedurationchange(cboduration);
  if(isrange == '0'){
    firsthalfday.className = firsthalfday.className.replace(/active/g, '');
    secondhalfday.className = secondhalfday.className.replace(/active/g, '');
    firstfullday.className = firstfullday.className.replace(/active/g, '');

    if(isfirsthalfday=='1'){
      firsthalfday.className += ' active';
    }else if(issecondhalfday=='1'){
      secondhalfday.className += ' active';
    }else{
      firstfullday.className += ' active';
    }
  }else{
    var rangestartday = document.getElementById('rangestartday');
    var rangefinishday = document.getElementById('rangefinishday');

    if(isfirsthalfday=='1'){
      rangestartday.setAttribute('day', '0.5');
    }
    if(issecondhalfday=='1'){
      rangefinishday.setAttribute('day', '0.5');
    }
  }
  updatehalfdaydetails();
  //if(isfinishfirsthalfday=='1'){
    //finishsecondhalfday.className += ' active';
  //}else{
    //finishsecondhalfday.className = finishsecondhalfday.className.replace(/active/g, '');
  //}
}
function toggleeventdisplay(val) {
  var main = document.getElementById('main');
  var eventdisplay = document.getElementById('event_display');
  var loading = document.getElementById('loading');
  var discussion = document.getElementById('discussion');

  loading.style.display = 'none';
  if (parseInt(val) == 1) {
    main.style.display = 'none';
    eventdisplay.style.display = 'block';
    if (discussion) discussion.style.display = 'inline';
  } else {
    main.style.display = 'block';
    eventdisplay.style.display = 'none';
    if (discussion) discussion.style.display = 'none';
    toggleediteventicon(0);
    tasknamefocus();
    window.external.ResetFormHeight();
  }
}
function showloading() {
  var main = document.getElementById('main');
  var eventdisplay = document.getElementById('event_display');
  var loading = document.getElementById('loading');

  main.style.display = 'none';
  eventdisplay.style.display = 'none';
  loading.style.display = 'block';
}
function seteventdisplayhtml(html) {
  var eventdisplay = document.getElementById('event_display');
  eventdisplay.innerHTML = html;
}
function changetotalhours(that){
  var txtstartdate = document.getElementById(""txtstartdate"");
  var txtstartdatetime = document.getElementById(""txtstartdatetime"");
  var txtenddatetime = document.getElementById(""txtenddatetime"");
  var resulttime = window.external.GetEndTimeByTotalHours(txtstartdate.value, txtstartdatetime.value, that.value);
  
  if(resulttime != ''){
    var atime = resulttime.split(""||"");
    if(txtstartdatetime.value == ''){
      txtstartdatetime.value = atime[0];
      if (STARTIMETPICKER) STARTIMETPICKER.setValue(atime[0]);
    }
    if(atime[1] != txtenddatetime.value){
      txtenddatetime.value = atime[1];
      if (ENDTIMEPICKER) ENDTIMEPICKER.setValue(atime[1]);
    }
    updatesdatealert(atime[2]);
  }
}
function changenoofdays(that) {
  var cboduration = document.getElementById('cboduration');
  if (parseInt(cboduration.value) == 1){ //permission
    changetotalhours(that);
    return;
  }
  var txtstartdate = document.getElementById(""txtstartdate"");
  var txtenddate = document.getElementById(""txtenddate"");
  var resultdate = window.external.GetFinishDateByNoOfDays(txtstartdate.value, that.value);
  if(resultdate != ''){
    var adate = resultdate.split(""||"");
    var ishalfday =false;
    if(txtstartdate.value == ''){
      txtstartdate.value = adate[0];
      if (STARTDATEPICKER) STARTDATEPICKER.setValue(adate[0]);
    }
    if(adate[1] != txtenddate.value){
      txtenddate.value = adate[1];
      if (ENDDATEPICKER) ENDDATEPICKER.setValue(adate[1]);
    }
    if(that.value.indexOf('.5') > -1){ //half day available
      ishalfday = true;
    }
    //if(that.value.indexOf('.5') > -1){ //half day available
      var isfirsthalfday, issecondhalfday;

      isfirsthalfday=false;
      issecondhalfday=false;
      if(txtstartdate.value == txtenddate.value){
        var firstfullday = document.getElementById('firstfullday');
        var firsthalfday = document.getElementById('firsthalfday');
        var secondhalfday = document.getElementById('secondhalfday');

        //if(firsthalfday.className.indexOf('active') > -1) isfirsthalfday=true;
        //if(secondhalfday.className.indexOf('active') > -1) issecondhalfday=true;
        if(ishalfday){
          //if(isfirsthalfday == false && issecondhalfday== false){
            if(adate[2]=='2'){
              togglehalfdayonly(secondhalfday);
            }else{
              togglehalfdayonly(firsthalfday);
            }
          //}
        }else{
          //if(isfirsthalfday == true || issecondhalfday== true){
            togglehalfdayonly(firstfullday);
          //}
        }
      }else{
        var rangestartday = document.getElementById('rangestartday');
        var rangefinishday = document.getElementById('rangefinishday');
        
        //if(rangestartday.getAttribute('day') == '0.5') isfirsthalfday=true;
        //if(rangefinishday.getAttribute('day') == '0.5') isfinishsecondhalfday=true;
        rangestartday.setAttribute('day', 1);
        rangefinishday.setAttribute('day', 1);

        if(ishalfday){
          //if(isfirsthalfday == false && issecondhalfday== false){
            rangestartday.setAttribute('day', 0.5);
          //}
        }else{
          //if(isfirsthalfday == true){
            //rangestartday.setAttribute('day', 1);
          //}else if(issecondhalfday== true){
            //rangefinishday.setAttribute('day', 1);
          //}
        }
      }
    //}
    updatehalfdaydetails();
  }
}
function tooglehalfdayleave(id, e) {
  e.stopPropagation();
  var span = document.getElementById(id);

  if (span.getAttribute('day') == '0.5') {
    span.setAttribute('day', '1');
  } else {
    span.setAttribute('day', '0.5');
  }
  updatehalfdaydetails();
}
function updateleavedisplay(namehtml, leavetypename, leavetypecolor, leaveonhtml, reason, createdon, approvedhtml, leavestatus, approverhtml, notifyusershtml, amfollower, cancancelrequest, approvedcaptionhtml, workingdays) {
  var leavedisplayname = document.getElementById('leave-display-name');
  var leavecolor = document.getElementById('leave-color');
  var leavedisplaytype = document.getElementById('leave-display-type');
  var leavedays = document.getElementById('leave-days');
  var leavereason = document.getElementById('leave-reason');
  var leaveapprover = document.getElementById('leave-approver');
  var leavenotifyusers = document.getElementById('leave-notify-users');
  var leavecreatedon = document.getElementById('leave-createdon');
  var leaveapprovedbycaption = document.getElementById('leave-approvedby-caption');
  var leaveapprovedby = document.getElementById('leave-approvedby');
  var leavetotdays = document.getElementById('leave-tot-days');
  var bapprove = document.getElementById('b-approve');
  var bdecline = document.getElementById('b-decline');
  var bcancel = document.getElementById('b-cancel');
  var bcancelrequest = document.getElementById('b-cancel-request');
  var reasonrow = document.getElementById('reason-row');
  var notifyusersrow = document.getElementById('notify-users-row');
  var lestatus = parseInt(leavestatus);

  leavedisplayname.innerHTML = namehtml;
  leavecolor.style.background = leavetypecolor;
  leavedisplaytype.innerHTML = leavetypename;
  leavedays.innerHTML = leaveonhtml;
  leavetotdays.innerHTML = workingdays;
  leavereason.innerHTML = reason;
  leaveapprover.innerHTML = approverhtml;
  leavenotifyusers.innerHTML = notifyusershtml;
  leavecreatedon.innerHTML = createdon;
  
  leaveapprovedbycaption.style.display = 'none';
  leaveapprovedby.style.display = 'none';
  reasonrow.style.display = 'block';
  if(reason == ''){
    reasonrow.style.display = 'none';
  }
  bapprove.style.display = 'none';
  bdecline.style.display = 'none';
  //bcancel.style.display = 'none';
  bcancelrequest.style.display = 'none';

  if (lestatus > 0) {
    leaveapprovedbycaption.style.display = 'inline-block';
    leaveapprovedby.style.display = 'inline-block';

    leaveapprovedbycaption.innerHTML = approvedcaptionhtml;
    leaveapprovedby.innerHTML = approvedhtml;
    //bcancel.style.display = 'inline-block';
  }
  if(notifyusershtml ==''){
    notifyusersrow.style.display = 'none';
  }
  if(amfollower == '1'){
    return; //am follower, for follower no need to display buttons
  }
  if (lestatus > 0) {
    if(cancancelrequest == '1'){
      bcancelrequest.style.display = 'inline-block';
    }
  } else {
    bapprove.style.display = 'inline-block';
    bdecline.style.display = 'inline-block';
  }
}
function showcomments() {
  document.getElementById('trcomments').style.display = '';
  document.getElementById('trarrowcomments').style.display = 'none';
  document.getElementById('txtcomments').focus();
}
function updateleavestatus(status) {
  window.external.UpdateLeaveStatusAndComments(status, document.getElementById('txtcomments').innerText);
}
function updatetaskstatus(status) {
  window.external.UpdateTaskStatusAndComments(status, document.getElementById('txtcomments').innerText);
}

"))
    ' Value joins the element's text nodes, here only the CDATA content, so callers receive the
    ' script itself. Within it, changenoofdays sends duration 1 to changetotalhours. Both read a
    ' '||' reply whose first part fills the start box only when it is empty and whose second part
    ' overwrites a differing end value, updating any picker object that exists. In changenoofdays
    ' a third part picks the half: for one date with a '.5' count, '2' selects the second half and
    ' anything else the first. updateleavedisplay shows approve and decline only when the status
    ' is not above zero. It shows cancel-request above zero when allowed, and no buttons for a
    ' follower flag of '1'.
    Return js.Value
  End Function


  ''' <summary>
  ''' Returns a script that keeps the first visibleCount items of #activityList shown and hides the
  ''' rest behind a toggle. With visibleCount at 0 every item starts hidden, and an empty list hides
  ''' the .activity-toggle element itself instead. initActivities has to run once before
  ''' toggleActivities, because expanded starts false to match items already hidden.
  ''' toggleActivities then flips that flag and sets each item past visibleCount to block or none.
  ''' It writes ▲ into activityToggleIcon when expanded and ▼ when collapsed.
  ''' </summary>
  Public Shared Function GetActivityJS() As String
    ' Same holder as in GetLeaveJS: the element is never serialized, only its text is read back.
    Dim js As XElement = <js/>
    ' expanded and visibleCount become page globals shared by both functions. Raising visibleCount
    ' to 3, for instance, keeps items 0 to 2 visible and lets the toggle show or hide items from
    ' index 3 on. A list of three or fewer items would then hide the toggle and leave every item
    ' untouched.
    js.Add(New XCData("
var expanded = false;
var visibleCount = 0;

function initActivities() {
  console.log('initActivities');
  var items = document.querySelectorAll(""#activityList .activity-item"");
  if (items.length <= visibleCount) {
    document.querySelector("".activity-toggle"").style.display = ""none"";
    return;
  }

  for (var i = visibleCount; i < items.length; i++) {
    items[i].style.display = ""none"";
  }
}

function toggleActivities() {
  var items = document.querySelectorAll(""#activityList .activity-item"");
  //var text = document.getElementById(""activityToggleText"");
  var icon = document.getElementById(""activityToggleIcon"");

  expanded = !expanded;

  for (var i = visibleCount; i < items.length; i++) {
    items[i].style.display = expanded ? ""block"" : ""none"";
  }

  //text.innerText = expanded ? ""Show less"" : ""Show more"";
  icon.innerText = expanded ? ""▲"" : ""▼"";
}

             "))
    ' The returned text keeps the blank lines and indentation around the script, which the browser
    ' ignores.
    Return js.Value
  End Function

End Class
