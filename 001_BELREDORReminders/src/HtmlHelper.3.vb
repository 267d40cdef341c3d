' Builds, as one string, the stylesheet for the new-event edit form (everything under #main) and
' for the read-only view of a saved event (#event_display and #calendar-display-view).
' GetNewEventCSS adds two inline CSS blocks and the output of two helpers, GetNewButtonCSS and
' GetNewEventRailCSS, to an XElement in a fixed order and returns its text. The order of those Add
' calls is the cascade order of the returned sheet, so a later rule beats an earlier one of equal
' specificity. Many rules here are written to override rules from GetDetailCSS and
' GetSearchListSlimScrollBarCSS, which the sheet's own comments name.
Partial Public Class HtmlHelper

    ''' <summary>
    ''' Shared and stateless, so each call rebuilds the same string from scratch. The sheet is
    ''' assembled in four steps: the edit-form block, the scoped button skin, the created-by and
    ''' read-only-view block, and then the rail rules. Moving a step changes which rules win on
    ''' ties. For example, the button skin must follow the block that fixes #row-buttons in place,
    ''' and the rail output must stay last so it follows both inline blocks. The returned text is
    ''' plain CSS, ready to be placed into the page by the caller.
    ''' </summary>
    Public Shared Function GetNewEventCSS() As String
        ' The element only collects text. Only its Value is read, never the element as XML, so the
        ' "css" name and the empty namespace never reach the result. Because Value gives back
        ' unescaped text, characters that XML would escape, such as ">" or "&" in a selector, come
        ' through exactly as written.
        Dim css As New XElement(XName.Get("css", ""))

        ' This is a VB multi-line literal, so every double quote inside it must be doubled. The
        ' ""Task"" and ""09/01/2026"" in the comments come out as single quotes, and a lone quote
        ' would end the string. Several values here are paired and must change together. #main
        ' bottom:56px must equal the 56px height given to #row-buttons at the end of this block.
        ' The 30px .control-box padding-left is repeated as the 40px search-list left (10px gutter
        ' plus 30px) and as .created-by padding-left in the next block. #cboactions and #cborepeat
        ' need !important to beat the .action-select width.
        css.Add("
/* ===== New Event (B2) - light ===== */
/* clears the fixed footer and nothing more - the created-by line is in the flow
   and pays for itself. Anything larger shows as a dead band above Save and
   Cancel, which reads as an empty field. */
/* The scrolling pane STOPS where the fixed Save / Cancel bar starts, rather than
   running the full height with a spacer under it. GetDetailCSS gives #main and
   #event_display bottom:0; only #main has the bar, so only #main is shortened -
   by exactly the 56px #row-buttons is given below. Three things fall out of it:
   no content can end up behind the bar, the slim scrollbar's rail stops at the
   bar instead of running past it, and no padding spacer is needed - which
   matters, because IE leaves a scroller's OWN padding-bottom out of scrollHeight,
   so a spacer on #main could never be scrolled into anyway. The 8px on
   #main-inner is just breathing room above the bar, and being on the child it
   does count. */
#main{ bottom:56px; padding-bottom:0px; }
#main-inner{ padding-bottom:8px; }

/* the rail: a 30px gutter holding one drawn icon per row.
   The row underline from GetDetailCSS is deliberately LEFT ALONE - it separates
   the fields, and .control-box.active turns it blue on focus (onfocusctrl adds
   that class), which is the focus cue users already know. */
#main .control-box{
background-repeat:no-repeat;
background-position:0px 13px;
padding-left:30px;
padding-top:9px;
padding-bottom:6px;
}
/* right hand column of a pair - caption names it, so no icon and no gutter */
#main #row-finishdate .control-box,
#main #row-reminder .control-box,
#main #row-duration .control-box,
#main #row-priority .control-box{
padding-left:0px;
background-image:none;
}
/* .control-box.active keeps the blue underline from GetDetailCSS - no override */

/* caption above every value */
#main .caption{
display:block;
font-size:12px;
color:#8b909b;
letter-spacing:0.2px;
line-height:15px;
margin-bottom:2px;
}
/* Reminder Date is the one row whose caption is NOT a direct child of the
   .control-box - it sits inside .reminder-control-box, a .column of its own - and
   that wrapper threw the row out of line twice over:

   vertically, its padding-top put the caption 24px below the control-box top
   against 9px on every other row, so the rail icon (painted at a fixed 13px)
   floated above its label and the row carried more top space than its neighbours;

   horizontally, the row carries .nopadding, which strips the 10px gutters .column
   gives every other row, and the wrapper's own 10px puts them back INSIDE. The
   caption therefore landed at 40px like everywhere else, but the control box did
   not: measured cbL=0 cbW=470 here against cbL=10 cbW=450 on every other row - so
   the rail icon sat 10px left of the rest and the row underline ran 20px wider.

   Put the gutters back on the row itself and take the wrapper's padding off, and
   the caption stays exactly where it is while the box, the icon and the underline
   all line up. */
#main #row-remindme{ padding-left:10px !important; padding-right:10px !important; }
#main #row-remindme .reminder-control-box{ padding:0px; }

#main .caption-logoff, #main .caption-shutdown, #main .caption-reboot{
font-size:12px;
line-height:18px;
}
#main .s-caption{ font-size:10px; text-transform:uppercase; letter-spacing:0.6px; }

/* Actions reads as a normal row instead of an inline label plus dropdown */
#main .action-label{ display:block; font-weight:normal; }
#main .action-select{ width:100% !important; margin-left:0px; margin-right:0px; }
/* Actions is a short, fixed list of words, so a pill stretched across the whole
   row just to hold ""Task"" reads as an empty field. Size it to the longest
   option instead. Kept on the id, so #cborepeat below still gets the
   .action-select width and only this one dropdown shrinks. */
#main #cboactions{ width:200px !important; }
#main #row-action{ padding-bottom:2px; }
#main #row-action, #main #row-action .control-box{ background-color:transparent; }

/* the title is the subject of the event, so it carries the weight.

   min-height has to MATCH the line-height, or the row jumps the first time the
   field is clicked. Title is a contenteditable div holding an empty inline
   pre, so while it is empty and unfocused it has no line box at all and stands
   at GetDetailCSS's min-height of 20px; the moment it takes focus IE creates the
   caret's line box and the box grows to the 22px line-height - measured 20 then
   22 in the real engine, with every row below Title, the Save bar included, sliding
   down 2px and staying there. Reserving the line box up front costs nothing
   visually (the field already looked 20px tall) and holds the form still. */
#main .text-area-name{ font-size:16px; line-height:22px; min-height:22px; }

/* selects, dates and times all read as the same pill.
   Only these controls get pill padding - the contenteditable areas and the
   people search inputs keep the padding:0px GetDetailCSS gives them, or the
   value stops lining up under its caption. */
#main .lstatus, #main .lpercentage, #main .lpriority, #main .dropdown,
#main .start-date, #main .end-date, #main .start-time, #main .end-time,
#main .reminder-time, #main #txtnoofdays, #main #txtreminderdate{
background-color:#f4f5f8;
border:1px solid #e2e4ea;
border-radius:6px;
padding:5px 9px;
max-width:100%;
}
/* The pills that carry a FIXED width - .lstatus is 200px, .lpercentage and
   .lpriority 100px - are sized for the wide layout, where a 30pc column is
   roomy enough. Narrow the window below the 1000px breakpoint and a pair of
   columns falls back to 50/50: Type then has 169px of room for a 200px pill,
   which spilled 21px past its own column while Duration - the 70pc column
   carries .clear-padding-left, so its pill starts hard on the boundary - was
   painted straight over the overflow. The two dropdowns read as one joined
   control with no gutter between them.

   max-width above caps the border box (this page runs in BackCompat, so a
   width IS the border box) at the column, which restores the 10px .column
   gutter. Measured at 470px the Type pill now ends at 209 with Duration
   starting at 219; at 1060px nothing moves at all, because 200px still fits.
   Kept as max-width rather than a smaller fixed width so the wide layout the
   200px was chosen for is untouched. */

/* Assignee and Status are the one pair where a chip list sits beside a pill, and
   the two do not measure the same. Both control boxes draw the row underline, so
   the difference showed up as two underlines at different heights - and as a
   Status pill hanging lower than the chip beside it.

   Measured in the real engine at 504px: the chip list occupies 5px of list
   padding + 2px chip margin + a 26px chip + 2px = 35px, while the pill carried
   .lstatus's legacy margin-top:7px and .form-control's margin:5px 0px around a
   32px box = 44px, putting the left underline at y=224 and the right at y=232.

   4px above and none below brings the pill back to the chip's 36px slot, which
   lands both underlines on 224 and leaves the taller pill centred on the shorter
   chip to within half a pixel. Scoped to #row-reminder: the other paired rows
   are pill beside pill and already agree. */
#main #row-reminder .lstatus{ margin-top:4px !important; margin-bottom:0px; }

/* Date and time used to be a floated input plus an absolutely placed one at
   left:50pc, with a clock image dropped on top. That 50pc is measured against
   the padding box, so once the rail added 30px of padding the time pill slid
   left and covered the date. Float them both instead, and drop the separate
   clock images - the rail already carries a clock for the whole row. */
#main .start-date, #main .end-date, #main #txtreminderdate{
width:50%;
float:left;
}
#main .start-time, #main .end-time, #main .reminder-time{
position:static;
left:auto;
float:left;
width:47%;
margin-left:3%;
padding-left:9px !important;
background-color:#f4f5f8;
}
#main #imgstarttime, #main #imgendtime, #main #imgremindertime{
display:none !important;
}
/* the fixed 59px was sized for a bare underline and clips a pill, which also
   let the next floated row ride up over this one */
#main .row-date-height{
height:auto;
min-height:58px;
}
/* Time Off (leavedurationchange case 1) is the one leave duration where the two
   halves of this row need very different room: Start Time carries a date AND a
   time, End Time carries a time only - its date box is set display:none - and
   Total Hours holds one or two characters. Split 50/50 they do not fit. Measured
   at a 440px window: the date box came out 81px against the 86px ""09/01/2026""
   needs, and the end time 57px against 73px - which is exactly the ""09/01/202""
   and ""30 PM"" clipping in the report.

   leavedurationchange now marks the START row .houronly too, so this pair can be
   rebalanced for Time Off without touching Leave or any of the meeting and task
   durations that share these classes. */
#main #row-date.houronly{ width:60%; }
#main #row-finishdate.houronly{ width:40%; }
#main #row-date.houronly .start-date{ width:54%; }
#main #row-date.houronly .start-time{ width:44%; margin-left:2%; }
/* The End Time cell holds nothing but the time here, so the time takes all of it.
   47% was the figure the B2 pass gave EVERY .end-time; correct for the date plus
   time cell it was written for, and the whole bug in this one, where it left a
   ""08:30 PM"" sharing its cell with a hidden date box. */
#main .houronly .end-time{ width:100%; margin-left:0px; }
/* Total Hours is one or two characters but its box was still on the shared 50pc,
   which came to 26px once the column above was narrowed - a pixel under what ""1""
   and its padding need. It owns its cell too, for the same reason the end time
   does. */
#main .houronly #txtnoofdays{ width:100%; }
/* Splitting what is left 60/40 put ""Total Hours"" on two lines once the window got
   near 400px - the value was fine, the CAPTION was what wrapped. The end time has
   room to spare here (86px against the 69px ""08:30 PM"" needs at that width), so
   the caption takes the difference. */
#main .houronly #col-finishdate{ width:55%; }
#main .houronly #col-noofdays{ width:45%; }
/* ----- Leave (leavedurationchange case 2): a DATE alone in each cell ----- */
/* Both time boxes are display:none here, but .start-date and .end-date keep the
   50pc they are given for sharing a cell with a time - and the end date sits in a
   60pc column as well, so it ended up on about a third of the row and printed
   ""09/03/"". With nothing to share with, each date takes its whole cell. */
#main #row-date.dateonly .start-date,
#main #row-finishdate.dateonly .end-date{
width:100%;
float:none;
}

/* ----- the gutter, both leave durations ----- */
/* The last two cells of the finish row are adjacent floats with nothing between
   them. That never showed while the time sat on 47pc and stopped well short of
   the boundary; now that each box fills its own cell the two pills met and read
   as a single joined control.
   The gap is taken out of Total Hours / No of Days rather than out of the box
   beside it, because that cell is the one with room to spare - it holds one or
   two characters in 55px or more, while the end time or end date next to it is
   the tight one at every width. */
#main .houronly #col-noofdays,
#main .dateonly #col-noofdays{ padding-left:10px; }
/* ...and once that cell is narrower, ""Total Hours"" is long enough to wrap onto a
   second line, which drags its box down out of the row. The caption may run into
   the row's own right padding instead - there is nothing to its right. */
#main .houronly #col-noofdays .caption,
#main .dateonly #col-noofdays .caption{ white-space:nowrap; }
/* 2px off the pill padding buys back the 4px that makes 360px - the narrowest
   the window is dragged to - fit as well. Scoped to this duration, so every other
   pill on the form keeps the standard 9px. .start-time needs the !important to
   beat the padding-left:9px !important the shared date/time rule sets. */
#main #row-date.houronly .start-date,
#main #row-date.houronly .start-time,
#main .houronly .end-time{
padding-left:7px !important;
padding-right:7px;
}

/* The ""Reminder in ..."" caption was placed absolutely at bottom:-12px, so it
   claimed no height of its own and printed 12px INTO the row underneath - on a
   reminder that is the Repeat row, whose rail icon it landed on top of. Put it
   back in the flow as the last child of the date row: while it is hidden it
   still costs nothing, and when setremindertimeinfo turns it on it grows the
   row and carries its own gap above and below instead of stealing the next
   row's. clear:both keeps it under the two floated date and time pills, and the
   1px margin-left holds the x it already had (.column pays the other 10px). */
#main #reminder-info{
position:static;
bottom:auto;
left:auto;
clear:both;
margin:5px 0px 4px 1px;
line-height:14px;
}


/* people as chips */
#main ul.search-user li{
background-color:#f4f5f8;
border:1px solid #e2e4ea;
border-radius:14px;
padding:2px 9px 2px 2px;
margin:2px 5px 2px 0px;
}
#main ul.search-user li.noborder{
background-color:transparent;
border:0px;
padding:0px;
border-radius:0px;
}
/* Chip photo. This used to be ""#main #assignee img.circle-photo, #main
   ul.search-user > li > img"", and the second half matched nothing - every chip
   wraps its photo in a div (addselectedusertolist) - so the Attendees / Notify
   Users photos kept the base sheet's margin-left:5px and sat 5px further in than
   the Organizer / Approver photo above them.
   The gap after the photo is margin, not padding: the page is BackCompat, where
   a width is the border box, so padding-right:4px on a 20px photo squeezed the
   picture into 16px and the round clip cut its right side off. */
#main ul.search-user li img.circle-photo{
width:20px;
height:20px;
margin-left:0px;
margin-right:4px;
padding-right:0px;
}
/* The name sat 2px below the chip's centre - measured on the real screen, the
   capital and x-height ink centred 1.5px and 2.5px low in the 24px chip, while
   the photo was dead centre. vertical-align:middle centres the box on baseline
   plus half the x-height, not on the ink, so the name is lifted instead.
   1.5px, not 2: the chips land on fractional pixels (the rows above them have
   fractional heights) and IE rounds the photo to the nearest pixel but floors
   the text, so the same chip read 1px apart from one row to the next. The half
   pixel puts the text on the same side of that rounding every time - measured,
   photo top to baseline is 14px in every row of Meeting, Task and Leave, where
   2px gave 13 or 14. */
#main .assignee-name{ padding-left:2px; position:relative; top:-1.5px; }
/* The remove cross, both chips. It top-aligns on the line box - which is the
   20px photo - and drops (20 - 8) / 2 = 6px, so the 8px glyph is centred on the
   photo whatever the font does; text-bottom left it 3px low. The Attendees /
   Notify Users cross used to be absolute on the chip's top right corner and
   shown on hover only - it is in the flow now and always shown, the same as the
   Organizer / Approver one.
   No !important on display: disabledeleteassigneefollowers() hides both with an
   inline display:none when the user may not remove anyone. */
#main .assignee-close, #main .close-followers{
position:static;
display:inline;
vertical-align:top;
margin-top:6px;
padding-left:5px;
cursor:pointer;
}

/* the suggestion drop downs open under their own field instead of under the rail.
   Both lists are absolutely placed against #main - they are siblings of the
   .control-box and .column is not positioned - so their left is measured from the
   form's left edge and not from the row that owns them. The 10px they carried
   predates the rail: back then it matched the .column gutter, which is where the
   caption started too. The rail moved every caption and value 30px right
   (padding-left:30px on .control-box above) and left the two lists behind, so a
   list dropped under the icon gutter instead of under the field being typed in.
   40px is that same 10px .column gutter plus the 30px rail - exactly where the
   Organizer / Assignee and Attendees / Followers captions start. One value for
   both, because both rows carry the rail. Width is left at 45pc: it is measured
   from the list's own left edge, so the list simply ends 30px further right, well
   inside the form. */
#main #assignee-search-list, #main #follower-search-list{ left:40px; }

/* ---- the suggestion drop down itself, option C -------------------------------
   The list was the last part of this screen still wearing the pre-B2 skin: a
   square 1px box, 26px rows, a 16px avatar and a full bleed #0078D7 bar. Three
   things were wrong with it beyond the look:

     - hover and the keyboard selection painted the SAME blue, so with the
       pointer in the list you could not see which row Enter would take;
     - .user-name was position:absolute, i.e. out of the box's flow, so a long
       name ran straight out of the right hand edge of the card;
     - a department or a chat room row looked exactly like a person, though the
       row has carried a searchtype attribute all along.

   The rows are now inset rounded blocks in the same language as the attendee
   chips above them and the Save pill below, the avatar is the chips' 24px so a
   name is the same size before and after it is picked, and the name is back in
   the flow with an ellipsis. The type tag, the bolded prefix and the tick are
   emitted by searchuserrowhtml() in GetMeetingDetailJS.

   padding is set as three longhands ON PURPOSE. GetSearchListSlimScrollBarCSS
   runs BEFORE this sheet and gives both lists a padding-right of
   RIGHT_GAP*2 + THUMB_WIDTH_NARROW so their rows stop short of the 4px rail
   instead of being drawn under it (the 2026-08-28 report). A padding shorthand
   here would silently take that gutter back. */
#main #assignee-search-list, #main #follower-search-list{
width:60%;
min-width:250px;
max-width:340px;
max-height:198px;
padding-top:5px;
padding-bottom:5px;
padding-left:5px;
border:1px solid #e3e6ec;
border-radius:10px;
background-color:#ffffff;
box-shadow:0px 10px 26px rgba(17,24,39,0.16);
}
#main #assignee-search-list .user-list, #main #follower-search-list .user-list{
position:relative;
height:34px;
line-height:34px;
padding:0px 8px;
margin-bottom:1px;
border-radius:7px;
white-space:nowrap;
overflow:hidden;
}
/* hover first, .active second: the two tie on specificity, and the row under
   the pointer must not lose the selection colour while the arrow keys own it */
#main #assignee-search-list .user-list:hover, #main #follower-search-list .user-list:hover{
background-color:#f2f4f8;
color:inherit;
}
#main #assignee-search-list .user-list.active, #main #follower-search-list .user-list.active{
background-color:#e8f2fd;
color:#10609e;
}
#main #assignee-search-list img.circle-photo, #main #follower-search-list img.circle-photo{
width:24px;
height:24px;
margin-left:0px;
vertical-align:middle;
}
#main #assignee-search-list .user-name, #main #follower-search-list .user-name{
position:static;
display:inline-block;
vertical-align:middle;
max-width:64%;
overflow:hidden;
text-overflow:ellipsis;
white-space:nowrap;
padding-top:0px;
padding-left:9px;
}
/* a tagged row has ~90px less to give: measured at 484 wide, a 64% name ends
   within 2px of where the Department tag starts, so the two would touch on a
   long department name. The tag is emitted before the name for this rule. */
#main #assignee-search-list .ul-tag + .user-name, #main #follower-search-list .ul-tag + .user-name{
max-width:40%;
}
/* the typed prefix, so the reason a row is in the list is visible */
#main #assignee-search-list .ul-match, #main #follower-search-list .ul-match{
font-weight:600;
color:#1a6fb5;
}
#main #assignee-search-list .user-list.active .ul-match, #main #follower-search-list .user-list.active .ul-match{
color:#0b4c80;
}
/* Department / Chat Room. Absolutely placed against the row, which is why the
   row is position:relative above - the name can then be as long as it likes
   without ever pushing the tag off the card. */
#main #assignee-search-list .ul-tag, #main #follower-search-list .ul-tag{
position:absolute;
right:8px;
top:8px;
max-width:100px;
height:18px;
line-height:17px;
padding:0px 7px;
border-radius:9px;
font-size:10px;
letter-spacing:0.3px;
overflow:hidden;
text-overflow:ellipsis;
white-space:nowrap;
background-color:#eef0f4;
color:#6b7280;
}
#main #assignee-search-list .user-list.active .ul-tag, #main #follower-search-list .user-list.active .ul-tag{
background-color:#d5e8fa;
color:#10609e;
}
/* the tick is emitted only on people rows, so it can never collide with a tag */
#main #assignee-search-list .ul-tick, #main #follower-search-list .ul-tick{
display:none;
position:absolute;
right:10px;
top:0px;
font-size:12px;
color:#10609e;
}
#main #assignee-search-list .user-list.active .ul-tick, #main #follower-search-list .user-list.active .ul-tick{
display:inline;
}

/* All day and Repeat become toggle chips - the checkbox stays in the DOM and
   keeps its tab stop, it is only made invisible */
#main .checkallday, #main .checkrepeat{
position:absolute;
left:0px;
top:0px;
width:1px;
height:1px;
opacity:0;
filter:alpha(opacity=0);
}
#main .allday, #main .col-repeat{ padding-left:0px; }
#main .col-repeat{ margin-left:8px; }
#main .repeatlabel{
display:inline-block;
font-size:12px;
padding:5px 13px;
margin:0px;
border:1px solid #e2e4ea;
border-radius:14px;
background-color:#f4f5f8;
color:#6b7079;
cursor:pointer;
vertical-align:middle;
}
#main .checkallday:checked + .repeatlabel,
#main .checkrepeat:checked + .repeatlabel{
background-color:#1A88CE;
border-color:#1A88CE;
color:#ffffff;
}
/* The repeat dropdown was painted the full width of the row to hold two words.
   width:auto here never took effect: .action-select above carries
   width:100% !important, and !important beats a plain id rule whatever its
   specificity - the same trap #cboactions had to use !important to get out of.
   170px holds the longest option (""Every Working Day"") and, being short enough
   to fit beside the All day / Repeat chips, it also takes the row back from two
   lines to one. max-width from the pill rule still caps it in a narrow column. */
#main #cborepeat{ margin-left:6px; width:170px !important; min-width:0px; vertical-align:middle; }

/* half day segments pick up the same pill shape */
#main .half-day{
border-radius:14px;
padding:5px 13px;
margin-right:5px;
}

/* attachments are one more field, built like Title or Message: the rail draws
   the clip, the caption names the row, and the value is the chips followed by
   the add link. Nothing is docked next to Save / Cancel any more, so the row is
   the only add affordance and showattachment() leaves it up for every Action
   type that allows attachments, empty or not. It inherits the rail gutter, the
   caption and the underline from the shared field rules above - no metrics of
   its own, or it stops matching its neighbours. */
#main .attach-add{
display:inline-block;
font-size:12px;
line-height:20px;
padding:2px 11px;
margin:2px 0px;
border:1px dashed #c6cad3;
border-radius:14px;
color:#1A88CE;
cursor:pointer;
/* The add link and the chips are two inline-blocks on one line, and inline
   blocks line up on the TEXT BASELINE, not on the boxes. This pill is 12px text
   inside a border, the chip is 13px text with no border and 3px more padding
   under it, so a shared baseline left the chip's pill hanging 1.6px below this
   one - measured, not estimated. Centring both boxes on the same line instead
   makes the difference in their internals stop showing; it is on both rules
   because middle only works if BOTH sides opt in. */
vertical-align:middle;
}
#main .attach-add:hover{
border-style:solid;
border-color:#1A88CE;
background-color:#f4f5f8;
}
/* the chips stay inline so the add link follows the last one on the same line,
   and the first chip lines up with the rail the way the people chips do */
#main .attachemnt-list{ display:inline; }
/* the attachment chip was hard-coded blueviolet, which is the one loud colour
   left on the restyled form - bring it onto the app accent instead */
#main .attachemnt-list li{
border-radius:14px;
background-color:#1A88CE;
margin:2px 5px 2px 0px;
/* see .attach-add above - both halves of the row are centred on the line so the
   chip and the add pill share a top and a bottom edge */
vertical-align:middle;
}
#main .attachemnt-list li.nofile{ background-color:#605c5c; }
#main .attachemnt-list li.border-progress{ border-bottom-color:#1A88CE; }
/* The remove cross is absolutely positioned, so it does not follow the chip's
   padding - it is parked at a fixed top. close_w.png is 7px tall and the chip is
   27px, so centre is 10px, not the 12px it inherits; at 12px it printed 2px low
   and read as a chip whose contents were sliding out of the bottom. */
#main .attachemnt-list li img{ top:10px; }

/* Save and Cancel stay put instead of scrolling away with the form */
#main #row-buttons{
position:fixed;
left:0px;
right:0px;
bottom:0px;
height:56px;
padding:11px 14px;
margin:0px;
background-color:#fafbfc;
border-top:1px solid #e6e8ee;
z-index:1200;
}
/* Option B, picked 1 Sep 2026. The skin itself lives in OM.Common.HtmlHelper.GetNewButtonCSS,
   saved event and the two settings screens can be pointed at the same rules -
   see the comment on that function for why everything is written under a scope
   and why each :focus / .active / .disabled variant has to be spelled out. */
")

        ' The button skin is inserted directly after the rule that makes #row-buttons a fixed 56px
        ' bar with 11px/14px padding. Any rule from the helper with the same selector therefore
        ' follows that rule and wins a tie. The scope string "#main #row-buttons" has to name the
        ' same element as that rule. If the bar's id or its #main parent changes, this argument
        ' must change with it, or the skin stops matching the buttons.
        css.Add(BELREDOR.Common.HtmlHelper.GetNewButtonCSS("#main #row-buttons", True))

        ' The second block starts with a newline, so it begins on a fresh line whatever the button
        ' helper's output ends with. The read-only view repeats the edit form's rail geometry so
        ' the two line up. A .ev-row is indented 16px by margin and 30px by padding, which puts
        ' its caption 46px in. .ev-comments-toggle uses margin-left:46px (16 + 30) for the same
        ' reason, and .ev-hero pads 16px to match the row margin. The #calendar-display-view
        ' img.circle-photo rule comes after the .ev-who photo rule but loses to it on specificity.
        ' Dropping the id from the .ev-who selector would hand the photo back to the 20px rule.
        css.Add("
#main .created-by{
position:relative;
left:auto;
bottom:auto;
padding-left:30px;
}
#main #row-status{ padding-bottom:6px; }

/* ===== the saved event, read only (#event_display) =====
   Built by ShowEventDisplay as a two column table - caption left, value right.
   That stays, because a summary is easier to scan as a label column than as
   stacked pairs, but the two tone striping goes and the type, colours and
   chips are the ones the form now uses, so the two no longer look like
   different products. The caption column is indented to the rail width so
   nothing jumps when you switch between viewing and editing. */
/* Top space. GetDetailCSS parks BOTH panes at top:67px while the fixed
   .content-header measures 55px (19px padding, a 17px line at the reset line
   height:1, 19px padding - its icons and image are absolutely positioned and add
   nothing), so the read-only pane opened 12px below the header and then paid a
   further 10px container margin before the hero even started. Only the pane that
   carries the hero is moved - #main keeps 67px, the edit form was not the
   complaint - and 60px leaves 5px of clearance, enough to absorb a header a few
   pixels taller than measured without anything sliding under it. */
#event_display{ top:60px; }
#calendar-display-view{ margin-top:0px; }

/* the hero: what / when / who / is it approved, answered before any row */
/* The hero opens the screen, so its top and left space IS the screen's top and
   left space. 16px top / 30px left sat under a 10px container margin and a 12px
   gap below the fixed header - 38px of nothing above the kind badge - and put
   the badge 14px right of the rail icons below it, lining up with neither them
   nor their captions. 12px top with the container margin gone, and a left that
   matches the .ev-row icon rail (16px .ev-meta child margin, 0 padding). */
.ev-hero{
padding:12px 16px 14px 16px;
border-bottom:1px solid #e9ebf0;
/* the anchor for .ev-proj, which is parked in the top right corner */
position:relative;
}
/* The project / chat room pill. Same corner it has always been in, but inside
   the hero card now instead of a strip above it, and lined up with the top of
   the kind badge: 12px matches the hero's own padding-top, and 2px+16px+2px of
   pill is 20px against the badge's 18.5px, so the two read as one row.
   Colours are the pair the calendar month / list view already paints for a
   project name, so this is the same chip the user has seen there.
   It is absolutely positioned, so a long room name can NOT push the badge
   around - max-width plus an ellipsis is what gives way, and the title
   attribute on the div still carries the full name. */
.ev-proj{
position:absolute;
right:16px;
top:12px;
max-width:44%;
overflow:hidden;
white-space:nowrap;
text-overflow:ellipsis;
border-radius:11px;
padding:2px 10px 2px 3px;
font-size:11px;
font-weight:600;
letter-spacing:0.2px;
line-height:16px;
background-color:#F0E6F8;
color:#8B45B8;
}
/* float:none because .project-header img, which this replaced, floats left */
.ev-proj img.ev-proj-img{
width:14px;
height:14px;
border-radius:50%;
vertical-align:middle;
margin-right:5px;
float:none;
position:static;
}
.ev-proj-name{
vertical-align:middle;
}
.ev-badge{
display:inline-block;
border-radius:11px;
/* 2px read as a squashed chip: the reset gives the page line-height:1, so a
   10.5px badge had a 10.5px line box and 14.5px of total height. 4px puts a
   little air above and below the caps without changing the pill radius. */
padding:4px 10px;
font-size:10.5px;
font-weight:600;
letter-spacing:0.5px;
text-transform:uppercase;
margin:0px 5px 4px 0px;
color:#ffffff;
background-color:#1A88CE;
}
.ev-badge.ev-ok{ background-color:#2f9e4f; }
.ev-badge.ev-wait{ background-color:#c98a3f; }
.ev-badge.ev-no{ background-color:#c0504d; }
.ev-badge.ev-status{ background-color:#6b7280; }
/* Colour it explicitly. Nothing above .ev-title sets one - body.dark-theme only
   paints a background - so the title fell back to the initial black and became
   near invisible on the dark board, the one line in the hero without a colour of
   its own (.ev-when, .ev-sub, .ev-cap and .ev-val all have theirs). */
.ev-title{
color:#222222;
font-size:19px;
font-weight:600;
line-height:26px;
margin-top:7px;
position:relative;
}
.ev-title img.circle-photo, .ev-title img.u-photo{
width:26px;
height:26px;
border-radius:50%;
vertical-align:middle;
margin-right:6px;
position:static;
}
.ev-when{
font-size:13px;
color:#1a88ce;
margin-top:6px;
}
/* ----- leave only: option A of NewChatGui\leave-display-preview.html -----
   A meeting keeps .ev-title and its faces pile; a leave request does not have a
   subject to put there, so ShowEventDisplay emits .ev-who / .ev-when-lead /
   .ev-dow / .ev-chips instead and the dates lead the block. The one colour that
   is NOT restated here is the blue: .ev-when-lead is an extra class on the same
   element, so it inherits #1a88ce here and the dark theme's #4fa3e3 there, and
   the date stays exactly the colour it has always been. */
/* line-height MATCHES the photo height below, which is what puts the two on one
   centre line - see the float comment there. zoom:1 gives the div hasLayout so it
   contains that float instead of letting it hang into the date underneath. */
.ev-who{
font-size:13px;
line-height:22px;
color:#222222;
margin-top:9px;
zoom:1;
}
/* The id carries no style of its own here - it is only there to outrank
   ""#calendar-display-view img.circle-photo"" further down this sheet, which wins
   over any two-class selector and would otherwise silently pull the photo back
   to 20px with a 3px gap. The hero sits inside that div, so a plain
   "".ev-who img.circle-photo"" never applied at all. */
#calendar-display-view .ev-who img.circle-photo,
#calendar-display-view .ev-who img.u-photo{
width:22px;
height:22px;
border-radius:50%;
/* FLOATED, not vertical-align:middle. Measured in the real engine (docMode 11,
   BackCompat) the photo sits 2.2px BELOW the centre of the name under middle -
   and it stays 2.2px off whether the name is left on the baseline, set to middle
   as well, or the image is made inline-block. ""middle"" is defined against the
   parent's baseline plus half its x-height, which is not the same point as the
   optical centre of the text. Floated into a line box whose line-height equals
   the photo height, the two land dead level - measured delta 0.0 - and the row
   also comes down from 24px to 22px. */
float:left;
/* img.circle-photo carries margin-left:5px from the base sheet. That indented
   the photo 5px past the badge above it and the date below it, so the hero
   started on two different left edges. */
margin-left:0px;
margin-right:7px;
position:static;
}
.ev-who .ev-who-name{ font-weight:600; }
.ev-who .ev-who-act{ color:#8b909b; font-size:12px; }
/* 15px, picked over 17 and 19 on 1 Sep 2026 - the date leads by colour and
   weight, not by being large. line-height is spelled out because the reset gives
   the page line-height:1, which would clip the descender on a 15px ""p"". */
.ev-when-lead{
font-size:15px;
font-weight:600;
line-height:21px;
margin-top:9px;
}
.ev-dow{
font-size:12px;
color:#8b909b;
margin-top:3px;
}
.ev-chips{ margin-top:10px; }
.ev-chip{
display:inline-block;
font-size:11.5px;
line-height:18px;
padding:2px 10px;
margin:0px 6px 5px 0px;
border:1px solid #e2e4ea;
border-radius:12px;
background-color:#f4f5f8;
color:#5f6470;
vertical-align:middle;
}
/* .leave-color is float:left and 15px square by default, which would push the
   dot out of its own chip. Same override .ev-sub already needed.

   vertical-align:middle looked centred but is not: it puts the box centre on the
   baseline plus half the x-height, which measured 1.5px BELOW the optical centre
   of the chip text in the IE engine. The chip's line box is exactly 18px
   (line-height 18, nothing taller on the line), so top-aligning the dot and
   pushing it down by (18 - 8) / 2 = 5px lands it on the middle of the text. Dot
   reduced from 10px to 8px at the same time, with 1px more gap - 3 Sep 2026. */
.ev-chip .leave-color{
float:none;
width:8px;
height:8px;
margin:5px 6px 0px 0px;
vertical-align:top;
}
/* ----- end leave only ----- */
.ev-sub{
font-size:12px;
color:#8b909b;
margin-top:4px;
}
.ev-sub .leave-color{
float:none;
width:11px;
height:11px;
margin-right:5px;
vertical-align:middle;
}
.ev-faces{
margin-top:11px;
}
.ev-faces .ev-face{
width:26px;
height:26px;
border-radius:50%;
vertical-align:middle;
margin-right:-6px;
border:2px solid #ffffff;
}
.ev-face-more{
display:inline-block;
margin-left:14px;
font-size:12px;
color:#8b909b;
vertical-align:middle;
}
/* The timestamp trailing the name in the leave verdict row. It is the only part
   of that row that is NOT the answer to ""who"", so it drops to the caption grey
   and the caption size while staying on the same line. .small was not reused:
   it is 11px with no colour, and it is still carried by the ""Created By"" value
   on the Approver-added-leave path, which is not meant to change. */
.ev-at{
font-size:11px;
color:#8b909b;
}
/* Detail rows below the hero: rail icon, caption above, value below - the same
   shape as a row of the edit form, so viewing and editing read alike. This
   replaced the caption/value table, so there is no table left to style. */
.ev-meta{ padding:8px 16px 18px 0px; }
.ev-row{
padding:9px 0px 5px 30px;
margin-left:16px;
position:relative;
background-repeat:no-repeat;
background-position:0px 11px;
}
.ev-cap{
display:block;
font-size:12px;
font-weight:normal;
color:#8b909b;
line-height:16px;
margin-bottom:2px;
}
.ev-val{
font-size:13px;
color:#222222;
line-height:19px;
}
.ev-val .circle-percentage{ margin-top:2px; }
.ev-comments-toggle{
margin:12px 0px 0px 46px;
color:#1A88CE;
cursor:pointer;
font-size:12px;
}
.ev-comments-toggle img{ vertical-align:middle; margin-right:4px; }
#calendar-display-view img.circle-photo{
width:20px;
height:20px;
border-radius:50%;
vertical-align:middle;
margin-right:3px;
}
#event_display .attachemnt-list li{
border-radius:14px;
background-color:#1A88CE;
}
#event_display .attachemnt-list li.nofile{ background-color:#605c5c; }
/* The Option B button strip, carried over to the read-only view. The edit
   form's Save / Cancel were restyled scoped #main #row-buttons, but this view's
   buttons live in .button-row inside #event_display, so Close never matched and
   kept bootstrap's filled #6c757d grey - the last saturated colour on either
   screen. Same pill, same outline, same focus outline as Cancel over on the form.
   Approve / Decline / Reject keep their green and red: those ARE the message,
   unlike Save, which only needed to be the accent. The id beats every .btn rule
   in GetButtonStyles with no !important. The right gutter goes 5px to 16px so the
   button's edge lines up with .ev-meta and the hero instead of overhanging them. */
#event_display .button-row{ padding:14px 16px 0px 16px; }
#event_display .button-row .btn{
padding:7px 22px;
border-radius:16px;
font-size:12px;
line-height:1.5;
/* .button-row button gets margin-right:5px in GetDetailCSS, which held the last
   button 5px inside the 16px gutter - the gap between buttons was paying for
   itself out of the alignment. Moved to the left side: these are pull-right
   floats, so a left margin still separates them and the rightmost one now ends
   exactly where the rows end. */
margin-right:0px;
margin-left:8px;
}
#event_display .button-row .btn-secondary,
#event_display .button-row .btn-secondary:focus,
#event_display .button-row .btn-secondary.focus{
background-color:#f4f5f8;
border-color:#e2e4ea;
color:#6b7079;
}
#event_display .button-row .btn-secondary:hover{
background-color:#f4f5f8;
border-color:#1A88CE;
color:#3b4049;
}
#event_display .button-row .btn-secondary:active,
#event_display .button-row .btn-secondary.active{
background-color:#e9ebf0;
border-color:#1A88CE;
color:#3b4049;
}
#event_display .button-row .btn:focus,
#event_display .button-row .btn.focus{
box-shadow:0px 0px 0px 2px rgba(26,136,206,0.35);
}
")

        ' The rail rules are added last, after both inline blocks and the button skin. Any rule
        ' they emit therefore wins a specificity tie against everything above. The only input is
        ' the colour string "#9098a4", passed as written. The preceding block ends with a newline,
        ' so the helper's output starts on its own line.
        css.Add(GetNewEventRailCSS("#9098a4"))

        ' Value joins the text of every Add call in order, with nothing inserted between them.
        ' Each inline block begins and ends with a newline, which keeps the helper outputs from
        ' running into the neighbouring rules.
        Return css.Value
    End Function

End Class
