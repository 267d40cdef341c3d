' Builds the HTML for the new-event form shown in the plugin's embedded browser, as one string. It
' first turns image resources into strings for src attributes, then uses _reminderType to decide
' which header icons to include. It then appends the header, the form rows and the footer in page
' order into one StringBuilder. Inline handlers call page-script functions and the host's
' window.external methods (CloseMe, OpenGroupChat, ChooseRunFile), and many rows start hidden for
' page script to show later. Both functions log any exception and return Nothing instead of
' markup.
Imports BELREDOR.Leave.Admin

Partial Public Class AddMeeting
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Three top-level blocks are returned as siblings: the header, the #main form and the hidden
    ''' #event_display with the #loading overlay, so page script can show or hide each one. Every
    ''' visible caption goes through ModRemind.ChangeLanguageForText, so labels are looked up on
    ''' each render and are not fixed in the markup.
    ''' </summary>
    Private Function GetMeetingHTML() As String
        Try
            ' Each loader image gets its resource and file name from ModRemind helpers, which are
            ' given two candidates each. loadimage (the 20 size) is later shown beside Save, and
            ' loadimage1 (the 40 size) inside the #loading overlay at the end.
            Dim loadimage As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("load_20", "load_20_2"), ModRemind.GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
            Dim loadimage1 As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("load_40", "load_40_2"), ModRemind.GetTemplateValue("load_40.gif", "load_40_2.gif"), True)
            ' The string each EmbedImageToSourcePath call returns goes straight into single-quoted
            ' src attributes or into pmouseoveroutimage arguments below, so it must not contain a
            ' single quote or the markup breaks.
            Dim attachmenticonsellarge As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dots3, "dots3.png", True)
            Dim attachmenticonsel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.up2, "up2.png", True)
            Dim attachmenticonunsel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.down2, "down2.png", True)
            Dim attachmenticonsel_blue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.up2_blue, "up2b.png", True)
            Dim attachmenticonunsel_blue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.down2_blue, "down2b.png", True)
            Dim rem_sel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.reminder_sel, "reminder_sel.png", True)
            Dim rem_unsel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.reminder_unsel, "reminder_unsel.png", True)
            Dim closeeventimage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc2, "closegc2.png", True)
            Dim arrow_g As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_g, "arrow_g.png", True)
            Dim arrow_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_b, "arrow_b.png", True)
            Dim clock As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.clock_16, "clock_16.png", True)
            Dim attachIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.attach_18, "attach_18.png", True)

            HtmlHelper.EmbedImageToSourcePath(My.Resources.attach_sel_18, "attach_sel_18.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up, "thumbs_up.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down, "thumbs_down.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.block, "block.png", True)

            ' Header icon, shown in #imgheader next to the title.
            Dim meetingimage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_meeting, "tab_meeting.png", True)

            ' The four-argument host overload takes two resource names and two file names, and the
            ' two-argument one takes one of each. closewindow is the resting close icon and
            ' closewindow2 is its hover icon in the close button below.
            Dim closewindow As String = ModRemind.PHost.GetEmbedImageToSourcePath("close_18_light", "close_18_dark", "close_18_light.png", "close_18_dark.png")

            Dim closewindow2 As String = ModRemind.PHost.GetEmbedImageToSourcePath("close_18_red", "close_18_red.png")

            ' Passed to BELREDOR.Common.Func.GetMoveTabHtml for the switch-tab control at the top
            ' of the header.
            Dim doublearrow As String = ModRemind.PHost.GetEmbedImageToSourcePath("double_arrow_18b", "double_arrow_18w", "double_arrow_18b.png", "double_arrow_18w.png")

            ' editeventimage is the resting edit icon and editeventimage_b is its hover form. The
            ' hover pair is wired in the #edit-event item.
            Dim editeventimage As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("edit2", "edit1"), ModRemind.GetTemplateValue("edit2.png", "edit1.png"), True)
            Dim editeventimage_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_b, "edit_b.png", True)

            ' Shown inside #task-wf in the header. discussimage and discussimage_b are the resting
            ' and hover icons of the discussion item.
            Dim workflowimage As String = ModRemind.PHost.GetEmbedImageToSourcePath("workflow_coll", "workflow_coll.png")
            Dim discussimage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat_bubble_g, "chat_bubble_g.png", True)
            Dim discussimage_b As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat_bubble_b, "chat_bubble_b.png", True)

            Dim _sbhtml As New System.Text.StringBuilder
            ' Visual Basic starts Boolean locals as False, and the Select sets at most one of
            ' them. Example: _reminderType = Task sets only _include_more_toggle. Reminder sets
            ' only _include_rmindme_toggle. Any other type, including Meeting, leaves both False.
            ' In this function the flags are read only by the discussion-item test below.
            Dim _include_rmindme_toggle As Boolean
            Dim _include_more_toggle As Boolean
            Select Case _reminderType
                Case Enums.ReminderType.Reminder
                    _include_rmindme_toggle = True
                Case Enums.ReminderType.Task
                    _include_more_toggle = True
            End Select
            With _sbhtml
                .Append("<div class='header-container'>")
                .Append(BELREDOR.Common.Func.GetMoveTabHtml(doublearrow, ModRemind.ChangeLanguageForText("Switch Tab")))

                .Append("<div id='content-header' class='content-header'>")
                .AppendFormat("<div class='header-image'><img id='imgheader' src='{0}' /></div>", meetingimage)
                .AppendFormat("<span id='header-title'>{0}</span>", ModRemind.ChangeLanguageForText("New Event"))
                .AppendFormat("<div id='task-wf' class='task-wf'><img src='{0}'></div>", workflowimage)
                .Append("<div class='header-icons'>")
                .Append("<ul>")
                ' The discussion item is emitted only when neither flag is set and the host
                ' reports group chat creation as enabled. Even then it starts with display:none.
                ' Example: a Task never gets it, and a Meeting gets it only if
                ' IsCreateGroupchatEnabled is True.
                If _include_more_toggle = False AndAlso _include_rmindme_toggle = False Then
                    If ModRemind.PHost.IsCreateGroupchatEnabled Then
                        ' On mouseover, pmouseoveroutimage gets the hover image and on mouseout
                        ' the resting one. The img inside starts with the resting image, so both
                        ' arguments must stay in this order.
                        .AppendFormat("<li id='discussion' class='discussion' style='display:none' onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='window.external.OpenGroupChat();'>", discussimage_b, discussimage)
                        .AppendFormat("<img title='{1}' src='{0}'>", discussimage, ModRemind.ChangeLanguageForText("Discuss"))
                        .Append("</li>")
                    End If
                End If
                'Edit
                .AppendFormat("<li id='edit-event' style='display:none' onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='toggleeventdisplay(0)'>", editeventimage_b, editeventimage)
                .AppendFormat("<img title='{1}' src='{0}'>", editeventimage, ModRemind.ChangeLanguageForText("Edit"))
                .Append("</li>")
                'Close button
                If ModRemind.PHost.GetDefaultView AndAlso _isFromMonthView = False Then
                    .AppendFormat("<li class='event-close' title='{2}' onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='window.external.CloseMe()'>", closewindow2, closewindow, ModRemind.ChangeLanguageForText("Close"))
                    .AppendFormat("<img title='{1}' src='{0}'>", closewindow, ModRemind.ChangeLanguageForText("Close"))
                    .Append("</li>")
                End If
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                ' These four tags close the ul, .header-icons, #content-header and
                ' .header-container, in that order.
                .Append("</div>")

                .Append("<div id='main'>")
                .Append("<div id='main-inner'>")
                ' The project header is emitted with an empty img and span. Nothing here fills
                ' them.
                .Append("<div id='project-header' class='project-header'><img class='project-img' /><span class='project-name'></span></div>")

                'Action selectbox
                .Append("<div class='column column-100' id='row-action'>")
                .Append("<div class='control-box noborder' onclick=""focustocontrol('cboactions')"">")
                .AppendFormat("<label class='caption action-label'>{0}:  </label>", ModRemind.ChangeLanguageForText("Actions"))
                ' The rsid attribute carries _remoteServerID on the select so page script can read
                ' it. Its options come from the two-argument overload below.
                .AppendFormat("<select tabindex='1' class='form-control action-select dropdown' id='cboactions' onchange='selectaction(this)' rsid='{0}'>", _remoteServerID)
                ' Meeting is passed with False. The parameterless wrapper at the end passes the
                ' same type with True, so the second argument is the only difference between the
                ' two calls.
                .Append(GetActionSelectBoxHtml(Enums.ReminderType.Meeting, False))
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")
                ' The leave type select is emitted with no options. Only the duration select next
                ' to it gets options here.
                .Append("<div class='column column-only-30' id='row-leavetype'>")
                .Append("<div class='control-box' onclick=""focustocontrol('cboleavetype')"">")
                .AppendFormat("<label class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Type"))
                .Append("<select tabindex= '1' class='form-control lstatus' id='cboleavetype' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'>")
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='column column-70 clear-padding-left' id='row-duration'>")
                .Append("<div class='control-box' onclick=""focustocontrol('cboduration')"">")
                .AppendFormat("<label class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Duration"))
                .Append("<select tabindex='1' class='form-control lstatus' id='cboduration' onchange='leavedurationchange(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'>")
                ' The option values are not in display order: "Leave" carries value 2 and "Time
                ' Off" value 1. leavedurationchange sees these values, not the captions.
                .AppendFormat("<option value='{1}'>{0}</option>", ModRemind.ChangeLanguageForText("Leave"), 2)
                .AppendFormat("<option value='{1}'>{0}</option>", ModRemind.ChangeLanguageForText("Time Off"), 1)
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")
                'Event title
                .Append("<div id='row-title' class='column column-100'>")
                .AppendFormat("<div class='control-box' onclick=""focustocontrol('txttaskname')""><label id='lbltitle' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Title"))
                ' The title is a contentEditable div seeded with an empty pre element rather than
                ' an input. Key presses go to oncotenteditabledivkeydown, which all the editable
                ' text areas in this form share.
                .Append("<div class='form-control text-input text-area text-area-name' id='txttaskname' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);' ondblclick='javascript: dblclickfocus(this);' tabindex='2'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")

                'startdate
                .Append("<div id='row-date' class='column clear column-only-30 row-start-date'>")
                .AppendFormat("<div class='control-box padding-top row-date-height'><label id='lblstartdate' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Start Date"))
                ' The start date and start time inputs share tabindex 3, and the finish controls
                ' below share 4. Browsers order equal tabindex values by document order, so moving
                ' these elements changes keyboard order.
                .Append("<input type='text' id='txtstartdate' tabindex='3' class='form-control text-input start-date' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ondatechange(this);' onkeydown='txtstartdatekeydown(this, event);'  />")
                .AppendFormat("<img id='imgstarttime' src=""{0}"" /> ", clock)
                .Append("<input type='text' id='txtstartdatetime' tabindex='3' class='form-control text-input start-time' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);'  onkeydown='txtstartdatetimekeydown(this, event);'  />")
                .Append("<span id='start-date-alert' class='alert-danger'></span>")
                .Append("</div>")
                .Append("<span id='reminder-info'>Reminder in 3hrs and 18minutes</span>")
                .Append("</div>")

                'finishdate
                .Append("<div id='row-finishdate' class='column clear-padding-left column-70'>")
                .AppendFormat("<div id='col-finishdate' class='control-box padding-top row-date-height'><label id='lblfinishdate' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Finish Date"))
                .Append("<input type='text' id='txtenddate' tabindex='4' class='form-control text-input end-date' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ondatechange(this);'  onkeydown='txtenddatekeydown(this, event);' />")
                .AppendFormat("<img id='imgendtime' src=""{0}"" />", clock)
                .Append("<input type='text' id='txtenddatetime' tabindex='4' class='form-control text-input end-time' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);' onkeydown='txtenddatetimekeydown(this, event);' />")
                .Append("</div>")
                .Append("<div id='col-noofdays' class='control-box control-box-40 padding-top row-date-height'>")
                .AppendFormat("<label class='caption' id='lblnoofdays'>{0}</label><br>", ModRemind.ChangeLanguageForText("No of Days"))
                ' The number of days defaults to 1, and a change calls changenoofdays. Its
                ' tabindex of 4 puts it in the same tab group as the finish date and time.
                .Append("<input tabindex='4' class='form-control text-input End-Date' id='txtnoofdays' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' type='text' onchange='javascript:changenoofdays(this);' value='1'>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-100' id='row-halfday' style='display: block;'>")
                .Append("<div class='control-box padding-top noborder'>")
                .Append("<div id='singledaybox' class='half-day-box'>")
                .Append("<label id='cstarthalfday' class='caption s-caption'></label><br>")
                ' The placeholders are reordered on purpose: {2} (Full Day) is emitted first and
                ' starts active, {0} (1st Half) is second, and {1} (2nd Half) is third and starts
                ' with the disabled class. Adding an argument means renumbering against this
                ' order.
                .AppendFormat("<span id='firstfullday' class='half-day active' onclick='togglehalfday(this);'>{2}</span><span id='firsthalfday' class='half-day' onclick='togglehalfday(this);'>{0}</span><span id='secondhalfday' class='half-day disabled' onclick='togglehalfday(this);'>{1}</span>", ModRemind.ChangeLanguageForText("1st Half"), ModRemind.ChangeLanguageForText("2nd Half"), ModRemind.ChangeLanguageForText("Full Day"))
                .Append("</div>")

                .Append("<div id='rangestartbox' class='half-day-box'>")
                .Append("<label id='crangestartday' class='caption s-caption'></label><br>")
                ' The outer div and the inner span both call tooglehalfdayleave with the id of the
                ' day span, "rangestartday". That id must match the span's own id.
                .Append("<div class='half-day p-right-30 active' onclick='javascript: tooglehalfdayleave(""rangestartday"", event);'>")
                .Append("<span id='rangestartday' class='display-day' onclick='javascript: tooglehalfdayleave(""rangestartday"", event);'></span>")
                ' stopPropagation keeps a click on the caret from also reaching the parent div's
                ' tooglehalfdayleave handler. The first argument, "startday", matches the suffix
                ' of the popover id au_startday emitted just after.
                .Append("<div class='caret-box' onclick='javascript: event.stopPropagation(); showackusers(""startday"", 33);'>")
                .Append("<span class='caret'></span>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='popover-container'>")
                .Append("<div class='popover left' id='au_startday' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                ' The two popover items pass "1" and "0.5" as the day value for the range start.
                ' Both anchors are emitted with no text.
                .Append("<li class='popover-item'><a id='sd-p-item1' onclick='javascript:changerangeday(this, ""rangestartday"", ""1"");'></a></li>")
                .Append("<li class='popover-item'><a id='sd-p-item2' onclick='javascript:changerangeday(this, ""rangestartday"", ""0.5"");'></a></li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("<span class='range-sep caption'>-</span>")
                .Append("</div>")

                .Append("<div id='rangefinishbox' class='half-day-box'>")
                .Append("<label id='crangefinishday' class='caption s-caption'></label><br>")
                .Append("<div class='half-day p-right-30 active' onclick='javascript: tooglehalfdayleave(""rangefinishday"", event);'>")
                .Append("<span id='rangefinishday' onclick='javascript: tooglehalfdayleave(""rangefinishday"", event);' class='display-day'></span>")
                ' This mirrors the start box: the "finishday" argument matches au_finishday, and
                ' the items below pass "1" and "0.5" for rangefinishday.
                .Append("<div class='caret-box' onclick='javascript: event.stopPropagation(); showackusers(""finishday"", 33);'>")
                .Append("<span class='caret'></span>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='popover-container'>")
                .Append("<div class='popover left' id='au_finishday' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                .Append("<li class='popover-item'><a id='fd-p-item1' onclick='javascript:changerangeday(this, ""rangefinishday"", ""1"");'></a></li>")
                .Append("<li class='popover-item'><a id='fd-p-item2' onclick='javascript:changerangeday(this, ""rangefinishday"", ""0.5"");'></a></li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='half-day-box'>")
                ' The total leave label is emitted empty.
                .Append("<label id='ctotalleaveday' class='caption s-caption'></label>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='column column-100' id='row-repeat'>")
                .Append("<div class='control-box padding-top noborder'>")
                .Append("<div id='allday' class='allday'>")
                ' "All day" shares tabindex 4 with the repeat checkbox and select. Their tab order
                ' follows document order after the finish date controls.
                .AppendFormat("<input tabindex='4' class='checkallday' id='chkallday' onchange='alldaychange()' type='checkbox'><label class='caption repeatlabel' for='chkallday'>{0}</label>", ModRemind.ChangeLanguageForText("All day"))
                .Append("</div>")
                .Append("<div id='col-repeat' class='col-repeat'>")
                .Append("<input tabindex='4' type='checkbox' class='checkrepeat' id='chkrepeat' onchange='repeatchange(this)'>")
                .AppendFormat("<label class='caption repeatlabel' for='chkrepeat'>{0}</label>", ModRemind.ChangeLanguageForText("Repeat"))
                .Append("<select tabindex='4' class='form-control action-select dropdown' id='cborepeat' onchange='changerepeatoption(this);'>")
                ' The repeat values are not sequential in display order: Every Day 0, Every
                ' Working Day 4, Every Week 1, Every Month 2, Every Year 3. changerepeatoption
                ' sees these numbers, so keep the values tied to their captions when reordering.
                .AppendFormat("<option value='0'>{0}</option>", ModRemind.ChangeLanguageForText("Every Day"))
                .AppendFormat("<option value='4'>{0}</option>", ModRemind.ChangeLanguageForText("Every Working Day"))
                .AppendFormat("<option value='1'>{0}</option>", ModRemind.ChangeLanguageForText("Every Week"))
                .AppendFormat("<option value='2'>{0}</option>", ModRemind.ChangeLanguageForText("Every Month"))
                .AppendFormat("<option value='3'>{0}</option>", ModRemind.ChangeLanguageForText("Every Year"))
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                'assigner
                .Append("<div id='row-organizer' class='column clear column-only-30'>")
                ' The focus and blur handlers pass this.parentElement.parentElement. From input
                ' #asearch that goes up through li to ul#assignee, so the list box rather than the
                ' input is styled. A click anywhere on the ul focuses #asearch, and #asuggestion
                ' is a disabled input beside it.
                .Append("<div class='control-box no-height padding-top' onclick=""focustocontrol('asearch')""><label id='lblorganizer' class='caption'>" & ModRemind.ChangeLanguageForText("Organizer") & "</label><br /><ul id='assignee' class='search-user assignee lassignee' onclick=""document.getElementById('asearch').focus();""><li class='noborder'><input class='form-control text-input search-input' id='asearch' tabindex='5' onkeyup='javascript: searchassignee(this, event);' ondblclick='javascript: dblclickfocus(this.parentElement.parentElement);' onkeydown='javascript: selectassignee(this, event);' onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'><input disabled='disabled' class='form-control text-input search-suggestion' id='asuggestion' type='text'></li></ul></div>")
                ' The organizer result list starts hidden, while the attendee list at the same
                ' position below has no display:none.
                .Append("<div id ='assignee-search-list' style='display:none'></div>")
                .Append("</div>")
                'reminder
                .Append("<div id='row-reminder' class='column clear-padding-left column-70'>")
                ' The translated caption is joined into the format string with &, and
                ' GetStatusSelectBoxHtml fills {0} after the line break.
                .AppendFormat("<div class='control-box status-control-box padding-top' onclick=""focustocontrol('cbostatus')""><label id='lblreminder' class='caption'>" & ModRemind.ChangeLanguageForText("Reminder") & "</label><br />{0}</div>", GetStatusSelectBoxHtml())
                .Append("</div>")

                'followers
                .Append("<div id='row-attendees' class='column column-100 clear'>")
                ' Attendees use the same structure as the organizer: focus goes to #fsearch on any
                ' click of ul#follower, and the parentElement chain styles the ul.
                .Append("<div class='control-box no-height padding-top' onclick=""focustocontrol('fsearch')""><label id='lblattendees' class='caption'>" & ModRemind.ChangeLanguageForText("Attendees") & "</label><br /><ul id='follower' class='search-user followers lfollowers' onclick=""document.getElementById('fsearch').focus();""><li class='noborder'><input class='form-control text-input search-input' id='fsearch' tabindex='7' onkeyup='javascript: searchfollowers(this, event);' onkeydown='javascript: selectfollower(this, event);' ondblclick='javascript: dblclickfocus(this.parentElement.parentElement);'  onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'><input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion' type='text'></li></ul></div>")
                .Append("<div id ='follower-search-list'></div>")
                .Append("</div>")
                ' The #more-fields wrapper starts inline. It holds the percentage, priority,
                ' submission comment, message, away message and remind-me rows, and closes after
                ' #row-remindme.
                .Append("<div id='more-fields' style='display:inline' class='clear'>")
                .Append("<div id='row-percentage' class='column column-only-30' style='display:none;'>")
                .AppendFormat("<div class='control-box padding-top' onclick=""focustocontrol('cbopercentage')""><label class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Percentage Completed"))
                ' The percentage select offers a blank option with value 0, then 10 to 100 in
                ' steps of 10. Example: picking "30" sends 30 to onpercentagechange.
                .Append("<select id='cbopercentage' tabindex='7' class='form-control lpercentage' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='onpercentagechange(this);'><option value='0'></option><option value='10'>10</option><option value='20'>20</option><option value='30'>30</option><option value='40'>40</option><option value='50'>50</option><option value='60'>60</option><option value='70'>70</option><option value='80'>80</option><option value='90'>90</option><option value='100'>100</option></select></div>")
                .Append("</div>")
                'priority
                .Append("<div id='row-priority' class='column clear-padding-left column-70' style='display:none;'>")
                ' The placeholder order is reversed here: {1} is the Priority caption and {0} the
                ' options from GetPrioritySelectBoxOptionHtml(Source).
                .AppendFormat("<div class='control-box padding-top' onclick=""focustocontrol('cbopriority')""><label class='caption'>{1}</label><br /><select id='cbopriority' tabindex='8' class='form-control lpriority' onfocus='javascript: onfocusctrl(this);'  ondblclick='javascript: dblclickfocus(this);' onblur='javascript: onblurctrl(this);' onchange='valuechanged(this);'>{0}</select></div>", GetPrioritySelectBoxOptionHtml(Source), ModRemind.ChangeLanguageForText("Priority"))
                .Append("</div>")
                'submission comment
                .Append("<div class='column column-100' id='row-submissioncomment' style='display:none;'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtsubmissioncomment')"">")
                .AppendFormat("<label id='lblsubmissioncomment' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Submission Comment"))
                ' The submission comment starts hidden. It shares tabindex 10 with the message and
                ' away message areas, which are ordered by document position.
                .Append("<div class='form-control text-input text-area text-area-description' id='txtsubmissioncomment' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='10'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")
                'message
                .Append("<div class='column column-100' id='row-description'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtdescription')"">")
                .AppendFormat("<label id='lbldescription' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Message"))
                .Append("<div class='form-control text-input text-area text-area-description' id='txtdescription' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='10'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")
                'away
                .Append("<div class='column column-100' id='row-notifymsg'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtnotifymsg')"">")
                .AppendFormat("<label id='lblnotifymsg' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Away Message"))
                .Append("<div class='form-control text-input text-area text-area-description' id='txtnotifymsg' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='10'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")
                'remindme
                .Append("<div id='row-remindme' class='column column-100 nopadding' style='display:none;'>")
                .Append("<div id='reminder-box' class='control-box'>")
                .Append("<div class='column column-only-30 reminder-control-box padding-top'>")
                .AppendFormat("<label id='lblreminderdate' class='caption'>{0}</label><br />", ModRemind.ChangeLanguageForText("Reminder Date"))
                .Append("<input id='txtreminderdate' type='text' class='form-control text-input show-toggle-top' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' tabindex='11'>")
                .AppendFormat("<img id='imgremindertime' src=""{0}"" /> ", clock)
                .Append("<input type='text' id='txtremindertime' tabindex='11' class='form-control text-input reminder-time show-toggle-top' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);'  />")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                ' The first tag closes #more-fields, opened above the percentage row. The two line
                ' breaks follow outside it.
                .Append("</div><br /><br />")

                .Append("<div class='column column-100' id='row-runapplication'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtrunapplication')"">")
                .AppendFormat("<label class='caption'>{0}</label><br>", ModRemind.ChangeLanguageForText("Application"))
                .Append("<div tabindex='12' class='form-control text-input text-area text-area-name' id='txtrunapplication' contenteditable='true' onkeydown='oncotenteditabledivkeydown(this, event);' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'></div>")
                ' The "..." button asks the host to pick a file through
                ' window.external.ChooseRunFile. A hidden file input with an assignfile handler is
                ' also emitted next to it.
                .Append("<input id='btnchoosefile' tabindex='12' type='button' class='choose-file' value='...' onclick='window.external.ChooseRunFile();' />")
                .Append("<input type='file' id='flechoosefile' style='display: none;' onchange='assignfile(this)' />")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-100' id='row-otheraction'>")
                .Append("<div class='control-box padding-top'>")
                ' All three action captions are emitted together in one row.
                .AppendFormat("<label id='lbllogoff' class='caption caption-logoff'>{0}</label>", ModRemind.ChangeLanguageForText("This Option automatically log off your computer after remind you 10 seconds by the time you specified."))
                .AppendFormat("<label id='lblshutdown' class='caption caption-shutdown'>{0}</label>", ModRemind.ChangeLanguageForText("This Option automatically shut down your computer after remind you 10 seconds by the time you specified."))
                .AppendFormat("<label id='lblreboot' class='caption caption-reboot'>{0}</label>", ModRemind.ChangeLanguageForText("This Option automatically reboot your computer after remind you 10 seconds by the time you specified."))
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-100' id='file-attach'>")
                .Append("<div class='control-box'>")
                ' The attachment icon opens openattachment and swaps its image through
                ' changeattachmenticon on hover. The same icon markup is emitted again in
                ' #row-buttons, so a change here usually belongs in both places.
                .AppendFormat("<div class='file-attachment'><img src='{0}' title='" & ModRemind.ChangeLanguageForText("File Attachment") & "' onmouseover='changeattachmenticon(this);' onmouseout='changeattachmenticon(this);' onclick='openattachment();' /></div>", attachIcon)
                .Append("<ul class='attachemnt-list'>")
                .Append("</ul>")
                ' The "Download All" element carries the download-all-toggle class and calls
                ' downloadallattachments.
                .AppendFormat("<div id='download-all' class='download-all download-all-toggle' onclick='downloadallattachments();'>{0}</div>", ModRemind.ChangeLanguageForText("Download All"))
                .Append("</div>")
                .Append("</div>")

                .Append("<div id='row-buttons' class='column column-100 padding-top clear'>")
                .AppendFormat("<div class='file-attachment'><img src='{0}' title='" & ModRemind.ChangeLanguageForText("File Attachment") & "' onmouseover='changeattachmenticon(this);' onmouseout='changeattachmenticon(this);' onclick='openattachment();' /></div>", attachIcon)
                ' Cancel is emitted before Save but has tabindex 16 against Save's 15, so the
                ' keyboard reaches Save first. Cancel closes through the same
                ' window.external.CloseMe as the header close icon.
                .AppendFormat("<input type='button' id='canceltask' class='btn btn-xs btn-secondary pull-right margin-left-5' value='{0}' onclick='javascript: window.external.CloseMe();' tabindex='16' title='{0} Alt + C' />", ModRemind.ChangeLanguageForText("Cancel"))
                .AppendFormat("<input type='button' id='savetask' class='btn btn-xs btn-success pull-right' value='{0}' onclick='javascript: addtask(this);' tabindex='15' title='{0} Alt + S' />", ModRemind.ChangeLanguageForText("Save"))
                .AppendFormat("<img class='pull-right add-load' src=""{0}"" />", loadimage)
                .Append("</div>")
                ' Status messages go into the empty #status span.
                .Append("<div id='row-status' class='column column-100'><span class='alert' id='status'></span></div>")
                .Append("<div id='bottom-container' class='column column-100'>")
                .Append("<div class='created-by'></div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                ' #event_display starts hidden, and #loading holds the large loader image. Both
                ' sit outside #main.
                .Append("<div id='event_display' style='display:none;'></div>")
                .Append("<div id='loading'>")
                .AppendFormat("<img src='{0}' />", loadimage1)
                .Append("</div>")
            End With
            ' This point is reached only if every append above succeeded, so the caller gets
            ' either the whole page or nothing.
            Return _sbhtml.ToString
        Catch ex As Exception
            ' After logging, the function ends without a Return, so Visual Basic returns Nothing
            ' for the String result, and a caller must handle Nothing.
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This parameterless wrapper fixes the type to Meeting and passes True, unlike the False used
    ''' when the form itself is built.
    ''' </summary>
    Private Function GetActionSelectBoxHtml() As String
        Try
            Return GetActionSelectBoxHtml(Enums.ReminderType.Meeting, True)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
End Class
