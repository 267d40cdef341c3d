Partial Public Class HtmlHelper
  ''' <summary>
  ''' Returns the leave page script as one string for the embedded browser. The functions it defines
  ''' are globals and depend on the element ids and host method names used here.
  ''' </summary>
  Public Shared Function GetLeaveJS() As String
    ' The element only holds the CDATA text and never leaves this method.
    Dim root As New XElement("js")
    ' Every script line starts with Chr(10), so each // comment in the script ends before the next
    ' statement. Dropping one Chr(10) after a // line would turn the following code into part of
    ' that comment.
    root.Add(New XCData(
             Chr(10) & "function updatehalfdaydetails(){" &
             Chr(10) & "  var remindertype = document.getElementById(""cboactions"").value; " &
             Chr(10) & "  if(parseInt(remindertype) != ReminderType.LEAVE){" &
             Chr(10) & "    return;" &
             Chr(10) & "  }" &
             Chr(10) & "  var duration = document.getElementById(""cboduration"").value;" &
             Chr(10) & "  var singledaybox = document.getElementById('singledaybox');" &
             Chr(10) & "  var rangestartbox = document.getElementById('rangestartbox');" &
             Chr(10) & "  var rangefinishbox = document.getElementById('rangefinishbox');" &
             Chr(10) & "  var sdate = document.getElementById('txtstartdate').value;" &
             Chr(10) & "  var edate = document.getElementById('txtenddate').value;" &
             Chr(10) & "  var txtstarttime = document.getElementById(""txtstartdatetime"");" &
             Chr(10) & "  var txtendtime = document.getElementById(""txtenddatetime"");" &
             Chr(10) & "  var firstfullday = document.getElementById('firstfullday');" &
             Chr(10) & "  var firsthalfday = document.getElementById('firsthalfday');" &
             Chr(10) & "  var secondhalfday = document.getElementById('secondhalfday');" &
             Chr(10) & "  //var finishsecondhalfday = document.getElementById('finishsecondhalfday');" &
             Chr(10) & "  var cstarthalfday = document.getElementById('cstarthalfday');" &
             Chr(10) & "  var crangestartday = document.getElementById('crangestartday');" &
             Chr(10) & "  var rangestartday = document.getElementById('rangestartday');" &
             Chr(10) & "  var crangefinishday = document.getElementById('crangefinishday');" &
             Chr(10) & "  var rangefinishday = document.getElementById('rangefinishday');" &
             Chr(10) & "  var ctotalleaveday = document.getElementById('ctotalleaveday');" &
             Chr(10) & "  var rowhalfday = document.getElementById('row-halfday');" &
             Chr(10) & "  var txtnoofdays = document.getElementById('txtnoofdays');" &
             Chr(10) & "  var sdpitem1 = document.getElementById('sd-p-item1');" &
             Chr(10) & "  var sdpitem2 = document.getElementById('sd-p-item2');" &
             Chr(10) & "  var fdpitem1 = document.getElementById('fd-p-item1');" &
             Chr(10) & "  var fdpitem2 = document.getElementById('fd-p-item2');" &
             Chr(10) & "  var isfirsthalfday, issecondhalfday, isfinishsecondhalfday;" &
             Chr(10) & "  var israngeduration = true;" &
             Chr(10) & "" &
             Chr(10) & "  if(duration == 2){" &
             Chr(10) & "    if(sdate =='') sdate = edate;" &
             Chr(10) & "    if(edate =='') edate = sdate;" &
             Chr(10) & "  }" &
             Chr(10) & "  if(sdate==edate || duration != 2){" &
             Chr(10) & "    israngeduration = false;" &
             Chr(10) & "  }" &
             Chr(10) & "  if(israngeduration){" &
             Chr(10) & "    if(rangestartday.getAttribute('day') == '0.5') isfirsthalfday=1;" &
             Chr(10) & "    if(rangefinishday.getAttribute('day') == '0.5') isfinishsecondhalfday=1;" &
             Chr(10) & "  }else{" &
             Chr(10) & "    if(firsthalfday.className.indexOf('active') > -1) isfirsthalfday=1;" &
             Chr(10) & "    if(secondhalfday.className.indexOf('active') > -1) issecondhalfday=1;" &
             Chr(10) & "  }" &
             Chr(10) & "  var details;" &
             Chr(10) & "  var adetails;" &
             Chr(10) & "  if(duration == 1){ //permission" &
             Chr(10) & "    details = window.external.GetTotalHoursDetails(txtstarttime.value, txtendtime.value);" &
             Chr(10) & "    rowhalfday.style.display ='none';" &
             Chr(10) & "    if(details!='') {" &
             Chr(10) & "      adetails = details.split('||');" &
             Chr(10) & "      txtnoofdays.value = adetails[2];" &
             Chr(10) & "      updatesdatealert(adetails[3]);" &
             Chr(10) & "    }" &
             Chr(10) & "    return;" &
             Chr(10) & "  }" &
             Chr(10) & "  details = window.external.GetHalfDayDetails(duration, sdate, edate, isfirsthalfday, issecondhalfday, isfinishsecondhalfday);" &
             Chr(10) & "  if(details=='') {" &
             Chr(10) & "    rowhalfday.style.display ='none';" &
             Chr(10) & "    return;" &
             Chr(10) & "  }" &
             Chr(10) & "  rowhalfday.style.display ='block';" &
             Chr(10) & "  adetails = details.split('||');" &
             Chr(10) & "  cstarthalfday.innerHTML = adetails[0];" &
             Chr(10) & "  crangestartday.innerHTML = adetails[0];" &
             Chr(10) & "  if(isfirsthalfday ==1){" &
             Chr(10) & "    rangestartday.innerHTML = adetails[3] + ', 2nd half';" &
             Chr(10) & "  }else{" &
             Chr(10) & "    rangestartday.innerHTML = adetails[3];" &
             Chr(10) & "  }" &
             Chr(10) & "  sdpitem1.innerHTML =adetails[3];" &
             Chr(10) & "  sdpitem2.innerHTML =adetails[3] + ', 2nd half';" &
             Chr(10) & "" &
             Chr(10) & "  //crangestartday.innerHTML = adetails[1]; //old" &
             Chr(10) & "  //if(adetails[1]==''){" &
             Chr(10) & "    //rangestartbox.style.display ='none';" &
             Chr(10) & "  //}else{" &
             Chr(10) & "    //rangestartbox.style.display ='inline-block';" &
             Chr(10) & "  //}" &
             Chr(10) & "  crangefinishday.innerHTML = adetails[1];" &
             Chr(10) & "  if(isfinishsecondhalfday == 1){" &
             Chr(10) & "    rangefinishday.innerHTML = adetails[4] + ', 1st half';" &
             Chr(10) & "  }else{" &
             Chr(10) & "    rangefinishday.innerHTML = adetails[4];" &
             Chr(10) & "  }" &
             Chr(10) & "  fdpitem1.innerHTML = adetails[4];" &
             Chr(10) & "  fdpitem2.innerHTML = adetails[4] + ', 1st half';" &
             Chr(10) & "" &
             Chr(10) & "  firstfullday.style.display = 'none';" &
             Chr(10) & "  " &
             Chr(10) & "  singledaybox.style.display ='none';" &
             Chr(10) & "  rangestartbox.style.display ='none';" &
             Chr(10) & "  rangefinishbox.style.display ='none';" &
             Chr(10) & "" &
             Chr(10) & "  if(israngeduration == false){" &
             Chr(10) & "    singledaybox.style.display ='inline-block';" &
             Chr(10) & "    //rangefinishbox.style.display ='none';" &
             Chr(10) & "    secondhalfday.className = secondhalfday.className.replace(/disabled/g, '');" &
             Chr(10) & "    firstfullday.style.display = 'inline-block';" &
             Chr(10) & "  }else{" &
             Chr(10) & "    rangestartbox.style.display ='inline-block';" &
             Chr(10) & "    rangefinishbox.style.display ='inline-block';" &
             Chr(10) & "" &
             Chr(10) & "    //secondhalfday.className += ' disabled';" &
             Chr(10) & "    //secondhalfday.className = secondhalfday.className.replace(/active/g, '');" &
             Chr(10) & "  }" &
             Chr(10) & "  if(israngeduration == false){ //oneday" &
             Chr(10) & "    secondhalfday.className = secondhalfday.className.replace(/disabled/g, '');" &
             Chr(10) & "    firstfullday.style.display = 'inline-block';" &
             Chr(10) & "  }" &
             Chr(10) & "  if(firstfullday.style.display == 'inline-block'){" &
             Chr(10) & "    if(isfirsthalfday != 1 && issecondhalfday != 1){" &
             Chr(10) & "      firstfullday.className += ' active';" &
             Chr(10) & "    }" &
             Chr(10) & "  }" &
             Chr(10) & "  //ctotalleaveday.innerHTML = 'Total: ' + adetails[3]; //old" &
             Chr(10) & "  txtnoofdays.value = adetails[2];" &
             Chr(10) & "}" &
             Chr(10) & "function togglehalfday(that) {" &
             Chr(10) & "  if (that.className.indexOf('disabled') > -1) {" &
             Chr(10) & "    return;" &
             Chr(10) & "  }" &
             Chr(10) & "  /*var rangefinishbox = document.getElementById('rangefinishbox');" &
             Chr(10) & "  if (rangefinishbox.style.display == 'inline-block') {" &
             Chr(10) & "    togglefinishhalfday(that);" &
             Chr(10) & "  } else {*/" &
             Chr(10) & "    togglehalfdayonly(that);" &
             Chr(10) & "  //}" &
             Chr(10) & "  updatehalfdaydetails();" &
             Chr(10) & "}" &
             Chr(10) & "function togglehalfdayonly(that) {" &
             Chr(10) & "  var firstfullday, firsthalfday, secondhalfday;" &
             Chr(10) & "  firstfullday = document.getElementById('firstfullday');" &
             Chr(10) & "  firsthalfday = document.getElementById('firsthalfday');" &
             Chr(10) & "  secondhalfday = document.getElementById('secondhalfday');" &
             Chr(10) & "" &
             Chr(10) & "  firstfullday.className = firstfullday.className.replace(/active/g, '');" &
             Chr(10) & "  firsthalfday.className = firsthalfday.className.replace(/active/g, '');" &
             Chr(10) & "  secondhalfday.className = secondhalfday.className.replace(/active/g, '');" &
             Chr(10) & "  that.className += ' active';" &
             Chr(10) & "}" &
             Chr(10) & "function togglefinishhalfday(that) {" &
             Chr(10) & "  if (that.className.indexOf('active') > -1) {" &
             Chr(10) & "    that.className = that.className.replace(/active/g, '');" &
             Chr(10) & "  } else {" &
             Chr(10) & "    that.className += ' active';" &
             Chr(10) & "  }" &
             Chr(10) & "  updatehalfdaydetails();" &
             Chr(10) & "}" &
             Chr(10) & "function setdefaultleavetime(){" &
             Chr(10) & "  var txtstartdate = document.getElementById('txtstartdate');" &
             Chr(10) & "  var txtstarttime = document.getElementById(""txtstartdatetime"");" &
             Chr(10) & "  var txtendtime = document.getElementById(""txtenddatetime"");" &
             Chr(10) & "" &
             Chr(10) & "  if(txtstarttime.value ==''){" &
             Chr(10) & "    txtstarttime.value = window.external.GetCurrentTime(txtstartdate.value);" &
             Chr(10) & "    if(STARTIMETPICKER){" &
             Chr(10) & "      STARTIMETPICKER.setValue(txtstarttime.value);" &
             Chr(10) & "    }" &
             Chr(10) & "  }" &
             Chr(10) & "  if(txtendtime.value ==''){" &
             Chr(10) & "    txtendtime.value = window.external.GetFinishTime(txtstarttime.value);" &
             Chr(10) & "    if(ENDTIMEPICKER){" &
             Chr(10) & "      ENDTIMEPICKER.setValue(txtendtime.value);" &
             Chr(10) & "    }" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "function leavedurationchange(that) {" &
             Chr(10) & "  var par = document.getElementById('row-halfday');" &
             Chr(10) & "  var singledaybox = document.getElementById('singledaybox');" &
             Chr(10) & "  var rangestartbox = document.getElementById('rangestartbox');" &
             Chr(10) & "  var rangefinishbox = document.getElementById('rangefinishbox');" &
             Chr(10) & "  var firstfullday = document.getElementById('firstfullday');" &
             Chr(10) & "  var firsthalfday = document.getElementById('firsthalfday');" &
             Chr(10) & "  var secondhalfday = document.getElementById('secondhalfday');" &
             Chr(10) & "  var rangefinishday = document.getElementById('rangefinishday');" &
             Chr(10) & "  //var finishsecondhalfday = document.getElementById('finishsecondhalfday');" &
             Chr(10) & "  var txtstartdate = document.getElementById('txtstartdate');" &
             Chr(10) & "  var txtenddate = document.getElementById('txtenddate');" &
             Chr(10) & "  var dvstartdate = document.getElementById('row-date');" &
             Chr(10) & "  var dvfinishdate = document.getElementById('row-finishdate');" &
             Chr(10) & "  var txtstarttime = document.getElementById(""txtstartdatetime"");" &
             Chr(10) & "  var imgstarttime = document.getElementById(""imgstarttime"");" &
             Chr(10) & "  var txtendtime = document.getElementById(""txtenddatetime"");" &
             Chr(10) & "  var imgendtime = document.getElementById(""imgendtime"");" &
             Chr(10) & "  var lblstartdate = document.getElementById('lblstartdate');" &
             Chr(10) & "  var lblfinishdate = document.getElementById('lblfinishdate');" &
             Chr(10) & "  var colfinishdate = document.getElementById('col-finishdate');" &
             Chr(10) & "  var colnoofdays = document.getElementById('col-noofdays');" &
             Chr(10) & "  var lblnoofdays = document.getElementById('lblnoofdays');" &
             Chr(10) & "" &
             Chr(10) & "  firstfullday.className = firstfullday.className.replace(/active/g, '');" &
             Chr(10) & "  firsthalfday.className = firsthalfday.className.replace(/active/g, '');" &
             Chr(10) & "  secondhalfday.className = secondhalfday.className.replace(/active/g, '');" &
             Chr(10) & "  rangefinishday.className = rangefinishday.className.replace(/active/g, '');" &
             Chr(10) & "  //finishsecondhalfday.className = finishsecondhalfday.className.replace(/active/g, '');" &
             Chr(10) & "  dvstartdate.className = dvstartdate.className.replace(/houronly/g, '');" &
             Chr(10) & "  dvfinishdate.className = dvfinishdate.className.replace(/houronly/g, '');" &
             Chr(10) & "" &
             Chr(10) & "  txtstartdate.style.display = 'block';" &
             Chr(10) & "  txtenddate.style.display = 'block';" &
             Chr(10) & "  dvfinishdate.style.display = 'block';" &
             Chr(10) & "  txtstarttime.style.display = 'inline';" &
             Chr(10) & "  imgstarttime.style.display = 'inline';" &
             Chr(10) & "  txtendtime.style.display = 'inline';" &
             Chr(10) & "  imgendtime.style.display = 'inline';" &
             Chr(10) & "  firstfullday.style.display = 'none';" &
             Chr(10) & "  colnoofdays.style.display = 'none';" &
             Chr(10) & "" &
             Chr(10) & "  dvstartdate.className = dvstartdate.className.replace(/column-100/g, 'column-only-30');" &
             Chr(10) & "  colfinishdate.className = colfinishdate.className.replace(/control-box-60/g, '');" &
             Chr(10) & "" &
             Chr(10) & "  lblstartdate.innerHTML = window.external.changelanguage('Start Date');" &
             Chr(10) & "  lblfinishdate.innerHTML = window.external.changelanguage('End Date');" &
             Chr(10) & "" &
             Chr(10) & "  colfinishdate.className += ' control-box-60';" &
             Chr(10) & "  colnoofdays.style.display = 'inline-block';" &
             Chr(10) & "  lblnoofdays.innerHTML = window.external.changelanguage('No of Days');" &
             Chr(10) & "" &
             Chr(10) & "  switch (parseInt(that.value)) {" &
             Chr(10) & "    case 1: //permission" &
             Chr(10) & "      par.style.display = 'none';" &
             Chr(10) & "      //txtstartdate.style.display = 'none';" &
             Chr(10) & "      txtenddate.style.display = 'none';" &
             Chr(10) & "      //dvstartdate.className += ' houronly';" &
             Chr(10) & "      dvfinishdate.className += ' houronly';" &
             Chr(10) & "      lblstartdate.innerHTML = window.external.changelanguage('Start Time');" &
             Chr(10) & "      lblfinishdate.innerHTML = window.external.changelanguage('End Time');" &
             Chr(10) & "      lblnoofdays.innerHTML = window.external.changelanguage('Total Hours');" &
             Chr(10) & "      setdefaultleavetime();" &
             Chr(10) & "      break;" &
             Chr(10) & "    case 2: //one day" &
             Chr(10) & "      par.style.display = 'block';" &
             Chr(10) & "      firstfullday.style.display = 'inline-block';" &
             Chr(10) & "      firstfullday.className += ' active';" &
             Chr(10) & "      rangestartbox.style.display = 'none';" &
             Chr(10) & "      rangefinishbox.style.display = 'none';" &
             Chr(10) & "      secondhalfday.className = secondhalfday.className.replace(/disabled/g, '');" &
             Chr(10) & "      txtstarttime.style.display = 'none';" &
             Chr(10) & "      imgstarttime.style.display = 'none';" &
             Chr(10) & "      txtendtime.style.display = 'none';" &
             Chr(10) & "      imgendtime.style.display = 'none';" &
             Chr(10) & "      //colfinishdate.className += ' control-box-60';" &
             Chr(10) & "      //colnoofdays.style.display = 'inline-block';" &
             Chr(10) & "      //txtenddate.style.display = 'none';" &
             Chr(10) & "      //dvfinishdate.style.display = 'none';" &
             Chr(10) & "      //dvstartdate.className = dvstartdate.className.replace(/column-only-30/g, 'column-100');" &
             Chr(10) & "      //lblstartdate.innerHTML = 'Date';" &
             Chr(10) & "      break;" &
             Chr(10) & "    case 2: //leave" &
             Chr(10) & "      par.style.display = 'block';" &
             Chr(10) & "      rangestartbox.style.display = 'inline-block';" &
             Chr(10) & "      rangefinishbox.style.display = 'inline-block';" &
             Chr(10) & "      secondhalfday.className += 'disabled';" &
             Chr(10) & "      firsthalfday.className += ' active';" &
             Chr(10) & "      //finishsecondhalfday.className += ' active';" &
             Chr(10) & "      txtstarttime.style.display = 'none';" &
             Chr(10) & "      imgstarttime.style.display = 'none';" &
             Chr(10) & "      txtendtime.style.display = 'none';" &
             Chr(10) & "      imgendtime.style.display = 'none';" &
             Chr(10) & "      colfinishdate.className += ' control-box-60';" &
             Chr(10) & "      colnoofdays.style.display = 'inline-block';" &
             Chr(10) & "" &
             Chr(10) & "      var resultdate = window.external.GetDefaultStartFinishDate(txtstartdate.value, txtenddate.value);" &
             Chr(10) & "      if(resultdate != ''){" &
             Chr(10) & "        var adate = resultdate.split(""||"");" &
             Chr(10) & "        if(adate[0] != txtstartdate.value){" &
             Chr(10) & "          txtstartdate.value = adate[0];" &
             Chr(10) & "          if (STARTDATEPICKER) STARTDATEPICKER.setValue(adate[0]);" &
             Chr(10) & "        }" &
             Chr(10) & "        if(adate[1] != txtenddate.value){" &
             Chr(10) & "          txtenddate.value = adate[1];" &
             Chr(10) & "          if (ENDDATEPICKER) ENDDATEPICKER.setValue(adate[1]);" &
             Chr(10) & "        }" &
             Chr(10) & "      }" &
             Chr(10) & "      break;" &
             Chr(10) & "  }" &
             Chr(10) & "  updatehalfdaydetails();" &
             Chr(10) & "}" &
             Chr(10) & "function setleavetypeoptions(options){" &
             Chr(10) & "  var cboleavetype = document.getElementById('cboleavetype');" &
             Chr(10) & "  cboleavetype.innerHTML = '';" &
             Chr(10) & "  var aoptions = options.split("";"");" &
             Chr(10) & "  var soption,option;" &
             Chr(10) & "  for(var i=0;i<aoptions.length;i++){" &
             Chr(10) & "    soption = aoptions[i].split(""^"");" &
             Chr(10) & "    option = document.createElement(""option"");" &
             Chr(10) & "    option.text = soption[1];" &
             Chr(10) & "    option.value = soption[0];" &
             Chr(10) & "    cboleavetype.add(option);" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "function selectleaveoptions(leavetype, duration, isfirsthalfday, issecondhalfday, isrange){" &
             Chr(10) & "  document.getElementById('cboleavetype').value = leavetype;" &
             Chr(10) & "  var cboduration = document.getElementById(""cboduration"");" &
             Chr(10) & "  var firsthalfday = document.getElementById('firsthalfday');" &
             Chr(10) & "  var secondhalfday = document.getElementById('secondhalfday');" &
             Chr(10) & "  //var finishsecondhalfday = document.getElementById('finishsecondhalfday');" &
             Chr(10) & "" &
             Chr(10) & "  cboduration.value = duration;" &
             Chr(10) & "  leavedurationchange(cboduration);" &
             Chr(10) & "  if(isrange == '0'){" &
             Chr(10) & "    firsthalfday.className = firsthalfday.className.replace(/active/g, '');" &
             Chr(10) & "    secondhalfday.className = secondhalfday.className.replace(/active/g, '');" &
             Chr(10) & "    firstfullday.className = firstfullday.className.replace(/active/g, '');" &
             Chr(10) & "" &
             Chr(10) & "    if(isfirsthalfday=='1'){" &
             Chr(10) & "      firsthalfday.className += ' active';" &
             Chr(10) & "    }else if(issecondhalfday=='1'){" &
             Chr(10) & "      secondhalfday.className += ' active';" &
             Chr(10) & "    }else{" &
             Chr(10) & "      firstfullday.className += ' active';" &
             Chr(10) & "    }" &
             Chr(10) & "  }else{" &
             Chr(10) & "    var rangestartday = document.getElementById('rangestartday');" &
             Chr(10) & "    var rangefinishday = document.getElementById('rangefinishday');" &
             Chr(10) & "" &
             Chr(10) & "    if(isfirsthalfday=='1'){" &
             Chr(10) & "      rangestartday.setAttribute('day', '0.5');" &
             Chr(10) & "    }" &
             Chr(10) & "    if(issecondhalfday=='1'){" &
             Chr(10) & "      rangefinishday.setAttribute('day', '0.5');" &
             Chr(10) & "    }" &
             Chr(10) & "  }" &
             Chr(10) & "  updatehalfdaydetails();" &
             Chr(10) & "  //if(isfinishfirsthalfday=='1'){" &
             Chr(10) & "    //finishsecondhalfday.className += ' active';" &
             Chr(10) & "  //}else{" &
             Chr(10) & "    //finishsecondhalfday.className = finishsecondhalfday.className.replace(/active/g, '');" &
             Chr(10) & "  //}" &
             Chr(10) & "}" &
             Chr(10) & "function toggleeventdisplay(val) {" &
             Chr(10) & "  var main = document.getElementById('main');" &
             Chr(10) & "  var eventdisplay = document.getElementById('event_display');" &
             Chr(10) & "  var loading = document.getElementById('loading');" &
             Chr(10) & "  var discussion = document.getElementById('discussion');" &
             Chr(10) & "" &
             Chr(10) & "  loading.style.display = 'none';" &
             Chr(10) & "  if (parseInt(val) == 1) {" &
             Chr(10) & "    main.style.display = 'none';" &
             Chr(10) & "    eventdisplay.style.display = 'block';" &
             Chr(10) & "    if (discussion) discussion.style.display = 'inline';" &
             Chr(10) & "  } else {" &
             Chr(10) & "    main.style.display = 'block';" &
             Chr(10) & "    eventdisplay.style.display = 'none';" &
             Chr(10) & "    if (discussion) discussion.style.display = 'none';" &
             Chr(10) & "    toggleediteventicon(0);" &
             Chr(10) & "    tasknamefocus();" &
             Chr(10) & "    window.external.ResetFormHeight();" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "function showloading() {" &
             Chr(10) & "  var main = document.getElementById('main');" &
             Chr(10) & "  var eventdisplay = document.getElementById('event_display');" &
             Chr(10) & "  var loading = document.getElementById('loading');" &
             Chr(10) & "" &
             Chr(10) & "  main.style.display = 'none';" &
             Chr(10) & "  eventdisplay.style.display = 'none';" &
             Chr(10) & "  loading.style.display = 'block';" &
             Chr(10) & "}" &
             Chr(10) & "function seteventdisplayhtml(html) {" &
             Chr(10) & "  var eventdisplay = document.getElementById('event_display');" &
             Chr(10) & "  eventdisplay.innerHTML = html;" &
             Chr(10) & "}" &
             Chr(10) & "function changetotalhours(that){" &
             Chr(10) & "  var txtstartdate = document.getElementById(""txtstartdate"");" &
             Chr(10) & "  var txtstartdatetime = document.getElementById(""txtstartdatetime"");" &
             Chr(10) & "  var txtenddatetime = document.getElementById(""txtenddatetime"");" &
             Chr(10) & "  var resulttime = window.external.GetEndTimeByTotalHours(txtstartdate.value, txtstartdatetime.value, that.value);" &
             Chr(10) & "  " &
             Chr(10) & "  if(resulttime != ''){" &
             Chr(10) & "    var atime = resulttime.split(""||"");" &
             Chr(10) & "    if(txtstartdatetime.value == ''){" &
             Chr(10) & "      txtstartdatetime.value = atime[0];" &
             Chr(10) & "      if (STARTIMETPICKER) STARTIMETPICKER.setValue(atime[0]);" &
             Chr(10) & "    }" &
             Chr(10) & "    if(atime[1] != txtenddatetime.value){" &
             Chr(10) & "      txtenddatetime.value = atime[1];" &
             Chr(10) & "      if (ENDTIMEPICKER) ENDTIMEPICKER.setValue(atime[1]);" &
             Chr(10) & "    }" &
             Chr(10) & "    updatesdatealert(atime[2]);" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "function changenoofdays(that) {" &
             Chr(10) & "  var cboduration = document.getElementById('cboduration');" &
             Chr(10) & "  if (parseInt(cboduration.value) == 1){ //permission" &
             Chr(10) & "    changetotalhours(that);" &
             Chr(10) & "    return;" &
             Chr(10) & "  }" &
             Chr(10) & "  var txtstartdate = document.getElementById(""txtstartdate"");" &
             Chr(10) & "  var txtenddate = document.getElementById(""txtenddate"");" &
             Chr(10) & "  var resultdate = window.external.GetFinishDateByNoOfDays(txtstartdate.value, that.value);" &
             Chr(10) & "  if(resultdate != ''){" &
             Chr(10) & "    var adate = resultdate.split(""||"");" &
             Chr(10) & "    var ishalfday =false;" &
             Chr(10) & "    if(txtstartdate.value == ''){" &
             Chr(10) & "      txtstartdate.value = adate[0];" &
             Chr(10) & "      if (STARTDATEPICKER) STARTDATEPICKER.setValue(adate[0]);" &
             Chr(10) & "    }" &
             Chr(10) & "    if(adate[1] != txtenddate.value){" &
             Chr(10) & "      txtenddate.value = adate[1];" &
             Chr(10) & "      if (ENDDATEPICKER) ENDDATEPICKER.setValue(adate[1]);" &
             Chr(10) & "    }" &
             Chr(10) & "    if(that.value.indexOf('.5') > -1){ //half day available" &
             Chr(10) & "      ishalfday = true;" &
             Chr(10) & "    }" &
             Chr(10) & "    //if(that.value.indexOf('.5') > -1){ //half day available" &
             Chr(10) & "      var isfirsthalfday, issecondhalfday;" &
             Chr(10) & "" &
             Chr(10) & "      isfirsthalfday=false;" &
             Chr(10) & "      issecondhalfday=false;" &
             Chr(10) & "      if(txtstartdate.value == txtenddate.value){" &
             Chr(10) & "        var firstfullday = document.getElementById('firstfullday');" &
             Chr(10) & "        var firsthalfday = document.getElementById('firsthalfday');" &
             Chr(10) & "        var secondhalfday = document.getElementById('secondhalfday');" &
             Chr(10) & "" &
             Chr(10) & "        //if(firsthalfday.className.indexOf('active') > -1) isfirsthalfday=true;" &
             Chr(10) & "        //if(secondhalfday.className.indexOf('active') > -1) issecondhalfday=true;" &
             Chr(10) & "        if(ishalfday){" &
             Chr(10) & "          //if(isfirsthalfday == false && issecondhalfday== false){" &
             Chr(10) & "            if(adate[2]=='2'){" &
             Chr(10) & "              togglehalfdayonly(secondhalfday);" &
             Chr(10) & "            }else{" &
             Chr(10) & "              togglehalfdayonly(firsthalfday);" &
             Chr(10) & "            }" &
             Chr(10) & "          //}" &
             Chr(10) & "        }else{" &
             Chr(10) & "          //if(isfirsthalfday == true || issecondhalfday== true){" &
             Chr(10) & "            togglehalfdayonly(firstfullday);" &
             Chr(10) & "          //}" &
             Chr(10) & "        }" &
             Chr(10) & "      }else{" &
             Chr(10) & "        var rangestartday = document.getElementById('rangestartday');" &
             Chr(10) & "        var rangefinishday = document.getElementById('rangefinishday');" &
             Chr(10) & "        " &
             Chr(10) & "        //if(rangestartday.getAttribute('day') == '0.5') isfirsthalfday=true;" &
             Chr(10) & "        //if(rangefinishday.getAttribute('day') == '0.5') isfinishsecondhalfday=true;" &
             Chr(10) & "        rangestartday.setAttribute('day', 1);" &
             Chr(10) & "        rangefinishday.setAttribute('day', 1);" &
             Chr(10) & "" &
             Chr(10) & "        if(ishalfday){" &
             Chr(10) & "          //if(isfirsthalfday == false && issecondhalfday== false){" &
             Chr(10) & "            rangestartday.setAttribute('day', 0.5);" &
             Chr(10) & "          //}" &
             Chr(10) & "        }else{" &
             Chr(10) & "          //if(isfirsthalfday == true){" &
             Chr(10) & "            //rangestartday.setAttribute('day', 1);" &
             Chr(10) & "          //}else if(issecondhalfday== true){" &
             Chr(10) & "            //rangefinishday.setAttribute('day', 1);" &
             Chr(10) & "          //}" &
             Chr(10) & "        }" &
             Chr(10) & "      }" &
             Chr(10) & "    //}" &
             Chr(10) & "    updatehalfdaydetails();" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "function tooglehalfdayleave(id, e) {" &
             Chr(10) & "  e.stopPropagation();" &
             Chr(10) & "  var span = document.getElementById(id);" &
             Chr(10) & "" &
             Chr(10) & "  if (span.getAttribute('day') == '0.5') {" &
             Chr(10) & "    span.setAttribute('day', '1');" &
             Chr(10) & "  } else {" &
             Chr(10) & "    span.setAttribute('day', '0.5');" &
             Chr(10) & "  }" &
             Chr(10) & "  updatehalfdaydetails();" &
             Chr(10) & "}" &
             Chr(10) & "function updateleavedisplay(namehtml, leavetypename, leavetypecolor, leaveonhtml, reason, createdon, approvedhtml, leavestatus, approverhtml, notifyusershtml, amfollower, cancancelrequest, approvedcaptionhtml, workingdays) {" &
             Chr(10) & "  var leavedisplayname = document.getElementById('leave-display-name');" &
             Chr(10) & "  var leavecolor = document.getElementById('leave-color');" &
             Chr(10) & "  var leavedisplaytype = document.getElementById('leave-display-type');" &
             Chr(10) & "  var leavedays = document.getElementById('leave-days');" &
             Chr(10) & "  var leavereason = document.getElementById('leave-reason');" &
             Chr(10) & "  var leaveapprover = document.getElementById('leave-approver');" &
             Chr(10) & "  var leavenotifyusers = document.getElementById('leave-notify-users');" &
             Chr(10) & "  var leavecreatedon = document.getElementById('leave-createdon');" &
             Chr(10) & "  var leaveapprovedbycaption = document.getElementById('leave-approvedby-caption');" &
             Chr(10) & "  var leaveapprovedby = document.getElementById('leave-approvedby');" &
             Chr(10) & "  var leavetotdays = document.getElementById('leave-tot-days');" &
             Chr(10) & "  var bapprove = document.getElementById('b-approve');" &
             Chr(10) & "  var bdecline = document.getElementById('b-decline');" &
             Chr(10) & "  var bcancel = document.getElementById('b-cancel');" &
             Chr(10) & "  var bcancelrequest = document.getElementById('b-cancel-request');" &
             Chr(10) & "  var reasonrow = document.getElementById('reason-row');" &
             Chr(10) & "  var notifyusersrow = document.getElementById('notify-users-row');" &
             Chr(10) & "  var lestatus = parseInt(leavestatus);" &
             Chr(10) & "" &
             Chr(10) & "  leavedisplayname.innerHTML = namehtml;" &
             Chr(10) & "  leavecolor.style.background = leavetypecolor;" &
             Chr(10) & "  leavedisplaytype.innerHTML = leavetypename;" &
             Chr(10) & "  leavedays.innerHTML = leaveonhtml;" &
             Chr(10) & "  leavetotdays.innerHTML = workingdays;" &
             Chr(10) & "  leavereason.innerHTML = reason;" &
             Chr(10) & "  leaveapprover.innerHTML = approverhtml;" &
             Chr(10) & "  leavenotifyusers.innerHTML = notifyusershtml;" &
             Chr(10) & "  leavecreatedon.innerHTML = createdon;" &
             Chr(10) & "  " &
             Chr(10) & "  leaveapprovedbycaption.style.display = 'none';" &
             Chr(10) & "  leaveapprovedby.style.display = 'none';" &
             Chr(10) & "  reasonrow.style.display = 'block';" &
             Chr(10) & "  if(reason == ''){" &
             Chr(10) & "    reasonrow.style.display = 'none';" &
             Chr(10) & "  }" &
             Chr(10) & "  bapprove.style.display = 'none';" &
             Chr(10) & "  bdecline.style.display = 'none';" &
             Chr(10) & "  //bcancel.style.display = 'none';" &
             Chr(10) & "  bcancelrequest.style.display = 'none';" &
             Chr(10) & "" &
             Chr(10) & "  if (lestatus > 0) {" &
             Chr(10) & "    leaveapprovedbycaption.style.display = 'inline-block';" &
             Chr(10) & "    leaveapprovedby.style.display = 'inline-block';" &
             Chr(10) & "" &
             Chr(10) & "    leaveapprovedbycaption.innerHTML = approvedcaptionhtml;" &
             Chr(10) & "    leaveapprovedby.innerHTML = approvedhtml;" &
             Chr(10) & "    //bcancel.style.display = 'inline-block';" &
             Chr(10) & "  }" &
             Chr(10) & "  if(notifyusershtml ==''){" &
             Chr(10) & "    notifyusersrow.style.display = 'none';" &
             Chr(10) & "  }" &
             Chr(10) & "  if(amfollower == '1'){" &
             Chr(10) & "    return; //am follower, for follower no need to display buttons" &
             Chr(10) & "  }" &
             Chr(10) & "  if (lestatus > 0) {" &
             Chr(10) & "    if(cancancelrequest == '1'){" &
             Chr(10) & "      bcancelrequest.style.display = 'inline-block';" &
             Chr(10) & "    }" &
             Chr(10) & "  } else {" &
             Chr(10) & "    bapprove.style.display = 'inline-block';" &
             Chr(10) & "    bdecline.style.display = 'inline-block';" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "function showcomments() {" &
             Chr(10) & "  document.getElementById('trcomments').style.display = '';" &
             Chr(10) & "  document.getElementById('trarrowcomments').style.display = 'none';" &
             Chr(10) & "  document.getElementById('txtcomments').focus();" &
             Chr(10) & "}" &
             Chr(10) & "function updateleavestatus(status) {" &
             Chr(10) & "  window.external.UpdateLeaveStatusAndComments(status, document.getElementById('txtcomments').innerText);" &
             Chr(10) & "}" &
             Chr(10) & "function updatetaskstatus(status) {" &
             Chr(10) & "  window.external.UpdateTaskStatusAndComments(status, document.getElementById('txtcomments').innerText);" &
             Chr(10) & "}" &
             Chr(10) & "" &
             Chr(10)))
    ' XElement.Value returns the CDATA text as written, without entity escaping. The result is
    ' exactly the concatenated script and contains none of the js element markup.
    Return root.Value
  End Function

  ''' <summary>
  ''' Returns the script that collapses the activity list to its first visibleCount items and
  ''' toggles the rest.
  ''' </summary>
  Public Shared Function GetActivityJS() As String
    ' The element only carries the CDATA text, as in GetLeaveJS. toggleActivities flips expanded
    ' first and then re-queries the list, so it shows or hides every item from index visibleCount
    ' onward, including items added after initActivities ran. For example, with five items and
    ' visibleCount at 0, initActivities hides indices 0 to 4; the first toggle shows all five and
    ' sets the icon to ▲, and the second hides them again with ▼. initActivities never sets the
    ' icon, so its starting text comes from the page. The two // lines in the script end at the
    ' Chr(10) that begins the next line.
    Dim root As New XElement("js")
    ' expanded and visibleCount are page globals, and running this script again resets expanded to
    ' false. With visibleCount at 0, initActivities hides every item, and an empty list hides the
    ' toggle instead. The page must contain an .activity-toggle element and #activityToggleIcon.
    root.Add(New XCData(
             Chr(10) & "var expanded = false;" &
             Chr(10) & "var visibleCount = 0;" &
             Chr(10) & "" &
             Chr(10) & "function initActivities() {" &
             Chr(10) & "  console.log('initActivities');" &
             Chr(10) & "  var items = document.querySelectorAll(""#activityList .activity-item"");" &
             Chr(10) & "  if (items.length <= visibleCount) {" &
             Chr(10) & "    document.querySelector("".activity-toggle"").style.display = ""none"";" &
             Chr(10) & "    return;" &
             Chr(10) & "  }" &
             Chr(10) & "" &
             Chr(10) & "  for (var i = visibleCount; i < items.length; i++) {" &
             Chr(10) & "    items[i].style.display = ""none"";" &
             Chr(10) & "  }" &
             Chr(10) & "}" &
             Chr(10) & "" &
             Chr(10) & "function toggleActivities() {" &
             Chr(10) & "  var items = document.querySelectorAll(""#activityList .activity-item"");" &
             Chr(10) & "  //var text = document.getElementById(""activityToggleText"");" &
             Chr(10) & "  var icon = document.getElementById(""activityToggleIcon"");" &
             Chr(10) & "" &
             Chr(10) & "  expanded = !expanded;" &
             Chr(10) & "" &
             Chr(10) & "  for (var i = visibleCount; i < items.length; i++) {" &
             Chr(10) & "    items[i].style.display = expanded ? ""block"" : ""none"";" &
             Chr(10) & "  }" &
             Chr(10) & "" &
             Chr(10) & "  //text.innerText = expanded ? ""Show less"" : ""Show more"";" &
             Chr(10) & "  icon.innerText = expanded ? ""▲"" : ""▼"";" &
             Chr(10) & "}" &
             Chr(10) & "" &
             Chr(10) & "             "
    ))
    ' As in GetLeaveJS, Value gives the raw CDATA text. The trailing spaces after the last line
    ' are only whitespace in the script.
    Return root.Value
  End Function
End Class
