' Builds the list-view and detail-view stylesheets as plain strings. Each section method writes
' its CSS as CDATA literals into an XElement used as a text buffer and returns the element's
' Value. GetStyles and GetDetailStyles join the sections with CRLF in a fixed order, and that
' order is part of the cascade: a later rule with the same selector weight replaces an earlier
' one. GetThemeCss and GetFilterMenuThemeCSS build dark-theme overrides scoped under
' body.dark-theme, inserting Template colours formatted by FromColor between literal fragments. No
' state is kept, and every call rebuilds the text from scratch.
Imports BELREDOR.Common

Partial Public Class HtmlHelper

    ''' <summary>
    ''' The reset section comes first so every later section can override its zeroed margins and
    ''' borders. GetFilterMenuCSS comes last, so its #au_menus.popover min-width of 180px replaces
    ''' the 150px that GetMainCSS sets on the same selector: equal specificity, later position.
    ''' </summary>
    Public Shared Function GetStyles() As String
        Return GetResetCSS() + vbCrLf + GetMainCSS() + vbCrLf + GetTaskListCSS() + vbCrLf + GetContextMenuCSS() + vbCrLf + GetLoginCss() + vbCrLf + GetTaskStatusCSS() + vbCrLf + GetFilterMenuCSS()
    End Function

    '''<summary>
    '''Styles the bottom filter menu: the .task-menu-selected pill and the #au_menus
    '''popover with its .popover-list and .popover-item rows.
    '''</summary>
    Private Shared Function GetFilterMenuCSS() As String
        ' The element name is never emitted. Only the text added to the element matters, and Value
        ' returns that text, so braces and quotes in the CSS come out exactly as written, not
        ' XML-escaped.
        Dim contents As New XElement(XName.Get("css", ""))
        contents.Add(<![CDATA[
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
]]>.Value)
        Return contents.Value
    End Function

    ''' <summary>
    ''' Dark-theme counterpart of GetFilterMenuCSS. Each Add appends a text node and Value joins
    ''' them in the order added. A fragment that ends mid-declaration, such as "border:1px solid ",
    ''' must therefore be followed by the colour and then by a fragment that opens with the closing
    ''' ";" or " !important;".
    ''' </summary>
    Private Shared Function GetFilterMenuThemeCSS() As String
        ' Mapping used below: item text takes the header foreground colour, the popup background
        ' takes the left-menu colour, the border takes the separator colour, and hover takes the
        ' row-selection colour.
        Dim ROW_FILL_COLOR As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim POPUP_BG_COLOR As String = FromColor(Template.LEFT_MENU_COLOR)
        Dim LINE_SEP_COLOR As String = FromColor(Template.LINE_SEP_COLOR)
        Dim ROW_SEL_BG_COLOR As String = FromColor(Template.ROW_SEL_BG_COLOR)
        Dim contents As New XElement(XName.Get("css", ""))
        contents.Add(<![CDATA[
body.dark-theme #au_menus.popover{
border:1px solid ]]>.Value)
        ' Because of the !important that follows, this border outranks every non-important border
        ' on the popover wherever it appears, including the fixed 1px #E3E8EF border in
        ' GetFilterMenuCSS.
        contents.Add(LINE_SEP_COLOR)
        contents.Add(<![CDATA[ !important;
background:]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
box-shadow:0px 10px 28px rgba(0,0,0,0.55);
}
body.dark-theme #au_menus ul.popover-list{
background:transparent;
}
body.dark-theme #au_menus .popover-item{
color:]]>.Value)
        contents.Add(ROW_FILL_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus .popover-item:hover{
background-color:]]>.Value)
        contents.Add(ROW_SEL_BG_COLOR)
        ' The active item keeps the same fixed #007ACC fill and white text as the light rule in
        ' GetFilterMenuCSS, so the selected entry looks identical in both themes.
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus .popover-item.active, body.dark-theme #au_menus .popover-item.active:hover{
background-color:#007ACC;
color:#FFFFFF;
}
]]>.Value)
        Return contents.Value
    End Function


    ''' <summary>
    ''' Shares GetResetCSS and GetContextMenuCSS with GetStyles. The reset again comes first, so the
    ''' detail, button and other sections can override it.
    ''' </summary>
    Public Shared Function GetDetailStyles() As String
        Return GetResetCSS() + vbCrLf + GetDetailCSS() + vbCrLf + GetButtonStyles() + vbCrLf + GetRomeCss() + vbCrLf + GetContextMenuCSS()
    End Function

    ''' <summary>
    ''' Zeroes margin, padding and border on most elements and resets body line-height to 1. The
    ''' universal box-sizing:border-box makes declared widths include padding and border, so a
    ''' ul.task-list li with 12px right and 38px left padding keeps both inside its width. The
    ''' .ticket-chats p min-height of 20px keeps an empty paragraph from collapsing to zero height
    ''' once its margins are gone.
    ''' </summary>
    Public Shared Function GetResetCSS() As String
        Dim contents As New XElement(XName.Get("css", ""))
        contents.Add(<![CDATA[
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
]]>.Value)
        Return contents.Value
    End Function

    ''' <summary>
    ''' Light-theme base rules for the list view, built as two CDATA blocks. The "*" font-family
    ''' carries !important, so it outranks every non-important font-family below, such as the
    ''' tooltip's Helvetica stack. Where a selector repeats, the later rule wins: #lismenu
    ''' .popover-content is first 220px wide, then 100%.
    ''' </summary>
    Private Shared Function GetMainCSS() As String
        Dim contents As New XElement(XName.Get("css", ""))
        ' .task-container and .hidescrolltask both start 35px from the top. The fixed 17px
        ' .hidescrolltask strip sits at the right edge with z-index 1000, above the scrolling
        ' container. .task-right uses top:50% with margin-top:-14px, which centres a 28px-tall
        ' block on the row's midline.
        contents.Add(<![CDATA[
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
.hidescrolltask{
position: fixed;
right: 0;
top: 35px;
bottom: 0;
width: 17px;
background: #EEF3FF;
/*opacity: 0.0;*/
z-index: 1000;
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
padding-top: 8px;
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
]]>.Value)

        ' This holds the first block. The checkbox and status rules are collected separately in
        ' contents1 and appended after it.
        Dim result = contents.Value

        Dim contents1 As New XElement(XName.Get("css", ""))

        ' Custom checkbox: the real input stays in the DOM but is zero-sized and transparent, and
        ' the sibling .checkmark draws a 13px box. The "~" selectors only match when .checkmark
        ' follows the input inside the same .container. The tick is the 5px by 9px :after box with
        ' only its right and bottom 3px borders, rotated 45 degrees and displayed only under
        ' input:checked. Disabled inputs grey the box and turn off pointer events on it.
        contents1.Add(<![CDATA[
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
.popover-content .mCSB_inside > .mCSB_container{
margin-right: 17px;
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
             ]]>.Value)
        ' Status classes on an ancestor choose what a row shows. Under .task-status-P the
        ' .container-checkbox is hidden and .status-icon, hidden by default, becomes inline-block.
        ' A .task-status-C row marked .no-edit keeps its checkbox but loses the pointer cursor.
        Dim result1 = contents1.Value

        ' No separator is needed here: the first text ends on a newline and the second starts with
        ' one, so two rules are never fused.
        Return result + result1


    End Function

    ''' <summary>
    ''' Every selector below is prefixed with body.dark-theme, so the rules apply only while the
    ''' body has that class. The prefix adds a class and a type to the specificity, so each rule
    ''' beats an unprefixed light rule with the same tail: .bottom-sep scores (0,1,0),
    ''' body.dark-theme .bottom-sep scores (0,2,1). Colours are inserted between literal fragments,
    ''' the same pattern as GetFilterMenuThemeCSS.
    ''' </summary>
    Public Shared Function GetThemeCss() As String
        Dim ROWS_BG_COLOR As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        ' The value used from here on is Template.BACKGROUND_COLOR. It paints the page, the list,
        ' the add-task hover, the project badge, both popovers and the hide-scroll strip.
        ROWS_BG_COLOR = FromColor(Template.BACKGROUND_COLOR)
        Dim ROW_FORE_COLOR As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim ROW_FORE_COLOR3 As String = FromColor(Template.HEADER_FORE_COLOR3)
        Dim RIGHT_SPLIT1_BG_COLOR As String = FromColor(Template.STYLE_CONTROL_LEFT_BG_COLOR)
        ' The only active rule that uses this colour is the .ot-account background; its other use
        ' lands inside a CSS comment.
        Dim MESSAGE_BOX_BG_COLOR As String = FromColor(Template.DISABLED_COLOR)
        Dim POPUP_BG_COLOR As String = FromColor(Template.LEFT_MENU_COLOR)
        ' The name "style" here, versus "css" elsewhere, makes no difference, because only Value
        ' is returned.
        Dim contents As New XElement(XName.Get("style", ""))
        contents.Add(<![CDATA[
body.dark-theme {
background:]]>.Value)
        contents.Add(ROWS_BG_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme ul.task-list li{
background: ]]>.Value)
        ' Cards take the popup colour rather than the page colour, so they stand out from the
        ' ROWS_BG_COLOR list behind them. A translucent white border replaces the light #e7ebf2
        ' one.
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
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
background:]]>.Value)
        contents.Add(ROWS_BG_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .taskName {
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .max-lines {
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme ul.task-list li.task-closed .max-lines {
color: #8b909c;
}
body.dark-theme .task-list img.circle-photo {
border: 2px solid ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
-webkit-box-shadow: 0 0 0 1px rgba(255,255,255,0.14);
box-shadow: 0 0 0 1px rgba(255,255,255,0.14);
}
body.dark-theme .add-task-icon {
background: ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
border: 1px dashed rgba(255,255,255,0.20);
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .add-task-icon:hover {
border-color: #5dade2;
color: #7fb6ff;
background: ]]>.Value)
        contents.Add(ROWS_BG_COLOR)
        contents.Add(<![CDATA[;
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
background:]]>.Value)
        contents.Add(ROWS_BG_COLOR)
        contents.Add(<![CDATA[;
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .project-name.remote-server{
background-color: #0032A8;
}
body.dark-theme ul.task-menu li:hover {
color:#1A88CE;
}
body.dark-theme .circles-integer{
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .login-container .tasktitle{
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR3)
        contents.Add(<![CDATA[;
}
body.dark-theme .login-container input[type=text], body.dark-theme .login-container input[type=password]{
background: ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
color: ]]>.Value)
        contents.Add(ROW_FORE_COLOR3)
        contents.Add(<![CDATA[;
}
body.dark-theme ul.task-menu li {
color:]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus.popover {
background: ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .popover-container {
border: none;
}
body.dark-theme .popover-content {
border: none;
}
body.dark-theme #task-search{
background: ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
border: 1px solid #474747;
}
body.dark-theme #task-search.active {
border: 1px solid #428BCA;
}

body.dark-theme #task-search input{
color:]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus ul.popover-list{
/*background: ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;*/
border:solid 0px;
}
body.dark-theme #au_menus .popover-item:hover {
background: ]]>.Value)
        ' Read straight from Template.ROW_SEL_BG_COLOR, the same source GetFilterMenuThemeCSS uses
        ' for its hover fill.
        contents.Add(FromColor(Template.ROW_SEL_BG_COLOR))
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus .popover-item {
color:]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus .popover-item a{
color:]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus .popover-item.no-hover:hover {
background: ]]>.Value)
        contents.Add(POPUP_BG_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_menus .popover-item.active {
background-color: #007ACC;
color:white;
}
body.dark-theme .ot-name, body.dark-theme .refresh-container .refresh-name{
color:]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_settingsmenu .popover {
border: 1px solid red !important;
}
body.dark-theme .ot-account {
background: ]]>.Value)
        contents.Add(MESSAGE_BOX_BG_COLOR)
        contents.Add(<![CDATA[;
}
/*body.dark-theme .signout-container {
background: ]]>.Value)
        ' Same wrapping as the popover-list background: the whole .signout-container rule, colour
        ' included, sits inside a CSS comment and is ignored by the browser.
        contents.Add(MESSAGE_BOX_BG_COLOR)
        contents.Add(<![CDATA[;
}*/
body.dark-theme #au_menus.popover{
border: 1px solid #007ACC !important;
background:]]>.Value)
        ' This is the second body.dark-theme #au_menus.popover rule in this method. It has equal
        ' specificity and comes later, so its ROWS_BG_COLOR background replaces the POPUP_BG_COLOR
        ' set earlier. Its !important #007ACC border outranks non-important borders on the
        ' popover.
        contents.Add(ROWS_BG_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme #au_settingsmenu.popover{
border: 1px solid #428BCA !important;
background:]]>.Value)
        contents.Add(ROWS_BG_COLOR)
        contents.Add(<![CDATA[;
}
body.dark-theme .bottom-sep{
border-bottom-color:]]>.Value)
        ' Supplies the colour that the light .bottom-sep rule sets to lightgray. #au_menus
        ' .bottom-sep sets only width and style, so this colour also shows inside the popover.
        contents.Add(FromColor(Template.LINE_SEP_COLOR))
        contents.Add(<![CDATA[;
}
body.dark-theme .hidescrolltask{
background:]]>.Value)
        contents.Add(ROWS_BG_COLOR)
        ' The row states below use fixed colours. body.dark-theme ul.task-list li:hover,
        ' li.task-closed and li.active all have equal specificity (three classes, three types), so
        ' the later one wins. A hovered closed row stays #222, and a hovered active row stays
        ' #33415c.
        contents.Add(<![CDATA[;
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
color:]]>.Value)
        contents.Add(ROW_FORE_COLOR)
        ' body.dark-theme li .overdue scores (0,2,2), lower than body.dark-theme ul.task-list
        ' li.active .overdue at (0,4,3). Overdue text is therefore #ff4d4d in ordinary rows but
        ' #9F0000 in the active row, even though this rule comes later.
        contents.Add(<![CDATA[;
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
]]>.Value)
        Return contents.Value
    End Function

End Class
