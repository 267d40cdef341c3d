' Builds the list and detail views' stylesheets as plain strings. Each function returns one CSS
' block, written as a VB XML literal and read back through .Value. GetStyles and GetDetailStyles
' join chosen blocks with CRLF in a fixed order, and that order matters: when two rules have equal
' specificity, the later one in the joined text wins. GetThemeCss and GetFilterMenuThemeCSS read
' BELREDOR.Common.Template colours on every call, so the next call picks up a template change.
' Every rule in those two functions sits under body.dark-theme, so it applies only while the body
' carries that class, and then it outranks the matching light rule by specificity.
Imports OM.Packet
Imports System.Web.HttpUtility
Partial Public Class HtmlHelper
    ''' <summary>
    ''' Joins the list-view sheets in a fixed order: reset first, so every later block can override
    ''' its zeroed margins and padding, then main, task list, context menu, login, task status,
    ''' filter menu and slim scrollbar. The filter menu block comes after the main block, so its
    ''' #au_menus.popover min-width of 180px beats the main block's 150px; both selectors have one
    ''' id and one class. Moving a block earlier in this chain can quietly change which value wins.
    ''' </summary>
    Public Shared Function GetStyles() As String

        Return GetResetCSS() & vbCrLf & GetMainCSS() & vbCrLf & GetTaskListCSS() & vbCrLf & GetContextMenuCSS() & vbCrLf & GetLoginCss() & vbCrLf & GetTaskStatusCSS() & vbCrLf & GetFilterMenuCSS() & vbCrLf & GetSlimScrollBarCSS()
    End Function
    ''' <summary>
    ''' Hands the shared scrollbar generator this view's two scrolling elements, the task container
    ''' and the filter popover. The rail selector uses the general sibling combinator, so a rail
    ''' marked .on matches only when it follows a hovered container among the same siblings.
    ''' </summary>
    Public Shared Function GetSlimScrollBarCSS() As String
        Return BELREDOR.Common.SlimScrollBarHtml.GetCSS(".task-container, .au_menu_popover", ".task-container:hover ~ .slim-rail.on, .au_menu_popover:hover ~ .slim-rail.on", False)
    End Function
    ''' <summary>
    ''' Light look of the filter pill (#lismenu) and its popover (#au_menus). The #lismenu
    ''' .menu-name selector has one id and one class, so it overrides the plain .menu-name
    ''' float:left from the main block wherever either block sits. The !important on item padding,
    ''' item margin and separator padding lets those values beat any non-important declaration,
    ''' whatever its specificity.
    ''' </summary>
    Private Shared Function GetFilterMenuCSS() As String
        ' The CSS is the text content of an XML literal, so it has to stay well-formed XML. A raw
        ' < or & anywhere in it, even inside a CSS comment, stops the literal from compiling;
        ' quotes, braces and comments pass through as plain text.
        Return (<css>
.task-menu-selected{
border-radius:11px;
padding:3px 10px !important;
/*2px nudge down onto the icon row. ul.task-menu li is already position:relative, so
  this shifts the pill (and the menu hanging off it) without touching the layout -
  a margin-top would not move it at all, an inline-block sits on its baseline.*/
top:2px;
}
/*ul.task-menu li are inline-block, so the pill lines up with the icons on the text
  baseline. A li whose children ALL float has no line box at all and its baseline
  becomes its bottom edge, which lifts the pill clear out of the row - so keep the
  name and the caret in flow and centre them on each other instead. (Drive can float
  them because its ul.file-menu li are float:left, not inline-block.)*/
#lismenu .menu-name{
float:none;
display:inline-block;
vertical-align:middle;
line-height:17px;
}
#lismenu .menu-arrow{
float:none;
vertical-align:middle;
padding-top:0px;
margin-top:0px;
}
#au_menus.popover{
min-width:180px;
padding:6px;
border:1px solid #E3E8EF;
border-radius:10px;
background-color:#FFFFFF;
box-shadow:0px 8px 24px rgba(16,24,40,0.14);
/*2px of daylight under the pill. showackusers() writes an inline style.top, so a
  CSS top would be ignored (or need !important and would then break the flip-up
  clamping near the bottom edge) - margin-top is untouched by that code.*/
margin-top:2px;
}
#au_menus ul.popover-list{
margin:0px;
padding:0px;
border:solid 0px;
background:transparent;
list-style:none;
}
#au_menus .popover-item{
padding:7px 10px !important;
margin:1px 0px !important;
border-radius:6px;
font-size:13px;
line-height:16px;
color:#3C4250;
overflow:hidden;
text-overflow:ellipsis;
}
#au_menus .popover-item:hover{
background-color:#F1F5FB;
}
#au_menus .popover-item.active, #au_menus .popover-item.active:hover{
background-color:#007ACC;
color:#FFFFFF;
}
/*width and style only - deliberately no colour. The separator then keeps whatever
  .bottom-sep / body.dark-theme .bottom-sep already resolve to, so a light hairline
  can never leak into the dark card (an id selector here would outrank the
  body.dark-theme class rule and paint it near-white).*/
#au_menus .bottom-sep{
border-bottom-width:1px;
border-bottom-style:solid;
padding-bottom:8px !important;
margin-bottom:6px !important;
}
</css>).Value
    End Function
    ''' <summary>
    ''' Dark counterpart of the filter menu rules. Four template colours are converted to CSS text
    ''' and embedded into the rules. The active item keeps the same fixed blue fill and white text
    ''' as the light rule, so a selected entry looks the same in both themes. The popover border
    ''' carries !important, so a non-important border from any other rule cannot override it.
    ''' </summary>
    Private Shared Function GetFilterMenuThemeCSS() As String
        ' Colours are read from the template at call time. Header foreground becomes the item
        ' text, left-menu colour the card fill, line-separator colour the border and row-selection
        ' colour the hover fill.
        Dim sfore As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.HEADER_FORE_COLOR)
        Dim scardbg As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.LEFT_MENU_COLOR)
        Dim ssep As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.LINE_SEP_COLOR)
        Dim ssel As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.ROW_SEL_BG_COLOR)
        ' Each embedded expression inserts its colour string into the element's text, and .Value
        ' returns that text with the colours already in place.
        Return (<css>
body.dark-theme #au_menus.popover{
border:1px solid <%= ssep %> !important;
background:<%= scardbg %>;
box-shadow:0px 10px 28px rgba(0,0,0,0.55);
}
body.dark-theme #au_menus ul.popover-list{
background:transparent;
}
body.dark-theme #au_menus .popover-item{
color:<%= sfore %>;
}
body.dark-theme #au_menus .popover-item:hover{
background-color:<%= ssel %>;
}
body.dark-theme #au_menus .popover-item.active, body.dark-theme #au_menus .popover-item.active:hover{
background-color:#007ACC;
color:#FFFFFF;
}
</css>).Value
    End Function

    ''' <summary>
    ''' Stylesheet bundle for the detail view. It shares only the reset and context-menu blocks with
    ''' GetStyles and keeps the reset first for the same override reason. The final block comes from
    ''' the shared Common.HtmlHelper rather than this class, with "#row7" and True passed as its
    ''' arguments.
    ''' </summary>
    Public Shared Function GetDetailStyles() As String
        Return GetResetCSS() & vbCrLf & GetDetailCSS() & vbCrLf & GetButtonStyles() & vbCrLf & GetRomeCss() & vbCrLf & GetContextMenuCSS() & vbCrLf & Common.HtmlHelper.GetNewButtonCSS("#row7", True)
    End Function

    ''' <summary>
    ''' Public because both bundles begin with it. The universal border-box rule makes a declared
    ''' width include padding and border. For example, .status-icon at width 18px with a 2px border
    ''' stays 18px wide overall instead of 22px.
    ''' </summary>
    Public Shared Function GetResetCSS() As String
        ' body line-height:1 and ul list-style:none mean later blocks must set line heights and
        ' bullets explicitly. The 20px min-height on .ticket-chats p keeps an empty paragraph from
        ' collapsing to zero height.
        Return (<css>
/* Reset */
html,body,div,span,applet,object,iframe,h1,h2,h3,h4,h5,h6,p,pre,a,abbr,acronym,address,big,cite,code,del,dfn,em,img,ins,kbd,q,s,samp,small,strike,strong,sub,sup,tt,var,b,u,i,center,dl,dt,dd,ul,li,fieldset,form,label,legend,article,aside,canvas,details,embed,figure,figcaption,footer,header,hgroup,menu,nav,output,ruby,section,summary,time,mark,audio,video{margin:0;padding:0;border:0;font-size:100%;vertical-align:baseline}article,aside,details,figcaption,figure,footer,header,hgroup,menu,nav,section{display:block}body{line-height:1}ul{list-style:none}q{quotes:none}q:before,q:after{content:'';content:none}ol{margin: 0px;}
*, *:before, *:after {
box-sizing: border-box;
}
.ticket-chats p{
min-height:20px;
}
b, strong {
font-weight: bolder;
}
::-ms-clear { display: none; } /* hide clear icon in input text*/
    /* End Reset */
</css>).Value
    End Function


    ''' <summary>
    ''' Base light theme for the list view: the body, task cards, tooltip, earlier-message loader,
    ''' alert box, settings menu, sync badge, custom checkbox and status badges. .task-right sits at
    ''' top 50% with margin-top -14px, which centres a 28px-tall block on its card. On a 60px card
    ''' its top lands at 30 − 14 = 16px, leaving 16px below it. .task-container is absolute inside
    ''' the relatively positioned body, starts 35px down, fills the rest and scrolls vertically on
    ''' its own.
    ''' </summary>
    Private Shared Function GetMainCSS() As String
        ' Two literals are joined directly, and the second one holds the custom checkbox and
        ' status styling. The universal font-family is !important, so it wins over the tooltip's
        ' own font stack. .tooltip declares display twice, and the later display:none wins, so
        ' tooltips stay hidden unless another rule or an inline style sets display. The \9 suffix
        ' and the leading * in pre are property hacks that standards browsers drop as invalid.
        Return (<css>
*{
font-family:'Segoe UI' !important;
}
body {
background: #F6F9FE;
FONT-FAMILY: Segoe UI;
font-size:10pt;
padding: 0px;
overflow-y: auto;
overflow-x: hidden;
position:relative;
width:100%;
height:100%;
user-select: none;
-ms-user-select: none;
}
pre {
font-family: Segoe UI\9;
margin: 0px;
padding: 0px;
font-size: 10pt;
white-space: pre-wrap;
word-wrap: break-word;
*display:inline;
}
.pull-left{
float:left;
}
.pull-right{
float:right;
}
.task-title{
padding: 0px 5px;
font-size: 15px;
float:right;
color:#639FD5;
padding-top: 10px;
}
ul.task-list {
background: #EEF3FF;
list-style: none;
margin: 0px;
padding: 8px 0px 14px 0px;
}
ul.task-list li {
border-radius: 10px;
background: #FFFFFF;
border: 1px solid #e7ebf2;
margin-left: 10px;
margin-right: 10px;
margin-bottom: 7px;
margin-top: 7px;
cursor:default;
padding: 11px 12px 11px 38px;
position:relative;
-webkit-box-shadow: 0px 1px 2px rgba(20,40,80,0.05);
box-shadow: 0px 1px 2px rgba(20,40,80,0.05);
}
/** Tooltip **/
.tooltip {
position: absolute;
z-index: 1070;
display: block;
font-family: "Helvetica Neue", Helvetica, Arial, sans-serif;
font-size: 12px;
font-style: normal;
font-weight: normal;
line-height: 1.42857143;
text-align: left;
text-align: start;
text-decoration: none;
text-shadow: none;
text-transform: none;
letter-spacing: normal;
word-break: normal;
word-spacing: normal;
word-wrap: normal;
white-space: normal;
line-break: auto;
display:none;
}
.tooltip.top {
padding: 5px 0;
margin-top: -3px;
}
.tooltip-inner {
padding: 3px 8px;
color: #fff;
text-align: center;
background-color: #000;
border-radius: 4px;
}
.tooltip-arrow {
position: absolute;
width: 0;
height: 0;
border-color: transparent;
border-style: solid;
}
.tooltip.top .tooltip-arrow {
bottom: 0;
left: 50%;
margin-left: -5px;
border-width: 5px 5px 0;
border-top-color: #000;
}
.tooltip .date{
font-size:9px;
padding-left:15px;
text-align:right;
}
.tooltip-list {
list-style-type: none !important;
margin: 0px !important;
padding: 0px !important;
}
.tooltip-list li{
white-space:nowrap;
text-align:left;
}
/** End Tooltip  **/
/*** Previous Message Load ***/
.top_load{
position:absolute;
top:3px;
left: 49%;
padding:0px;
margin:0px;
display:none;
}
.previous_message{
text-align:center;
padding:5px 0px;
padding:0px;
margin:0px;
height:20px;
}
.previous_message img{
display:none;
vertical-align:middle;
}
.previous_message .info{
cursor:pointer;
}
.previous_message span{
background-color:transparent;                
color:#555151;
font-size:12px;
cursor:pointer;
padding:0px 4px 1px 4px;
line-height:6px;
display:none;
}
.previous_message_img{
top:2px;
}
/*** End Previous Message Load ***/
/*** ALERT BOX ***/
.msg_alertstatus_main{
width:100%;
float:left;
text-align:center;
padding:10px 0px;
}
.radius_box{
border-radius: 25px;
border: 2px solid grey;
padding:2px 10px 3px 10px;
display: inline-block;
}
.radius_box img{
vertical-align:text-bottom;
}
.msg_alertstatus{
color:#555555;FONT-FAMILY: Segoe UI;font-size:9pt;
text-align:center;
padding:0px 0px 0px 2px;
word-wrap: break-word;
}
.msg_alertstatus img{
padding-right:3px;
vertical-align: text-bottom;
}
.alert_time{
float:right;
}
/*** END ALERT BOX ***/

.show{
display:inline;
}
.hide{
display:none;
}
.task-container{
position:absolute;
left:0px;
right:0px;
bottom:0px;
top:35px;
overflow-y:auto;
/*overflow-x:hidden;*/
}
input[type=checkbox] {
vertical-align:bottom;
}
.task-right{
position:absolute;
right:12px;
top:50%;
margin-top:-14px;
text-align:right;
}
img.circle-photo {
border-radius: 50%;
width: 16px;
height: 16px;
display:inline-block;
cursor:default;
}
.circle-percentage {
display:inline-block;
cursor:default;
vertical-align:middle;
margin-right:6px;
}
.project-name{
font-size:11px;
background-color:rgb(238, 243, 255);
border-radius:10px;
padding:2px 10px;
line-height:20px;
display:inline-block;
/* small top gap so the project badge isn't flush against the due/status badge above it */
margin: 6px 4px 0px 0px;
position: relative;
}
.project-name.remote-server{
background-color: #477EFF;
color:#ffffff;
}
.ot-project-name{
padding-left: 27px;
}
.closed {
text-decoration: line-through;
}
#lismenu .popover-content{
width: 220px;
}
.bottom-sep{
border-bottom: solid 1px lightgray;
}
.menu-name{
text-overflow: ellipsis;
overflow: hidden;
white-space: nowrap;
float:left;
line-height:17px;
padding-right:5px;
}
.menu-arrow, #liaddtask img, #searchtask img, .taskboard img{
padding-top:6px;
}
.workflow img {
padding-top: 7px;
}
#au_menus img, .menu-name img, .project-name img{
padding-left:0px;
padding-right:3px;
vertical-align: middle;
}
.ot-project-name img{
position:absolute;
left: 9px;
top: 4px;
}
.status-row{
display: inline-block;
padding: 10px 0px
}
.task-checkbox{
width:20px;
display:inline-block;
vertical-align:top;
}
#au_menus.popover{
min-width:150px;
max-width:none;
}
#lismenu .popover-content{
width:100%;
}
ul.task-list li:hover {
background-color:#fbfcfe;
-webkit-box-shadow: 0px 3px 10px rgba(20,40,80,0.10);
box-shadow: 0px 3px 10px rgba(20,40,80,0.10);
}
ul.task-list li.task-closed{
background-color:#F4F7FF;
}
ul.task-list li.active {
background-color:#eaf2ff;
border-color:#bcd6ff;
}
ul.task-list li.task-closed .max-lines{
color:#9099a6;
font-weight:500;
}
/*** Task Settings ***/
.task-settings {
float: right;
position: relative;
padding-top: 10px;
}
.v3dots{
cursor:pointer;
}
#au_settingsmenu {
max-width: unset;
min-width:180px;
}
#au_settingsmenu .popover-content {
width: 100%;
}
#au_settingsmenu.popover.right{
right:6px;
}
.ot-account {
padding: 10px;
width:100%;
position:relative;
}
.ot-name {
color: black; 
}
.ot-account img {
vertical-align: middle;
}
.header-container{
padding-right:60px;
}
.signout-container {
position:absolute;
top:10px;
right:10px
}
.refresh-container{
text-align:right;
width:100%;
padding-top:5px;
}
.refresh-container .refresh-name{
padding-right:5px;
font-size:13px;
cursor:pointer;
}
.refresh-container .refresh-name:hover, body.dark-theme .refresh-container .refresh-name:hover{
color:#318CE7;
}
.signout, .signin {
text-decoration: underline;
color: #0066cc;
cursor: pointer;
}
.refresh{
cursor:pointer;
}
/*** End Task Settings ***/
#sync-status{
position: fixed;
bottom: 2px;
left: 10px;
padding: 7px;
background:#D9E4FF;
border-radius: 10px;
font-size: 11px;
display:none;
z-index:2;
}
.highlight{
border:dashed 1px black;
}
.highlight-green {
border: 1px solid green;
}
.recent-chat{
display:none;
}
.task-right .recent-chat{
vertical-align: middle;
padding-right: 5px;
padding-top: 0px;
}
#task-search input:-ms-input-placeholder{
color:#B1B1AE;
}
</css>).Value & (<css>
/* The container */
.container {
display: block;
position: relative;
padding-left: 20px;
margin-bottom: 12px;
cursor: pointer;
font-size: 22px;
-webkit-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
/* Hide the browser's default checkbox */
.container input {
position: absolute;
opacity: 0;
cursor: pointer;
height: 0;
width: 0;
left:0;
}
/* Create a custom checkbox */
.checkmark {
position: absolute;
top: 0;
left: 0;
height: 13px;
width: 13px;
background-color: #ffffff;
border: 1px solid rgba(0,0,0,0.5);
}
/* On mouse-over, add a grey background color */
.container:hover input ~ .checkmark {
background-color: #ffffff;
}
body.dark-theme .checkmark {
background-color: #151515;
border: 1px solid rgba(0,0,0,.25);
}
body.dark-theme .container:hover input ~ .checkmark  {
background-color: #171717;
}
/* When the checkbox is checked, add a blue background */
.container input:checked ~ .checkmark, body.dark-theme .container input:checked ~ .checkmark{
background-color: #2196F3;
border: 1px solid #2196F3;
}
/* Create the checkmark/indicator (hidden when not checked) */
.checkmark:after {
content: "";
position: absolute;
display: none;
}
/* Show the checkmark when checked */
.container input:checked ~ .checkmark:after {
display: block;
}
/* Style the checkmark/indicator */
.container .checkmark:after {
left: 3px;
top: 1px;
width: 5px;
height: 9px;
border: solid white;
border-width: 0 3px 3px 0;
-webkit-transform: rotate(45deg);
-ms-transform: rotate(45deg);
transform: rotate(45deg);
}
/* Disabled cursor */
.container input:disabled {
cursor: not-allowed;
}
/* Disabled checkbox look */
.container input:disabled ~ .checkmark {
background-color: #e6e6e6;      /* light gray */
border-color: #b5b5b5;
opacity: 0.7;
}
/* Disable hover effect */
.container input:disabled ~ .checkmark:hover {
background-color: #e6e6e6;
}
/* Optional: disable label interaction */
.container input:disabled ~ .checkmark {
pointer-events: none;
}
body.dark-theme .container input:disabled ~ .checkmark {
background-color: #2a2a2a;   /* dark gray */
border-color: #555;          /* muted border */
opacity: 0.6;
}
/* Remove hover effect when disabled */
body.dark-theme .container:hover input:disabled ~ .checkmark {
background-color: #2a2a2a;
}
.container input:disabled ~ .checkmark::after{
border-color: #040404;
}
body.dark-theme .container input:disabled ~ .checkmark::after{
border-color: #ffffff;
}
.task-wf {
position: absolute;
right: 5px;
top: 5px;
width: 12px;
height: 12px;
overflow: hidden;
}
.task-wf img {
position: absolute;
}
.task-status-P .container-checkbox{
display:none;
}
.task-status-P .status-icon{
display:inline-block;
}
.task-status-C.no-edit .container{
cursor:default;
}
.status-icon {
display:none;
width: 18px;
height: 18px;
border-radius: 5px;
border: 2px solid #e0a52b;
background: #fff6e3;
text-align: center;
line-height: 16px;
font-size: 12px;
color: #c9881c;
vertical-align: top;
margin: 0px;
}
.status-icon.pending {
opacity: 1;
}
.status-text{
display: inline-block;
font-size: 11px;
font-weight: 600;
line-height: 16px;
padding: 1px 9px 1px 7px;
border-radius: 11px;
margin-top: 7px;
white-space: nowrap;
}
.status-text .dot{
display: inline-block;
width: 6px;
height: 6px;
border-radius: 50%;
margin-right: 5px;
vertical-align: middle;
position: relative;
top: -1px;
}
             </css>).Value
    End Function

    ''' <summary>
    ''' Dark list-view theme, rebuilt on each call from template colours. sbg fills the page, the
    ''' list and the project badges. scardbg fills cards, inputs and the search box, and sfore
    ''' colours text. sfore3 colours the login title and fields, and the disabled colour fills the
    ''' account box. body.dark-theme #au_menus.popover appears twice in the literal; the later rule
    ''' has equal specificity, so the popover background ends up as sbg rather than scardbg.
    ''' </summary>
    Public Shared Function GetThemeCss() As String
        Dim sbg As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.TEMPLATE_COLORS(BELREDOR.Common.Template.TEMPLATE_COLOR_INDEX, 0))
        ' This template background colour is the one embedded as sbg throughout the literal below.
        sbg = Common.Modcommon.FromColor(BELREDOR.Common.Template.BACKGROUND_COLOR)
        Dim sfore As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.HEADER_FORE_COLOR)
        Dim sfore3 As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.HEADER_FORE_COLOR3)
        Dim sdropback As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.STYLE_CONTROL_LEFT_BG_COLOR)
        Dim control_disabled_color As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.DISABLED_COLOR)
        Dim scardbg As String = Common.Modcommon.FromColor(BELREDOR.Common.Template.LEFT_MENU_COLOR)
        ' Each selector gains body.dark-theme, so body.dark-theme ul.task-list li (one class,
        ' three elements) beats the light ul.task-list li (two elements) wherever each sheet
        ' appears. The closing body.dark-theme li .overdue (two classes, two elements) loses to
        ' body.dark-theme ul.task-list li.active .overdue (four classes, three elements), so a
        ' selected card keeps its own overdue colour. The expression inside the commented-out
        ' ul.popover-list background is still evaluated and inserted; the browser then ignores it
        ' as a comment.
        Return (<style>
body.dark-theme {
background:<%= sbg %>;
}
body.dark-theme ul.task-list li{
background: <%= scardbg %>;
border: 1px solid rgba(255,255,255,0.08);
box-shadow: 0px 1px 2px rgba(0,0,0,0.3);
}
body.dark-theme .task-status-chkbox .checkmark{
background:#1b1d22;
border: 2px solid #4a4e58;
}
body.dark-theme .task-status-chkbox .container input:checked ~ .checkmark{
background:#2faa55;
border: 2px solid #2faa55;
}
body.dark-theme .status-icon{
background:#3a3320;
border: 2px solid #e0a52b;
color:#f3cd6b;
}
body.dark-theme ul.task-list{
background:<%= sbg %>;
}
body.dark-theme .taskName {
color: <%= sfore %>;
}
body.dark-theme .max-lines {
color: <%= sfore %>;
}
body.dark-theme ul.task-list li.task-closed .max-lines {
color: #8b909c;
}
body.dark-theme .task-list img.circle-photo {
border: 2px solid <%= scardbg %>;
-webkit-box-shadow: 0 0 0 1px rgba(255,255,255,0.14);
box-shadow: 0 0 0 1px rgba(255,255,255,0.14);
}
body.dark-theme .add-task-icon {
background: <%= scardbg %>;
border: 1px dashed rgba(255,255,255,0.20);
color: <%= sfore %>;
}
body.dark-theme .add-task-icon:hover {
border-color: #5dade2;
color: #7fb6ff;
background: <%= sbg %>;
}
body.dark-theme .icon-approve, body.dark-theme .icon-reject {
background-color: transparent;
}
body.dark-theme .icon-approve:hover {
background-color: #37b24d;
color: #fff;
}
body.dark-theme .icon-reject:hover {
background-color: #e03131;
color: #fff;
}
body.dark-theme .project-name{
background:<%= sbg %>;
color: <%= sfore %>;
}
body.dark-theme .project-name.remote-server{
background-color: #0032A8;
}
body.dark-theme ul.task-menu li:hover {
color:#1A88CE;
}
body.dark-theme .circles-integer{
color: <%= sfore %>;
}
body.dark-theme .login-container .tasktitle{
color: <%= sfore3 %>;
}
body.dark-theme .login-container input[type=text], body.dark-theme .login-container input[type=password]{
background: <%= scardbg %>;
color: <%= sfore3 %>;
}
body.dark-theme ul.task-menu li {
color:<%= sfore %>;
}
body.dark-theme #au_menus.popover {
background: <%= scardbg %>;
}
body.dark-theme .popover-container {
border: none;
}
body.dark-theme .popover-content {
border: none;
}
body.dark-theme #task-search{
background: <%= scardbg %>;
border: 1px solid #474747;
}
body.dark-theme #task-search.active {
border: 1px solid #428BCA;
}

body.dark-theme #task-search input{
color:<%= sfore %>;
}
body.dark-theme #au_menus ul.popover-list{
/*background: <%= scardbg %>;*/
border:solid 0px;
}
body.dark-theme #au_menus .popover-item:hover {
background: <%= Common.Modcommon.FromColor(BELREDOR.Common.Template.ROW_SEL_BG_COLOR) %>;
}
body.dark-theme #au_menus .popover-item {
color:<%= sfore %>;
}
body.dark-theme #au_menus .popover-item a{
color:<%= sfore %>;
}
body.dark-theme #au_menus .popover-item.no-hover:hover {
background: <%= scardbg %>;
}
body.dark-theme #au_menus .popover-item.active {
background-color: #007ACC;
color:white;
}
body.dark-theme .ot-name, body.dark-theme .refresh-container .refresh-name{
color:<%= sfore %>;
}
body.dark-theme #au_settingsmenu .popover {
border: 1px solid red !important;
}
body.dark-theme .ot-account {
background: <%= control_disabled_color %>;
}
/*body.dark-theme .signout-container {
background: <%= control_disabled_color %>;
}*/
body.dark-theme #au_menus.popover{
border: 1px solid #007ACC !important;
background:<%= sbg %>;
}
body.dark-theme #au_settingsmenu.popover{
border: 1px solid #428BCA !important;
background:<%= sbg %>;
}
body.dark-theme .bottom-sep{
border-bottom-color:<%= Common.Modcommon.FromColor(BELREDOR.Common.Template.LINE_SEP_COLOR) %>;
}
body.dark-theme ul.task-list li:hover {
background-color:rgb(66, 66, 66);
}
body.dark-theme ul.task-list li.task-closed{
background-color:#222;
}
body.dark-theme ul.task-list li.active {
background-color:#33415c;
border-color:#4d6fa8;
}
body.dark-theme ul.task-list li.active .max-lines{
color:#ffffff;
}
body.dark-theme ul.task-list li.active .due{
color:#32db32;
}
body.dark-theme ul.task-list li.active .overdue{
color: #9F0000;
}
body.dark-theme ul.task-list li.active .future{
color:#0004fd;
}
body.dark-theme #sync-status{
background:#868686;
}
body.dark-theme .highlight{
border:dashed 1px white;
}
body.dark-theme #task-search input:-ms-input-placeholder{
color:#6B6B6C;
}
body.dark-theme .task-wf img{left: -13px;}
body.dark-theme  #task-search-list{
background:#222;
color:<%= sfore %>;
border-color:#3c3c3c;
}
body.dark-theme .task-status{
border: solid 1px #444;
}
body.dark-theme ul.task-list li:hover .task-status{
border: solid 1px #2C2C2C;
}
body.dark-theme ul.task-list li.active .task-status{
border: solid 1px #5F5F5F !important;
}
body.dark-theme li .overdue {
color:#ff4d4d;
}
</style>).Value
    End Function

End Class
