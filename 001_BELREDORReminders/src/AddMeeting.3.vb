' Builds the HTML for the event form: the header bar, the field rows, the Save and Cancel buttons
' and a loading overlay. Images are embedded first, and the returned source paths of some of them
' are placed into the markup. Most labels pass through ChangeLanguageForText before they are
' appended. _reminderType decides whether the Discuss icon is emitted, and PHost settings decide
' the Discuss and Close icons. Both functions log any exception and then return whatever sHTML
' holds, which is Nothing when the build failed.
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.Leave.Admin
Imports OM.Packet
Imports BELREDOR.Plugin

Partial Public Class AddMeeting
    Inherits Details

    ''' <summary>
    ''' Returns one HTML string assembled in a single StringBuilder pass. If any call throws, sHTML
    ''' stays unassigned, so the caller gets Nothing rather than partial markup.
    ''' </summary>
    Private Function GetMeetingHTML() As String
        ' Set only after the whole builder has been filled, so a failure part-way through never
        ' leaks a half-built page.
        Dim sHTML As String
        Dim sbHTML As StringBuilder
        ' These hold returned source paths that are used later in src attributes or in mouseover
        ' and mouseout handlers, so each must be assigned before the With block reads it.
        Dim sLoadImage20 As String
        Dim sLoadImage40 As String
        Dim sClockImage As String
        Dim sTabImage As String
        Dim sCantSendImage As String
        Dim sCloseImage As String
        Dim sSwitchTabImage As String
        Dim sEditImage As String
        Dim sEditImageOver As String
        Dim sWorkflowCollapseImage As String
        Dim sDiscussImage As String
        Dim sDiscussImageOver As String
        ' Both flags start False and at most one is set by the Select Case below. Together they
        ' decide whether the Discuss header icon is offered.
        Dim IsContactListOwner As Boolean
        Dim IsGroupChatOwner As Boolean

        Try
            ' The resource name and the file name are chosen by two separate calls that take their
            ' alternatives in the same order, so any new variant must keep the pairs aligned.
            ' Otherwise the embedded bytes and the file name would not match.
            sLoadImage20 = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
            sLoadImage40 = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_40", "load_40_2"), GetTemplateValue("load_40.gif", "load_40_2.gif"), True)

            ' These calls run only for their effect; their returned paths are not stored or used
            ' in this method.
            HtmlHelper.EmbedImageToSourcePath(My.Resources.dots3, "dots3.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.up2, "up2.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.down2, "down2.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.up2_blue, "up2b.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.down2_blue, "down2b.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.reminder_sel, "reminder_sel.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.reminder_unsel, "reminder_unsel.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc2, "closegc2.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_g, "arrow_g.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_b, "arrow_b.png", True)

            ' The clock icon path is reused three times, beside the start time, the finish time
            ' and the reminder time inputs.
            sClockImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.clock_16, "clock_16.png", True)

            HtmlHelper.EmbedImageToSourcePath(My.Resources.attach_18, "attach_18.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.attach_sel_18, "attach_sel_18.png", True)

            HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up, "thumbs_up.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down, "thumbs_down.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.block, "block.png", True)
            sTabImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_meeting, "tab_meeting.png", True)
            ' The four-argument form takes two resource names and then two file names, while the
            ' two-argument form on the next line takes one of each.
            sCloseImage = PHost.GetEmbedImageToSourcePath("close_18_light", "close_18_dark", "close_18_light.png", "close_18_dark.png")
            sCantSendImage = PHost.GetEmbedImageToSourcePath("close_18_red", "close_18_red.png")
            sSwitchTabImage = PHost.GetEmbedImageToSourcePath("double_arrow_18b", "double_arrow_18w", "double_arrow_18b.png", "double_arrow_18w.png")
            ' Edit uses the same paired selection as the loading images, while its hover image
            ' edit_b comes from a single fixed resource.
            sEditImage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("edit2", "edit1"), GetTemplateValue("edit2.png", "edit1.png"), True)
            sEditImageOver = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_b, "edit_b.png", True)
            sWorkflowCollapseImage = PHost.GetEmbedImageToSourcePath("workflow_coll", "workflow_coll_v3.png")

            sDiscussImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat_bubble_g, "chat_bubble_g.png", True)
            sDiscussImageOver = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat_bubble_b, "chat_bubble_b.png", True)

            sbHTML = New StringBuilder

            ' Only ContactListRequest and GroupChatRequest set a flag; every other reminder type
            ' leaves both flags False, so the Discuss icon depends only on
            ' PHost.IsCreateGroupchatEnabled.
            Select Case _reminderType
                Case ModRemind.ReminderType.ContactListRequest : IsContactListOwner = True
                Case ModRemind.ReminderType.GroupChatRequest : IsGroupChatOwner = True
            End Select

            With sbHTML
                .Append("<div class='header-container'>")
                ' The tab-switch control is produced by Func.GetMoveTabHtml from the double-arrow
                ' image and a translated tooltip.
                .Append(Func.GetMoveTabHtml(sSwitchTabImage, ChangeLanguageForText("Switch Tab")))
                .Append("<div id='content-header' class='content-header'>")
                .AppendFormat("<div class='header-image'><img id='imgheader' src='{0}' /></div>", sTabImage)
                .AppendFormat("<span id='header-title'>{0}</span>", ChangeLanguageForText("New Event"))

                .AppendFormat("<div id='task-wf' class='task-wf'><img src='{0}'></div>", sWorkflowCollapseImage)
                .Append("<div class='header-icons'>")
                .Append("<ul>")
                ' The Discuss item is emitted only for reminders that are neither contact-list nor
                ' group-chat requests and only when group chat creation is enabled. Even then it
                ' starts with display:none, so page script has to reveal it.
                If Not IsContactListOwner AndAlso Not IsGroupChatOwner AndAlso PHost.IsCreateGroupchatEnabled Then
                    ' The doubled quotes become literal double quotes inside the single-quoted
                    ' attribute. pmouseoveroutimage therefore receives the hover image on
                    ' mouseover and the plain image on mouseout.
                    .AppendFormat("<li id='discussion' class='discussion' style='display:none' onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='window.external.OpenGroupChat();'>", sDiscussImageOver, sDiscussImage)
                    .AppendFormat("<img title='{1}' src='{0}'>", sDiscussImage, ChangeLanguageForText("Discuss"))
                    .Append("</li>")
                End If

                ' The Edit item is always emitted but starts hidden. Clicking it calls
                ' toggleeventdisplay with 0.
                .AppendFormat("<li id='edit-event' style='display:none' onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='toggleeventdisplay(0)'>", sEditImageOver, sEditImage)
                .AppendFormat("<img title='{1}' src='{0}'>", sEditImage, ChangeLanguageForText("Edit"))
                .Append("</li>")

                ' For example, with the default view on and the form opened from the month view,
                ' _isFromMonthView is True and no close icon is written. The Cancel button further
                ' down still calls CloseMe.
                If PHost.GetDefaultView AndAlso Not _isFromMonthView Then
                    ' Format index 2 supplies the title, while 0 and 1 give the hover image (the
                    ' red close_18_red image) and the normal close image.
                    .AppendFormat("<li class='event-close' title='{2}' onmouseover='javascript:pmouseoveroutimage(this,""{0}"");' onmouseout ='javascript:pmouseoveroutimage(this,""{1}"");' onclick='window.external.CloseMe()'>", sCantSendImage, sCloseImage, ChangeLanguageForText("Close"))
                    .AppendFormat("<img title='{1}' src='{0}'>", sCloseImage, ChangeLanguageForText("Close"))
                    .Append("</li>")
                End If

                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div id='main'>")
                .Append("<div id='main-inner'>")


                .Append("<div id='project-header' class='project-header'><img class='project-img' /><span class='project-name'></span></div>")
                .Append("<div class='column column-100' id='row-action'>")
                .Append("<div class='control-box noborder' onclick=""focustocontrol('cboactions')"">")
                .AppendFormat("<label class='caption action-label'>{0}:  </label>", ChangeLanguageForText("Actions"))
                ' The rsid attribute carries _remoteServerID into the page so that script handling
                ' selectaction can read it from the select element.
                .AppendFormat("<select tabindex='1' class='form-control action-select dropdown' id='cboactions' onchange='selectaction(this)' rsid='{0}'>", _remoteServerID)
                ' The option elements come from the two-argument overload called with False; the
                ' parameterless wrapper at the end of this file passes True instead.
                .Append(GetActionSelectBoxHtml(_reminderType, False))
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='column column-only-30' id='row-leavetype'>")
                .Append("<div class='control-box' onclick=""focustocontrol('cboleavetype')"">")
                .AppendFormat("<label class='caption'>{0}</label><br />", ChangeLanguageForText("Type"))
                ' The leave type list is emitted with no options, so its contents must be supplied
                ' after the page loads.
                .Append("<select tabindex= '1' class='form-control lstatus' id='cboleavetype' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'>")
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-70 clear-padding-left' id='row-duration'>")
                .Append("<div class='control-box' onclick=""focustocontrol('cboduration')"">")
                .AppendFormat("<label class='caption'>{0}</label><br />", ChangeLanguageForText("Duration"))
                .Append("<select tabindex='1' class='form-control lstatus' id='cboduration' onchange='leavedurationchange(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'>")
                ' The format puts the text in {0} and the value in {1}, so Leave posts 2 and Time
                ' Off posts 1 to leavedurationchange.
                .AppendFormat("<option value='{1}'>{0}</option>", ChangeLanguageForText("Leave"), 2)
                .AppendFormat("<option value='{1}'>{0}</option>", ChangeLanguageForText("Time Off"), 1)
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")

                'Title
                .Append("<div id='row-title' class='column column-100'>")
                .AppendFormat("<div class='control-box' onclick=""focustocontrol('txttaskname')""><label id='lbltitle' class='caption'>{0}</label><br />", ChangeLanguageForText("Title"))
                ' The editable title is a div wrapping an empty pre element rather than an input,
                ' and its keydown goes through oncotenteditabledivkeydown.
                .Append("<div class='form-control text-input text-area text-area-name' id='txttaskname' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);' ondblclick='javascript: dblclickfocus(this);' tabindex='2'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")
                'End of Title

                'start and end date
                .Append("<div id='row-date' class='column clear column-only-30 row-start-date'>")
                ' The start date and start time inputs share tabindex 3, so the browser orders
                ' them by document position.
                .AppendFormat("<div class='control-box padding-top row-date-height'><label id='lblstartdate' class='caption'>{0}</label><br />", ChangeLanguageForText("Start Date"))
                .Append("<input type='text' id='txtstartdate' tabindex='3' class='form-control text-input start-date' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ondatechange(this);' onkeydown='txtstartdatekeydown(this, event);'  />")
                .AppendFormat("<img id='imgstarttime' src=""{0}"" /> ", sClockImage)
                .Append("<input type='text' id='txtstartdatetime' tabindex='3' class='form-control text-input start-time' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);'  onkeydown='txtstartdatetimekeydown(this, event);'  />")
                .Append("<span id='start-date-alert' class='alert-danger'></span>")
                .Append("</div>")

                ' This text is fixed English and, unlike the other labels, is not passed through
                ' ChangeLanguageForText. It sits inside row-date but outside the control-box
                ' closed just above.
                .Append("<span id='reminder-info'>Reminder in 3hrs and 18minutes</span>")

                ' Closes row-date, which opened at the start of this section.
                .Append("</div>")
                .Append("<div id='row-finishdate' class='column clear-padding-left column-70'>")
                .AppendFormat("<div id='col-finishdate' class='control-box padding-top row-date-height'><label id='lblfinishdate' class='caption'>{0}</label><br />", ChangeLanguageForText("Finish Date"))
                ' The finish inputs reuse ondatechange and ontimechange, the same handlers as the
                ' start inputs, so those handlers must work out from the element passed in which
                ' field changed.
                .Append("<input type='text' id='txtenddate' tabindex='4' class='form-control text-input end-date' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ondatechange(this);'  onkeydown='txtenddatekeydown(this, event);' />")
                .AppendFormat("<img id='imgendtime' src=""{0}"" />", sClockImage)
                .Append("<input type='text' id='txtenddatetime' tabindex='4' class='form-control text-input end-time' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);' onkeydown='txtenddatetimekeydown(this, event);' />")
                .Append("</div>")

                ' The day count box sits inside row-finishdate next to col-finishdate; both are
                ' closed by the div a few lines down.
                .Append("<div id='col-noofdays' class='control-box control-box-40 padding-top row-date-height'>")
                .AppendFormat("<label class='caption' id='lblnoofdays'>{0}</label><br>", ChangeLanguageForText("No of Days"))
                ' The day count starts at 1 and is handled by changenoofdays on change.
                .Append("<input tabindex='4' class='form-control text-input End-Date' id='txtnoofdays' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' type='text' onchange='javascript:changenoofdays(this);' value='1'>")
                .Append("</div>")

                .Append("</div>")

                'halfday
                .Append("<div class='column column-100' id='row-halfday' style='display: block;'>")
                .Append("<div class='control-box padding-top noborder'>")

                .Append("<div id='singledaybox' class='half-day-box'>")
                .Append("<label id='cstarthalfday' class='caption s-caption'></label><br>")
                ' The format order is {2} Full Day, {0} 1st Half, {1} 2nd Half. The page opens
                ' with Full Day active and 2nd Half disabled.
                .AppendFormat("<span id='firstfullday' class='half-day active' onclick='togglehalfday(this);'>{2}</span><span id='firsthalfday' class='half-day' onclick='togglehalfday(this);'>{0}</span><span id='secondhalfday' class='half-day disabled' onclick='togglehalfday(this);'>{1}</span>", ChangeLanguageForText("1st Half"), ChangeLanguageForText("2nd Half"), ChangeLanguageForText("Full Day"))
                .Append("</div>")

                .Append("<div id='rangestartbox' class='half-day-box'>")
                .Append("<label id='crangestartday' class='caption s-caption'></label><br>")
                ' Both the outer div and the inner span call tooglehalfdayleave with the same
                ' target id, so a click on either one toggles the range start day.
                .Append("<div class='half-day p-right-30 active' onclick='javascript: tooglehalfdayleave(""rangestartday"", event);'>")
                .Append("<span id='rangestartday' class='display-day' onclick='javascript: tooglehalfdayleave(""rangestartday"", event);'></span>")
                ' stopPropagation keeps a click on the caret from bubbling to the enclosing
                ' half-day div, which would otherwise also fire tooglehalfdayleave.
                .Append("<div class='caret-box' onclick='javascript: event.stopPropagation(); showackusers(""startday"", 33);'>")
                .Append("<span class='caret'></span>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='popover-container'>")
                .Append("<div class='popover left' id='au_startday' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                ' The two popover anchors are emitted without text and pass the strings 1 and 0.5
                ' to changerangeday for the rangestartday display.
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
                ' The finish range mirrors the start range and uses the finishday names and the
                ' au_finishday popover.
                .Append("<div class='half-day p-right-30 active' onclick='javascript: tooglehalfdayleave(""rangefinishday"", event);'>")
                .Append("<span id='rangefinishday' onclick='javascript: tooglehalfdayleave(""rangefinishday"", event);' class='display-day'></span>")
                ' showackusers receives finishday and 33 here, matching the startday call above.
                .Append("<div class='caret-box' onclick='javascript: event.stopPropagation(); showackusers(""finishday"", 33);'>")
                .Append("<span class='caret'></span>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='popover-container'>")
                .Append("<div class='popover left' id='au_finishday' style='display: none;'>")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                ' These anchors pass the same strings, 1 and 0.5, as the start popover but target
                ' rangefinishday.
                .Append("<li class='popover-item'><a id='fd-p-item1' onclick='javascript:changerangeday(this, ""rangefinishday"", ""1"");'></a></li>")
                .Append("<li class='popover-item'><a id='fd-p-item2' onclick='javascript:changerangeday(this, ""rangefinishday"", ""0.5"");'></a></li>")
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='half-day-box'>")
                ' The total leave caption is emitted empty, so its text has to be filled in from
                ' script.
                .Append("<label id='ctotalleaveday' class='caption s-caption'></label>")
                .Append("</div>")

                .Append("</div>")
                .Append("</div>")
                'repeat

                .Append("<div class='column column-100' id='row-repeat'>")
                .Append("<div class='control-box padding-top noborder'>")
                .Append("<div id='allday' class='allday'>")
                ' The All day checkbox and the Repeat controls share the row-repeat row but sit in
                ' separate child divs.
                .AppendFormat("<input tabindex='4' class='checkallday' id='chkallday' onchange='alldaychange()' type='checkbox'><label class='caption repeatlabel' for='chkallday'>{0}</label>", ChangeLanguageForText("All day"))
                .Append("</div>")
                .Append("<div id='col-repeat' class='col-repeat'>")
                .Append("<input tabindex='4' type='checkbox' class='checkrepeat' id='chkrepeat' onchange='repeatchange(this)'>")
                .AppendFormat("<label class='caption repeatlabel' for='chkrepeat'>{0}</label>", ChangeLanguageForText("Repeat"))
                ' The option values do not follow display order: Every Day is 0, Every Working Day
                ' is 4, then Week 1, Month 2 and Year 3. changerepeatoption reads the value, so
                ' reordering the options must keep these codes.
                .Append("<select tabindex='4' class='form-control action-select dropdown' id='cborepeat' onchange='changerepeatoption(this);'>")
                .AppendFormat("<option value='0'>{0}</option>", ChangeLanguageForText("Every Day"))
                .AppendFormat("<option value='4'>{0}</option>", ChangeLanguageForText("Every Working Day"))
                .AppendFormat("<option value='1'>{0}</option>", ChangeLanguageForText("Every Week"))
                .AppendFormat("<option value='2'>{0}</option>", ChangeLanguageForText("Every Month"))
                .AppendFormat("<option value='3'>{0}</option>", ChangeLanguageForText("Every Year"))
                .Append("</select>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")



                'organizer and reminder
                .Append("<div id='row-organizer' class='column clear column-only-30'>")
                ' The focus and blur handlers get this.parentElement.parentElement, which goes
                ' from the input to its li and then to the ul. The highlight is therefore applied
                ' to the whole assignee list, and a click anywhere on that list refocuses asearch.
                .Append("<div class='control-box no-height padding-top' onclick=""focustocontrol('asearch')""><label id='lblorganizer' class='caption'>" + ChangeLanguageForText("Organizer") + "</label><br /><ul id='assignee' class='search-user assignee lassignee' onclick=""document.getElementById('asearch').focus();""><li class='noborder'><input class='form-control text-input search-input' id='asearch' tabindex='5' onkeyup='javascript: searchassignee(this, event);' ondblclick='javascript: dblclickfocus(this.parentElement.parentElement);' onkeydown='javascript: selectassignee(this, event);' onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'><input disabled='disabled' class='form-control text-input search-suggestion' id='asuggestion' type='text'></li></ul></div>")
                ' The organizer search results container starts hidden, unlike the attendee
                ' results container below.
                .Append("<div id ='assignee-search-list' style='display:none'></div>")
                .Append("</div>")

                .Append("<div id='row-reminder' class='column clear-padding-left column-70'>")
                ' The translated Reminder label is concatenated into the format string itself, so
                ' any brace in that text would be parsed as a format item. A FormatException there
                ' is caught below and the method returns Nothing.
                .AppendFormat("<div class='control-box status-control-box padding-top' onclick=""focustocontrol('cbostatus')""><label id='lblreminder' class='caption'>" + ChangeLanguageForText("Reminder") + "</label><br />{0}</div>", GetStatusSelectBoxHtml())
                .Append("</div>")

                'attendees
                .Append("<div id='row-attendees' class='column column-100 clear'>")
                ' The attendee box uses the same pattern as the organizer box, with fsearch and
                ' fsuggestion and the searchfollowers and selectfollower handlers.
                .Append("<div class='control-box no-height padding-top' onclick=""focustocontrol('fsearch')""><label id='lblattendees' class='caption'>" + ChangeLanguageForText("Attendees") + "</label><br /><ul id='follower' class='search-user followers lfollowers' onclick=""document.getElementById('fsearch').focus();""><li class='noborder'><input class='form-control text-input search-input' id='fsearch' tabindex='7' onkeyup='javascript: searchfollowers(this, event);' onkeydown='javascript: selectfollower(this, event);' ondblclick='javascript: dblclickfocus(this.parentElement.parentElement);'  onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'><input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion' type='text'></li></ul></div>")
                .Append("<div id ='follower-search-list'></div>")
                .Append("</div>")

                ' % complete
                .Append("<div id='more-fields' style='display:inline' class='clear'>")
                .Append("<div id='row-percentage' class='column column-only-30' style='display:none;'>")
                ' The percentage options run from 0 to 100 in steps of 10, and the 0 option has
                ' empty text, so an unset value shows as a blank choice.
                .AppendFormat("<div class='control-box padding-top' onclick=""focustocontrol('cbopercentage')""><label class='caption'>{0}</label><br /><select id='cbopercentage' tabindex='7' class='form-control lpercentage' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='onpercentagechange(this);'><option value='0'></option><option value='10'>10</option><option value='20'>20</option><option value='30'>30</option><option value='40'>40</option><option value='50'>50</option><option value='60'>60</option><option value='70'>70</option><option value='80'>80</option><option value='90'>90</option><option value='100'>100</option></select></div>", ChangeLanguageForText("Percentage Completed"))
                .Append("</div>")

                ' priority
                .Append("<div id='row-priority' class='column clear-padding-left column-70' style='display:none;'>")
                ' Format index 0 takes the option list from GetPrioritySelectBoxOptionHtml(Source)
                ' and index 1 takes the label, which is the reverse of their order in the markup.
                .AppendFormat("<div class='control-box padding-top' onclick=""focustocontrol('cbopriority')""><label class='caption'>{1}</label><br /><select id='cbopriority' tabindex='8' class='form-control lpriority' onfocus='javascript: onfocusctrl(this);'  ondblclick='javascript: dblclickfocus(this);' onblur='javascript: onblurctrl(this);' onchange='valuechanged(this);'>{0}</select></div>", GetPrioritySelectBoxOptionHtml(Source), ChangeLanguageForText("Priority"))
                .Append("</div>")

                ' The submission comment row starts hidden and shares tabindex 10 with the message
                ' and away message fields.
                .Append("<div class='column column-100' id='row-submissioncomment' style='display:none;'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtsubmissioncomment')"">")
                .AppendFormat("<label id='lblsubmissioncomment' class='caption'>{0}</label><br />", ChangeLanguageForText("Submission Comment"))
                .Append("<div class='form-control text-input text-area text-area-description' id='txtsubmissioncomment' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='10'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-100' id='row-description'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtdescription')"">")
                .AppendFormat("<label id='lbldescription' class='caption'>{0}</label><br />", ChangeLanguageForText("Message"))
                .Append("<div class='form-control text-input text-area text-area-description' id='txtdescription' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='10'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-100' id='row-notifymsg'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtnotifymsg')"">")
                .AppendFormat("<label id='lblnotifymsg' class='caption'>{0}</label><br />", ChangeLanguageForText("Away Message"))
                .Append("<div class='form-control text-input text-area text-area-description' id='txtnotifymsg' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='10'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")

                ' The reminder date row starts hidden; its time input reuses ontimechange with the
                ' other time fields.
                .Append("<div id='row-remindme' class='column column-100 nopadding' style='display:none;'>")
                .Append("<div id='reminder-box' class='control-box'>")
                .Append("<div class='column column-only-30 reminder-control-box padding-top'>")
                .AppendFormat("<label id='lblreminderdate' class='caption'>{0}</label><br />", ChangeLanguageForText("Reminder Date"))
                .Append("<input id='txtreminderdate' type='text' class='form-control text-input show-toggle-top' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' tabindex='11'>")
                .AppendFormat("<img id='imgremindertime' src=""{0}"" /> ", sClockImage)
                .Append("<input type='text' id='txtremindertime' tabindex='11' class='form-control text-input reminder-time show-toggle-top' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);'  />")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                ' attach files
                .Append("<div class='column column-100' id='file-attach'>")
                ' A click anywhere in the attachment box goes to attachclick with the event, and
                ' the attachment list starts empty.
                .Append("<div class='control-box noborder' onclick='attachclick(event);'>")
                .AppendFormat("<label id='lblattachments' class='caption'>{0}</label><br>", ChangeLanguageForText("File Attachment"))
                .Append("<ul class='attachemnt-list'>")
                .Append("</ul>")
                .AppendFormat("<span id='attach-add' class='attach-add'>{0}</span>", ChangeLanguageForText("Attach Files"))
                .AppendFormat("<div id='download-all' class='download-all' onclick='downloadallattachments();'>{0}</div>", ChangeLanguageForText("Download All"))
                .Append("</div>")
                .Append("</div>")
                .Append("</div><br /><br />")

                .Append("<div class='column column-100' id='row-runapplication'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtrunapplication')"">")
                .AppendFormat("<label class='caption'>{0}</label><br>", ChangeLanguageForText("Application"))
                .Append("<div tabindex='12' class='form-control text-input text-area text-area-name' id='txtrunapplication' contenteditable='true' onkeydown='oncotenteditabledivkeydown(this, event);' ondblclick='javascript: dblclickfocus(this);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'></div>")
                ' The visible button asks the host through window.external.ChooseRunFile. The
                ' hidden file input below, with its assignfile handler, is a separate route that
                ' no emitted control triggers directly.
                .Append("<input id='btnchoosefile' tabindex='12' type='button' class='choose-file' value='...' onclick='window.external.ChooseRunFile();' />")
                .Append("<input type='file' id='flechoosefile' style='display: none;' onchange='assignfile(this)' />")
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='column column-100' id='row-otheraction'>")
                .Append("<div class='control-box padding-top'>")
                ' All three explanation captions are emitted together and are told apart only by
                ' their id and class.
                .AppendFormat("<label id='lbllogoff' class='caption caption-logoff'>{0}</label>", ChangeLanguageForText("This Option automatically log off your computer after remind you 10 seconds by the time you specified."))
                .AppendFormat("<label id='lblshutdown' class='caption caption-shutdown'>{0}</label>", ChangeLanguageForText("This Option automatically shut down your computer after remind you 10 seconds by the time you specified."))
                .AppendFormat("<label id='lblreboot' class='caption caption-reboot'>{0}</label>", ChangeLanguageForText("This Option automatically reboot your computer after remind you 10 seconds by the time you specified."))
                .Append("</div>")
                .Append("</div>")

                ' buttons
                .Append("<div id='row-buttons' class='column column-100 padding-top clear'>")
                ' Cancel calls the same host CloseMe as the header close icon, and its title adds
                ' the Alt + C hint to the translated caption.
                .AppendFormat("<input type='button' id='canceltask' class='btn btn-xs btn-secondary pull-right margin-left-5' value='{0}' onclick='javascript: window.external.CloseMe();' tabindex='16' title='{0} Alt + C' />", ChangeLanguageForText("Cancel"))
                ' Save hands the button element to addtask, and its title adds the Alt + S hint.
                .AppendFormat("<input type='button' id='savetask' class='btn btn-xs btn-success pull-right' value='{0}' onclick='javascript: addtask(this);' tabindex='15' title='{0} Alt + S' />", ChangeLanguageForText("Save"))
                ' The small loading image sits beside the buttons and uses the path embedded at
                ' the top of the method.
                .AppendFormat("<img class='pull-right add-load' src=""{0}"" />", sLoadImage20)
                .Append("</div>")
                ' The empty status span is where script can place messages after Save.
                .Append("<div id='row-status' class='column column-100'><span class='alert' id='status'></span></div>")

                .Append("<div id='bottom-container' class='column column-100'>")
                .Append("<div class='created-by'></div>")
                .Append("</div>")

                .Append("</div>")
                ' These two closes end main-inner and then main.
                .Append("</div>") 'end of main

                ' event_display is emitted hidden and empty, separate from main.
                .Append("<div id='event_display' style='display:none;'></div>")
                .Append("<div id='loading'>")
                ' The loading overlay uses the larger loading image embedded at the start.
                .AppendFormat("<img src='{0}' />", sLoadImage40)
                .Append("</div>")
            End With

            ' This is reached only when every append succeeded.
            sHTML = sbHTML.ToString

        Catch ex As Exception
            ' The exception is logged and not rethrown, so the failure reaches the caller only as
            ' a Nothing result.
            Func.LogData(ex)
        End Try

        ' The caller must allow for Nothing here, because that is the result whenever the try
        ' block failed.
        Return sHTML
    End Function

    ''' <summary>
    ''' Delegates to the two-argument overload with the current reminder type and True, while the
    ''' form body above uses False. Like the method above, it logs any exception and returns
    ''' Nothing.
    ''' </summary>
    Private Function GetActionSelectBoxHtml() As String
        Dim sHTML As String
        Try
            sHTML = GetActionSelectBoxHtml(_reminderType, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sHTML
    End Function

End Class
