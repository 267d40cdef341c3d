Imports BELREDOR.Common
Imports BELREDOR.Common.Template

Partial Public Class HtmlHelper

#Region "Page TEMPLATE"


    ''' <summary>
    ''' Builds the dark-theme overrides for the new-event form (#main) and the read-only event view
    ''' (#event_display). Every selector starts with body.dark-theme, so none of these rules apply
    ''' while the light theme is active.
    ''' </summary>
    Public Shared Function GetNewEventThemeCSS() As String

        'new Event(B2) 2019-04-06


        Dim pHeadColor As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        ' The colours are read on every call and the text is not cached here, so a change to the
        ' theme colours shows up on the next call.
        Dim pHeadFore As String = FromColor(HEADER_FORE_COLOR)
        ' pMsgFore is the softer text colour of this sheet. It is used for the form caption,
        ' .created-by, the read-only .ev-sub, .ev-at, .ev-face-more, .ev-who-act, .ev-dow and
        ' .ev-cap. pHeadFore is used for input text and titles. Changing this one colour therefore
        ' moves every muted label on both views at once.
        Dim pMsgFore As String = FromColor(PERSONAL_MESSAGE_FORE_COLOR)
        ' pCtrlSep and pSplit are the fill and border pair for inputs, chips, the suggestion lists
        ' and the read-only Close button; changing one changes all of them.
        Dim pCtrlSep As String = FromColor(CONTROL_SEP_COLOR)
        ' Besides the input pair, pSplit alone draws the .ev-hero bottom line, the top border of
        ' #row-buttons and the .attach-add border. It is also the pressed background of the
        ' read-only Close button, so :active shows pSplit over the pCtrlSep used at rest.
        ' pHeadColor fills #row-buttons and rings each .ev-face. Each FromColor result is spliced
        ' in as it stands, with nothing checked or escaped.
        Dim pSplit As String = FromColor(PANEL_SPLIT_COLOR)

        ' The element name never reaches the output, because only the element's text is returned.
        Dim html As New XElement("css")


        ' The CDATA pieces and the colour strings become consecutive text nodes, so each colour
        ' lands exactly where its CDATA piece stops. Each piece ends right after "color:",
        ' "border:1px solid " and so on, so a colour value that contains ";" or "}" would end the
        ' declaration early.
        html.Add(<![CDATA[
/* ===== New Event (B2) - dark ===== */
/* dark row underline and the blue .active underline both come from
   GetDetailThemeCss - left alone on purpose */
body.dark-theme #main .caption{ color:]]>, pMsgFore, <![CDATA[; }
body.dark-theme #main .lstatus, body.dark-theme #main .lpercentage,
body.dark-theme #main .lpriority, body.dark-theme #main .dropdown,
body.dark-theme #main .start-date, body.dark-theme #main .end-date,
body.dark-theme #main .start-time, body.dark-theme #main .end-time,
body.dark-theme #main .reminder-time, body.dark-theme #main #txtnoofdays,
body.dark-theme #main #txtreminderdate{
background-color:]]>, pCtrlSep, <![CDATA[;
border:1px solid ]]>, pSplit, <![CDATA[;
color:]]>, pHeadFore, <![CDATA[;
}
body.dark-theme #main ul.search-user li{
background-color:]]>, pCtrlSep, <![CDATA[;
border:1px solid ]]>, pSplit, <![CDATA[;
}
body.dark-theme #main ul.search-user li.noborder{
background-color:transparent;
border:0px;
}
body.dark-theme #main .repeatlabel{
background-color:]]>, pCtrlSep, <![CDATA[;
border:1px solid ]]>, pSplit, <![CDATA[;
color:]]>, pHeadFore, <![CDATA[;
}
/* the two suggestion drop downs, option C - dark.
   GetThemeCss already paints them #222 / #3c3c3c one id deep; every rule here
   carries #main as well, so it outranks that without an !important. Surfaces
   follow the chips (sepColor on splitColor) and the accents are the same blues
   the rest of this sheet uses. */
body.dark-theme #main #assignee-search-list, body.dark-theme #main #follower-search-list{
background-color:]]>, pCtrlSep, <![CDATA[;
border:1px solid ]]>, pSplit, <![CDATA[;
box-shadow:0px 10px 26px rgba(0,0,0,0.50);
}
body.dark-theme #main #assignee-search-list .user-list:hover, body.dark-theme #main #follower-search-list .user-list:hover{
background-color:rgba(255,255,255,0.07);
color:inherit;
}
body.dark-theme #main #assignee-search-list .user-list.active, body.dark-theme #main #follower-search-list .user-list.active{
background-color:#173d57;
color:#cfe6ff;
}
body.dark-theme #main #assignee-search-list .ul-match, body.dark-theme #main #follower-search-list .ul-match{
color:#7cc0f5;
}
body.dark-theme #main #assignee-search-list .user-list.active .ul-match, body.dark-theme #main #follower-search-list .user-list.active .ul-match{
color:#e9f4ff;
}
body.dark-theme #main #assignee-search-list .ul-tag, body.dark-theme #main #follower-search-list .ul-tag{
background-color:#33373f;
color:#9aa2ae;
}
body.dark-theme #main #assignee-search-list .user-list.active .ul-tag, body.dark-theme #main #follower-search-list .user-list.active .ul-tag{
background-color:#1f5478;
color:#d7ecff;
}
body.dark-theme #main #assignee-search-list .ul-tick, body.dark-theme #main #follower-search-list .ul-tick{
color:#7cc0f5;
}
body.dark-theme #main .checkallday:checked + .repeatlabel,
body.dark-theme #main .checkrepeat:checked + .repeatlabel{
background-color:#1A88CE;
border-color:#5AACFF;
color:#ffffff;
}
body.dark-theme #main #row-buttons{
background-color:]]>, pHeadColor, <![CDATA[;
border-top:1px solid ]]>, pSplit, <![CDATA[;
}
]]>, BELREDOR.Common.HtmlHelper.GetNewButtonThemeCSS("#main #row-buttons"), <![CDATA[
body.dark-theme #main .created-by{ color:]]>, pMsgFore, <![CDATA[; }
body.dark-theme #main .attach-add{
border-color:]]>, pSplit, <![CDATA[;
color:#4BA5FF;
}
body.dark-theme #main .attach-add:hover{
border-color:#4BA5FF;
background-color:]]>, pCtrlSep, <![CDATA[;
}

/* saved event, read only - dark */
body.dark-theme .ev-hero{ border-bottom:1px solid ]]>, pSplit, <![CDATA[; }
body.dark-theme .ev-when{ color:#4fa3e3; }
body.dark-theme .ev-sub, body.dark-theme .ev-at,
body.dark-theme .ev-face-more{ color:]]>, pMsgFore, <![CDATA[; }
body.dark-theme .ev-faces .ev-face{ border-color:]]>, pHeadColor, <![CDATA[; }
body.dark-theme .ev-title{ color:]]>, pHeadFore, <![CDATA[; }
/* leave hero, dark. .ev-when-lead is not listed: it is a second class on the
   .ev-when element, so it already takes that rule's #4fa3e3 above. */
body.dark-theme .ev-who{ color:]]>, pHeadFore, <![CDATA[; }
body.dark-theme .ev-who .ev-who-act,
body.dark-theme .ev-dow{ color:]]>, pMsgFore, <![CDATA[; }
body.dark-theme .ev-chip{
background-color:]]>, pCtrlSep, <![CDATA[;
border-color:]]>, pSplit, <![CDATA[;
color:]]>, pHeadFore, <![CDATA[;
}
/* the project pill, dark - the same pair as the calendar list's .project-name */
body.dark-theme .ev-proj{ background-color:#3A2B44; color:#C98FE0; }
body.dark-theme .ev-cap{ color:]]>, pMsgFore, <![CDATA[; }
body.dark-theme .ev-val{ color:]]>, pHeadFore, <![CDATA[; }
body.dark-theme .ev-comments-toggle{ color:#4BA5FF; }
/* Close on the read-only view, dark - the same two surface colours Cancel uses
   on the form. body.dark-theme adds a class, so this outranks the light rules. */
body.dark-theme #event_display .button-row .btn-secondary,
body.dark-theme #event_display .button-row .btn-secondary:focus,
body.dark-theme #event_display .button-row .btn-secondary.focus{
background-color:]]>, pCtrlSep, <![CDATA[;
border-color:]]>, pSplit, <![CDATA[;
color:#c9ced8;
}
body.dark-theme #event_display .button-row .btn-secondary:hover{
background-color:]]>, pCtrlSep, <![CDATA[;
border-color:#4BA5FF;
color:]]>, pHeadFore, <![CDATA[;
}
body.dark-theme #event_display .button-row .btn-secondary:active,
body.dark-theme #event_display .button-row .btn-secondary.active{
background-color:]]>, pSplit, <![CDATA[;
border-color:#4BA5FF;
color:]]>, pHeadFore, <![CDATA[;
}
body.dark-theme #event_display .button-row .btn:focus,
body.dark-theme #event_display .button-row .btn.focus{
box-shadow:0px 0px 0px 2px rgba(75,165,255,0.40);
}
/* The chip colour, dark. This rule is why the "not on this machine yet" chip
   stopped going grey on the read-only view: body.dark-theme adds both a class
   and an element to the selector, so it outranks the light
   #event_display .attachemnt-list li.nofile that carries the grey, and a file
   that is still on the server looked exactly like one already downloaded. The
   missing-file state therefore has to be restated at this weight. #main is
   listed with it - the edit form has no dark rule on the chip so it was never
   broken, but naming both keeps the two views from drifting apart again. */
body.dark-theme #event_display .attachemnt-list li{ background-color:#1A88CE; }
body.dark-theme #event_display .attachemnt-list li.nofile,
body.dark-theme #main .attachemnt-list li.nofile{ background-color:#605c5c; }
]]>)
        ' The rail sheet is appended after the block above, so where its rules match the same
        ' specificity, they win. The grey is passed as a literal and does not follow
        ' TEMPLATE_COLOR_INDEX.
        html.Add(GetNewEventRailCSS("#7d838f"))

        ' Value joins all the text nodes without tags or XML escaping, so the caller gets plain
        ' CSS.
        Return html.Value

    End Function
    ''' <summary>
    ''' Button markup used across the application with a minor modification
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Function has complete button, below template is just snippet.</remarks>
    Public Shared Function GetButtonStyles() As String

        ' The element name is irrelevant; only the text is returned.
        Dim html As New XElement("style")
        ' Rules later in this sheet win at equal specificity. For example, .btn-success:focus
        ' (0,2,0) comes after .btn:focus (0,2,0), so success buttons lose the 3px focus ring and
        ' get a zero-spread shadow. .btn-xs comes last, so a button with both classes gets 5px
        ' 25px padding instead of .btn's 3px.
        html.Add(<![CDATA[
.btn {
padding: 3px;
border-radius: 0.25rem;
border: 1px solid transparent;
transition: 0.15s ease-in-out;
border-image: none;
text-align: center;
line-height: 1.25;
font-size: 12px;
font-weight: normal;
vertical-align: middle;
display: inline-block;
white-space: nowrap;
cursor: pointer;
-ms-user-select: none;
-webkit-user-select: none;
-moz-user-select: none;
user-select: none;
}
.btn:focus {
text-decoration: none;
}
.btn:hover {
text-decoration: none;
}
.btn:focus {
outline: 0px;
box-shadow: 0px 0px 0px 3px rgba(0,123,255,0.25);
}
.btn.focus {
outline: 0px;
box-shadow: 0px 0px 0px 3px rgba(0,123,255,0.25);
}
.btn:active {
background-image: none;
}
.btn.active {
background-image: none;
}
.btn-success {
border-color: #28a745;
color: rgb(255, 255, 255);
background-color: #28a745;
user-select: none;
}
.btn-success:hover {
border-color: #218838;
color: rgb(255, 255, 255);
background-color: #218838;
}
.btn-success:focus {
box-shadow: 0px 0px 0px 0px rgba(40,167,69,0.5);
background-color: rgb(33, 136, 56);
}
.btn-success.focus {
box-shadow: 0px 0px 0px 0px rgba(40,167,69,0.5);
}
.btn-success.disabled {
border-color: rgb(40, 167, 69);
cursor: not-allowed;
background-color: rgb(40, 167, 69);
}
:disabled.btn-success {
border-color: rgb(40, 167, 69);
cursor: not-allowed;
background-color: rgb(40, 167, 69);
}
.btn-success:active {
border-color: none;
background-image: none;
background-color: rgb(33, 136, 56);
}
.btn-success.active {
border-color: rgb(30, 126, 52);
background-image: none;
background-color: rgb(33, 136, 56);
}
.btn-danger {
color: #fff;
background-color: #dc3545;
border-color: #dc3545;
}
.btn-danger:hover {
color: #fff;
background-color: #c82333;
border-color: #bd2130;
}
.btn-danger:focus, .btn-danger.focus {
box-shadow: 0 0 0 0 rgba(220, 53, 69, 0.5);
background-color: #c82333;
}
.btn-danger.disabled, .btn-danger:disabled {
background-color: #dc3545;
border-color: #dc3545;
}
.btn-danger:active, .btn-danger.active{
color: #fff;
background-color: #bd2130;
border-color: #b21f2d;
box-shadow: 0 0 0 0 rgba(220, 53, 69, 0.5);
}
/*** btn-secondary ***/
.btn-secondary {
color: #fff;
background-color: #6c757d;
border-color: #6c757d;
}
.btn-secondary:hover {
color: #fff;
background-color: #5a6268;
border-color: #545b62;
}
.btn-secondary:focus, .btn-secondary.focus {
box-shadow: 0 0 0 0 rgba(108, 117, 125, 0.5);
background-color: #5a6268;
}
.btn-secondary.disabled, .btn-secondary:disabled {
color: #fff;
background-color: #6c757d;
border-color: #6c757d;
}
.btn-secondary:active, .btn-secondary.active {
color: #fff;
background-color: #545b62;
border-color: #4e555b;
box-shadow: 0 0 0 0 rgba(108, 117, 125, 0.5);
}
/*** end btn-secondary ***/
.btn-xs {
padding: 5px 25px;
border-radius: 3px;
line-height: 1.5;
font-size: 12px;
}
  ]]>)
        ' The sheet takes no theme colours, so every call returns the same text, including the
        ' CDATA's leading newline and trailing spaces. Pseudo-class and class states have equal
        ' weight, so source order decides between them. A hovered and pressed .btn-secondary gets
        ' #545b62 from :active, because that rule comes after :hover. The two .btn:focus blocks
        ' merge: the first adds text-decoration and the second adds outline and the 3px ring.
        Return html.Value

    End Function

    ''' <summary>
    ''' Popover styles for the context menus. The sheet is returned as plain text, like the other
    ''' sheets here.
    ''' </summary>
    Public Shared Function GetContextMenuCSS() As String
        ' .popover-container is position:relative, so the absolute .popover anchors to its
        ' top-left corner. .popover-container.right .popover (0,3,0) moves it to right:0 instead.
        ' The later .popover block's right:auto (0,1,0) only affects popovers that no more
        ' specific rule positions. For example, .popover.right (0,2,0) keeps right:0 and
        ' left:auto. z-index 1060 lifts the menu above page content that has a lower stacking
        ' order.
        Dim html As New XElement("css")
        ' CDATA keeps the ">" in the child selectors literal; outside CDATA, the XML literal would
        ' need it escaped. The second .popover block further down lowers font-size from 14px to
        ' 12px because it comes later. The popover starts with display:none and stays hidden until
        ' something changes its display. The arrow is two triangles. The outer one has an 11px
        ' border in 25% black, and the ::after one has a 10px border in white, placed 1px inside
        ' the outer. That leaves a 1px dark edge that matches the popover's 1px border. For .top,
        ' left:50% with margin-left:-11px centres the 22px-wide outer triangle, and -10px centres
        ' the 20px inner one. .popover-content clips long items horizontally because of nowrap and
        ' overflow-x:hidden, and it scrolls vertically once the list passes 200px.
        html.Add(<![CDATA[
.popover-container {
float: left;
position: relative;
}
.popover-container.right {
float: right;
}
.popover {
padding: 1px;
/*border-radius: 6px;*/
border: 1px solid rgba(0, 0, 0, 0.2);
border-image: none;
left: 0px;
top: 0px;
text-transform: none;
line-height: 1.4285;
letter-spacing: normal;
font-size: 14px;
font-style: normal;
font-weight: 400;
text-decoration: none;
word-spacing: normal;
display: none;
white-space: normal;
position: absolute;
z-index: 1060;
word-break: normal;
word-wrap: normal;
max-width: 276px;
/*box-shadow: 0px 5px 10px rgba(0,0,0,0.2);*/
text-shadow: none;
background-clip: padding-box;
background-color: rgb(255, 255, 255);
}
.popover-container.right .popover {
left: auto;
right: 0px;
}
.popover.top {
margin-top: -10px;
}
.popover.right {
margin-left: 10px;
left: auto;
right: 0px;
}
.popover.bottom {
margin-top: 10px;
}
.popover.left {
/*margin-left: -2px;*/
margin-left: 0px;
}
.popover > .arrow {
border-style: solid;
border-color: transparent;
width: 0px;
height: 0px;
display: block;
position: absolute;
}
.popover > .arrow::after {
border-style: solid;
border-color: transparent;
width: 0px;
height: 0px;
display: block;
position: absolute;
}
.popover > .arrow {
border-width: 11px;
}
.popover > .arrow::after {
border-width: 10px;
content: "";
}
.popover.top > .arrow {
left: 50%;
bottom: -11px;
margin-left: -11px;
border-top-color: rgba(0, 0, 0, 0.25);
border-bottom-width: 0px;
}
.popover.top > .arrow::after {
bottom: 1px;
margin-left: -10px;
border-top-color: rgb(255, 255, 255);
border-bottom-width: 0px;
content: " ";
}
.popover.right > .arrow {
left: -11px;
top: 50%;
margin-top: -11px;
border-right-color: rgba(0, 0, 0, 0.25);
border-left-width: 0px;
}
.popover.right > .arrow::after {
left: 1px;
bottom: -10px;
border-right-color: rgb(255, 255, 255);
border-left-width: 0px;
content: " ";
}
.popover.bottom > .arrow {
left: 50%;
top: -11px;
margin-left: -11px;
border-bottom-color: rgba(0, 0, 0, 0.25);
border-top-width: 0px;
}
.popover.bottom > .arrow::after {
top: 1px;
margin-left: -10px;
border-bottom-color: rgb(255, 255, 255);
border-top-width: 0px;
content: " ";
}
.popover.left > .arrow {
top: 50%;
right: -11px;
margin-top: -11px;
border-left-color: rgba(0, 0, 0, 0.25);
border-right-width: 0px;
}
.popover.left > .arrow::after {
right: 1px;
bottom: -10px;
border-left-color: rgb(255, 255, 255);
border-right-width: 0px;
content: " ";
}
.popover {
right: auto;
font-size: 12px;
cursor: auto;
}
.popover-content {
width: 120px;
white-space: nowrap;
overflow-x: hidden;
overflow-y: auto;
max-height: 200px;
}
.popover-item {
color: rgb(67, 70, 81);
float: none !important;
position: relative;
margin:0px !important;
display:block !important;
}
.popover-item a {
color: rgb(123, 123, 123);
text-decoration: none;
cursor: pointer;
display: block;
padding: 5px 10px !important;
}
.popover-item.active, .popover-item.active:hover {
/*background-color: rgb(238, 243, 255);*/
background-color: #428BCA;
color:white;
}
/*.popover-item.active a {
color: rgb(255, 255, 255);
background-color: rgb(66, 139, 202);
}*/
.popover-item:hover {
background-color: rgb(238, 243, 255);
}
.popover-item.no-hover:hover {
background-color: rgb(255, 255, 255);
}
/*.popover-item.active:hover {
background-color: rgb(238, 243, 255);
}*/
           ]]>)
        ' Hover and active states are ordered by weight. .popover-item:hover (0,2,0) comes after
        ' .popover-item.active (0,2,0) and would otherwise win. .popover-item.active:hover (0,3,0)
        ' keeps a hovered active item at #428BCA with white text. .popover-item.no-hover:hover
        ' (0,3,0) likewise keeps such an item white on hover. Link text stays rgb(123,123,123),
        ' because the .active colour:white is set on the item, not on its a.
        Return html.Value
    End Function

    ''' <summary>
    ''' Layout for the week and day calendar pane.
    ''' </summary>
    Public Shared Function GetCalendarCSS() As String
        ' The header .calendar is fixed at 74px tall, or 42px under .day-view. #event-holder is a
        ' separate fixed pane from top:112px down to bottom:0, so only the event list scrolls, and
        ' body hides both overflows. Each .event is a CSS table. The time cell is 47px, or 56px
        ' with .time12, the icon cell is 32px, and .event-title takes the remaining width.
        Dim html As New XElement("css")
        ' Seven .week-day li at 13.28% sum to 92.96%, leaving room for the inline-block gaps and
        ' the prev and next arrows. The media queries split at 500px: min-width:500px hides
        ' .week-day-small, and its complement hides .week-day-max, so exactly one day row shows at
        ' any width. The header font steps 14px, 13px and 12px overlap. At 240px all three match,
        ' and the last one gives 12px. The .dot is 4px wide with margin-left:-2px, which centres
        ' it on left:50%.
        html.Add(<![CDATA[
*{
font-family:'Segoe UI' !important;
}
body {
font-family: Segoe UI;
font-size:13px;
margin:0px;
padding: 0px;
overflow-y: hidden;
overflow-x: hidden;
position:relative;
width:100%;
height:100%;
}
pre {
margin:0px;
padding:0px;
white-space: pre-wrap;
word-wrap: break-word;
display:inline;
}
.calendar {
padding: 9px 10px 8px 10px;
background: #ffffff;
border-top:0px;
border-bottom:1px solid #E4E6EA;
text-align: center;
position:fixed;
width:100%;
height:74px;
box-sizing: border-box;
}
.show{
display:block;
}
.hide{
display:none;
}
.day-view .calendar{
height:42px;
}

.day-view .calendar .prev, .day-view .calendar .next{
padding-top:5px;
padding-bottom:5px;
z-index:1000;
}
.calendar ul{
margin: 0;
padding: 0;
list-style-type: none;	
}
.week-header {
color: #1a88ce;
text-transform: none;
font-size:14px;
font-weight:600;
letter-spacing:0.2px;
white-space:nowrap;
position:relative;
}
.week-header:hover {
color:#009cff !important;
}
.day-view .week-header:hover {
color: #1a88ce !important;
}
.calendar ul.week-day {
margin-top:9px;
}
.week-day li {
display:inline-block;
position:relative;
color: #8B8F96;
text-align:center;
width:13.28%;
font-size:11px;
text-transform:uppercase;
letter-spacing:0.3px;
padding:3px 0px 8px 0px;
border-radius:4px;
cursor:pointer;
}
.week-day li:hover {
background:#F0F3F7;
color:#1a88ce !important;
}
.week-day li.today {
background:#1a88ce;
color:#ffffff !important;
font-weight:600;
}
.week-day li.today:hover {
background:#1a88ce;
color:#ffffff !important;
}
.week-day li .dot {
position:absolute;
left:50%;
bottom:3px;
margin-left:-2px;
width:4px;
height:4px;
border-radius:50%;
background:#B9BEC6;
}
.week-day li.today .dot {
background:#ffffff;
}
.week-day li.empty .dot {
background:transparent;
}
.week-day-small li {
width:10.28%;
}
.calendar .prev, .calendar .next{
position:absolute;
}
.calendar .prev,.calendar .next {
margin-top: 10px;
cursor:pointer;
user-select: none;
-ms-user-select: none;
color: #666;	
font-size: 15px;
padding:5px 5px;
}
.day-view .calendar .prev, .day-view .calendar .next{
margin-top: 0px;
}
.calendar .prev {
left:15px;
}
.calendar .next {
right:15px;
}
/* week view - park the arrows on the panel edges so they clear the M T W T F S S row */
.week-view .calendar .prev {
left:2px;
}
.week-view .calendar .next {
right:2px;
}
.calendar .prev:hover,.calendar .next:hover{
background-color:#f0f0f0 !important;
}
#event-holder {
background: #ffffff;
box-sizing: border-box;
top:112px;
position:fixed;
width:100%;
overflow-x:hidden;
overflow-y:auto;
bottom:0px;
user-select: none;
-ms-user-select: none;
}
#event-container {
padding-left:8px;
/*12px, not 8: 6px of this used to come from the jQuery scrollbar's gutter on the
  wrapper it inserted inside #event-holder. 12px = RIGHT_GAP*2 +
  THUMB_WIDTH_NARROW, so the slim scrollbar's 4px thumb sits centred in the strip
  with 4px clear of the cards and 4px clear of the panel edge.*/
padding-right:12px;
}
.event-header {
background: #E8F2FB;
color:#4A6377;
height:auto;
font-size:11px;
font-weight:600;
letter-spacing:0.3px;
padding:8px 10px 7px 10px;
margin-top:9px;
margin-bottom:1px;
border-radius:6px;
border-top: 0px;
border-bottom: 0px;
}
.event-header.first {
margin-top:2px;
border-top: 0px !important;
}
.event-header .dchip {
display:inline-block;
min-width:22px;
text-align:center;
font-size:11px;
font-weight:400;
color:#ffffff;
background:#2B6D94;
border-radius:6px;
padding:2px 6px;
margin-right:7px;
}
.event-header.istoday .dchip {
background:#29B6F6;
color:#06293B;
}
.event {
background: #F7F8FA;
min-height:0px;
display:table;
margin:5px 0px;
padding:9px 11px 10px 12px;
border:0px;
border-radius:8px;
position:relative;
width:100%;
box-sizing: border-box;
cursor:default;
}
.event:hover{
background-color:#EEF3FA;
}
.event.finished{
text-decoration: none;
}
.event-group.finished .event, .event.finished, .event-group.finished .event:hover, .event.finished:hover{
background: #F2F2F3;
}
.event.active, .event-group.finished .event.active, .event.finished.active, .event-group.finished .event.active:hover, .event.finished.active:hover{
background-color:#DCEBFB;
box-shadow: inset 0px 0px 0px 1px #9DC7EE;
}
.event.last{
border-bottom: 0px;
}
.event-group.finished .event .event-name, .event.finished .event-name{
text-decoration: line-through;
color:#9AA0A8;
}
.event-group.finished .event .time, .event.finished .time{
text-decoration: none;
}
.event-group.finished .event .t1, .event.finished .t1, .event-group.finished .event .t2, .event.finished .t2{
color:#9AA0A8;
text-decoration: line-through;
}
.event-group.finished .event .ictile, .event.finished .ictile{
opacity:0.5;
filter: alpha(opacity=50);
}
.event .time{
display:table-cell;
padding:1px 11px 0px 0px;
vertical-align:top;
width:47px;
line-height:15px;
text-align:right;
}
/*12-hour Windows clock: 11:30 AM needs about 51px and would break at the space*/
.event .time12{
width:56px;
white-space:nowrap;
}
.event .time .t1{
display:block;
font-size:11.5px;
color:#22262C;
font-weight:600;
}
.event .time .t2{
display:block;
font-size:11.5px;
color:#22262C;
font-weight:600;
}
.event .event-title{
display:table-cell;
padding:0px;
vertical-align:top;
position:relative;
}
.event .event-name{
display:block;
font-size:12.5px;
line-height:16px;
color:#22262C;
word-wrap:break-word;
}
.event .iccell{
display:table-cell;
width:32px;
padding:0px;
vertical-align:top;
}
.event .ictile{
display:inline-block;
width:24px;
height:24px;
margin-top:-3px;
border-radius:50%;
text-align:center;
overflow:hidden;
}
.event .ictile img{
position:static;
display:inline-block;
width:14px;
height:14px;
margin-top:5px;
vertical-align:top;
-ms-interpolation-mode: bicubic;
}
.event .event-title.e2, .event .event-title.e3 { /*application,website*/
word-break: break-all;
}
.event .event-title span {
padding-left:0px;
}
.week-calendar-tbox{
position:absolute;
opacity:0;
margin:0px;
padding:0px;
cursor:pointer;
}
.rd-container:after, .rd-container:before {
left: 49% !important;
}
.previous_message {
margin: 0px;
padding: 0px;
/*height: 15px;*/
text-align: center;
position:relative;
cursor:pointer;
}
.previous_message img {
vertical-align:middle;
position:relative;
left:-2px;
}
.previous_message span {
font-size: 12px;
cursor: pointer;
position:absolute;
top:-4px;
left:0px;
right:0px;
text-align:center;
color:#4D4D4D;
}
.previous_message span:hover{
color:#009cff !important;
}
.project-name{
padding: 1px 8px 2px 8px !important;
border-radius: 8px;
line-height: 15px;
font-size: 10px;
font-weight:600;
letter-spacing:0.2px;
margin-top: 3px;
display: inline-block;
position: relative;
background-color: #F0E6F8;
color:#8B45B8;
margin-left:0px;
}
.project-name.remote-server{
background-color: #E5EEFF;
color:#3567C9;
}
.ot-project-name{
padding-left: 27px !important;
}
.ot-project-name img{
position:absolute;
left: 7px;
top: 1px;
}
.add-task-icon{
cursor: pointer;
margin:10px auto;
display: block;
height:20px;
width:20px;
position:relative;
left:-1px;
}
.event-mouse-over{
position:absolute;
right:8px;
top:8px;
display:none;
}
.event-mouse-over img {
cursor:pointer;
}
.event:hover .event-mouse-over{
display:block;
}
.event.dismissed .event-name{
text-decoration: line-through;
}
.dismissed{
text-decoration: line-through;
}
.description{
margin-top: 2px;
display: block;
font-size: 11px;
line-height:15px;
color: #8B9099;
}
.tillmsg {
margin-top: 4px;
display: inline-block;
font-size: 10.5px;
color: #8A5BEC;
}
/*** Badge Start ***/
.leave-badge{
position: absolute;
top:2px;
padding-left:10px;
display:none;
}
.leave-badge-num {
box-sizing:border-box;
font-family: 'Trebuchet MS', sans-serif;
background-color: #FF6C00;
cursor:default;
border-radius: 50%;
color: #fff;
font-size:9px;
text-align: center;
line-height:1.67;
font-weight:bold;
border:1px solid #FF6C00;
width: 18px;
height: 18px;
box-shadow: 1px 1px 5px rgba(0,0,0, .2);
cursor:pointer;
}
.calendar-view{
padding:5px;
}
.calendar-view ul {
margin: 0px;
padding: 0px;
list-style-type: none;
}
.calendar-view li {
display: inline-block;
padding:5px 2px;
margin:0px;
cursor:pointer;
}
.calendar-view ul .month{
padding-left:20px;
}
.calendar-view ul #lileaveapprove{
padding-left:10px;
display:none;
}
.calendar-view .loading{
float:right;
cursor:default;
display:none;
}
/*** Badge End ***/

@media all and (min-width:500px) {
.week-day-small {
display:none;
}
.week-day li {
padding-top:3px;
}
}
@media not all and (min-width:500px) {
.week-day-max {
display:none;
}
}
@media all and (max-width:400px) {
.week-view .week-header {
font-size:14px;
}
}
@media all and (max-width:300px) {
.week-view .week-header {
font-size:13px;
}
}
@media all and (max-width:250px) {
.week-view .week-header {
font-size:12px;
}
}
					 ]]>)
        ' Returns the sheet as plain text, with no style tags around it.
        Return html.Value
    End Function
#End Region

End Class
