Imports BELREDOR.Common

''' <summary>
''' Builds the calendar settings page's style sheets and script as plain strings. Every member is
''' Shared and rebuilds its text on each call.
''' </summary>
Public Class HtmlHelperCalendarSettings

  ''' <summary>
  ''' The order of the join matters: at equal specificity the later rule wins. GetNewSettingsCSS
  ''' comes after GetMainCSS and GetToggleCheckboxCSS, and it restyles .content-header, the tab
  ''' strip, the switch, #follower-search-list, .holiday-date-box and #txtcalendartime over the
  ''' older rules. Moving it earlier brings the older look back. GetNewButtonCSS goes last, scoped
  ''' to .buttons. The dark theme is not in this string; it comes from GetLeaveDarkThemeCss.
  ''' </summary>
  Public Shared Function GetCalendarStyles() As String
    ' Each piece is rebuilt on every call and joined with vbCrLf, which only separates the sheets,
    ' since CSS needs no line break between rules. A later piece wins a tie with an earlier one.
    ' For example, GetMainCSS gives #follower-search-list width 100% and max-height 100px, and
    ' GetNewSettingsCSS later gives it 280px and 180px, so the list is 280 wide and scrolls past
    ' 180. The slim bar sheet comes after GetMainCSS, which sets no right padding on
    ' .content-body, so its 16px padding stands. GetRomeCss returns Object, and & turns it back
    ' into its text.
    Return GetMainCSS() & vbCrLf &
        BELREDOR.Leave.Admin.HtmlHelper.GetButtonCSS() & vbCrLf &
        GetRomeCss() & vbCrLf &
        BELREDOR.Leave.Admin.HtmlHelper.GetContextPopupCSS() & vbCrLf &
        GetToggleCheckboxCSS() & vbCrLf &
        GetSlimScrollBarCSS() & vbCrLf &
        GetNewSettingsCSS() & vbCrLf &
        BELREDOR.Common.HtmlHelper.GetNewButtonCSS(".buttons", True)
  End Function
  ''' <summary>
  ''' The first list names the scrolling panes. The second gives, for each pane, the ":hover ~
  ''' .slim-rail.on" selector that reveals its rail, and that only matches while the rail is a later
  ''' sibling of the pane. Add or drop a pane in both lists together. Keep popover-content,
  ''' rd-time-list and follower-search-list in step with the groups SLIM_FINDER collects in
  ''' GetSlimScrollBarJS.
  ''' </summary>
  Public Shared Function GetSlimScrollBarCSS() As String
    ' Goes only into the {0} placeholder below, so it sets the pane's right padding and nothing
    ' about the rail itself. As an Integer it formats as plain digits, so 16 gives "16" with no
    ' culture-dependent separator. With box-sizing:border-box from GetMainCSS, the padding comes
    ' out of the pane's width rather than adding to it. In a 730px window the pane spans 700px
    ' between left 30 and right 0, and its rows get 684px.
    Dim rightGutter As Integer = 16
    ' These panes already scroll on their own: .content-body through overflow-y:auto in
    ' GetMainCSS, .rd-time-list through rome's overflow-y:scroll, and the follower list through
    ' overflow-y:auto. In the joined sheet #follower-search-list has max-height 180px, 4px padding
    ' and 1px borders, and under border-box that leaves 170px inside. Five 32px suggestions
    ' (160px) fit, and a sixth makes it scroll, which is when its rail has something to show. A
    ' selector that matches no element styles nothing, so a pane absent from the current view does
    ' no harm.
    Dim strScroll As String = SlimScrollBarHtml.GetCSS(".content-body, .popover-content, .rd-time-list, #follower-search-list",
                                            ".content-body:hover ~ .slim-rail.on, .popover-content:hover ~ .slim-rail.on, .rd-time-list:hover ~ .slim-rail.on, #follower-search-list:hover ~ .slim-rail.on", False)
    ' Whitespace between two CSS rules carries no meaning, so this break only keeps the slim bar's
    ' last rule and the .content-body rule on separate lines of the output. Dropping it would not
    ' change how the page renders.
    Dim strNewLine As String = vbCrLf
    ' Every literal brace is doubled because the text goes through String.Format. There a lone {
    ' or } is read as a placeholder mark, and a stray one throws FormatException. A rule added
    ' inside this literal needs the same doubling.
    Dim strCSS As XElement = <css>
/*16px against the 17px the native bar used to take out of the same pane, so the
  settings rows keep the width they have today.*/
.content-body{{padding-right:{0}px;}}
/*The suggestion list sits at z-index 1001 and its rail is a plain sibling, so
  without this the list paints straight over the bar.*/
#follower-search-list ~ .slim-rail{{z-index:1002;}}
</css>
    ' Format turns {{ }} back into { } and {0} into the gutter, which gives
    ' ".content-body{padding-right:16px;}". The slim bar's own CSS comes first, so these two rules
    ' override it at equal specificity.
    Return strScroll & strNewLine & String.Format(strCSS.Value, rightGutter)
  End Function
  ''' <summary>
  ''' Skins the rome pickers that the page script attaches: the time picker on #txtcalendartime,
  ''' made with date:false, uses the .rd-time and .rd-time-list rules, and each holiday picker, made
  ''' with time:false, uses .rd-date and the .rd-day-* rules. .rd-container's display:none keeps a
  ''' picker hidden until rome shows it. The text comes from XElement.Value, a String, but is
  ''' returned through Object. Its one caller in the class, GetCalendarStyles, joins it with &amp;,
  ''' which turns it back into that text.
  ''' </summary>
  Private Shared Function GetRomeCss() As Object

    ' The value lands inside url('...') in single quotes, so it must not contain a single quote.
    Dim imgClock16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.clock_16, "timeim1.png", True)
    ' Skin for the rome picker. The back and next arrows are CSS escapes because a raw < would end
    ' the literal's text. .rd-day-body:nth-last-child(-n+2) colours the last two cells of each
    ' week row. With weekStart 1, which the holiday pickers use, those are Saturday and Sunday,
    ' and the two rules after it dim them again when they belong to the previous or next month.
    ' .rd-container at z-index 1000 stays under the follower list and the popover.
    Dim strCSS As XElement = <css>
/**
* @bevacqua/rome - Customizable date (and time) picker. Opt-in UI, no jQuery!
* @version v3.0.3
* @link https://github.com/bevacqua/rome
* @license MIT
*/
.rd-container {
display: none;
margin-top: 5px;
border: 1px solid #DCDCDC;
box-shadow: 0px 4px 8px 0px rgba(0,0,0,0.2);
background-color: #fff;
padding: 0px;
text-align: center;
z-index:1000;
}
.rd-container-time-only{
padding: 0px;
border: 0px;
box-shadow: 0px 0px 0px 0px rgba(0,0,0,0.2);
margin-left:13px;
}
.rd-container:after, .rd-container:before {
bottom: 100%;
left: 15px;
border: solid transparent;
content: " ";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
.rd-container:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: #fff;
border-width: 6px;
margin-left: -6px;
}
.rd-container:before {
border-color: rgba(194, 225, 245, 0);
border-bottom-color:#DCDCDC;
border-width: 7px;
margin-left: -7px;
}
.rd-container.show-top:before, .rd-container.show-top:after{
border-width: 0px;
}
.rd-container-attachment {
position: absolute;
}
.rd-date{
min-width:180px;
margin: 5px;
}
.rd-month {
display: inline-block;
margin-right: 25px;
font-family: Arial;
color:#696969;
font-size: 14px;
}
.rd-month:last-child {
margin-right: 0;
}
.rd-back,
.rd-next {
cursor: pointer;
border: none;
outline: none;
background: none;
padding: 0;
margin: 0;

}
.rd-back[disabled],
.rd-next[disabled] {
cursor: default;
}
.rd-back {
float: left;
}
.rd-next {
float: right;
}
.rd-back:before {
 display: block;
 content: '\003C';
color:#696969; 
}
.rd-next:before {
display: block;
content: '\003E';
color:#696969;
}
.rd-back:hover::before,.rd-next:hover::before {
color:red !important;
}
.rd-days{
border-spacing: 0px;
}
.rd-day-body {
cursor: pointer;
text-align: center;
font-family: Arial;
color: #7D7D7D;
font-size: 12px;
padding:0px;
margin:0px;
width: 26px;
height: 21px;
}
.rd-day-body:hover {
background-color:#e4f1ff;
}
.rd-day-selected{
cursor: pointer;
background-color: #0078D7;
color: white !important;
/*border-radius: 5px;
border: 1px solid #73AD21;*/
}
.rd-day-selected:hover {
background-color: #0078D7 !important;
}
.rd-day-prev-month,
.rd-day-next-month {
color: #999;
}
.rd-day-disabled {
cursor: default;
color: #fcc;
}
.rd-today{
font-family: Arial;
color:#9E9B9C;
font-size:12px;
display: table-cell;
flex-basis: 45%;
padding-top: 7px;
padding-left: 3px;
cursor:pointer;
}
.rd-clear{
font-family: Arial;
color:#9E9B9C;
font-size:12px;
display: table-cell;
flex-basis: 40%;
padding-top: 7px;
padding-right: 14px;
cursor:pointer;
}
.rd-time {
display: flex;
display: table;
position: relative;
margin-top: 5px;
min-width: 180px;
}
.rd-time-only{
min-width: 80px;
}
.rd-time-only .rd-time-list{
margin-top: -6px;
}
.rd-time-only .rd-time-selected{
display:none;
}
.rd-time-selected::before{
display: inline-flex;
vertical-align:middle;
content: url('<%= imgClock16 %>');
/*width:12px;
height:12px;*/
margin-right:3px;
margin-top:-4px;
}
.rd-time-list {
display: none;
position: absolute;
overflow-y: scroll;
max-height: 160px;
left: 0;
right: 0;
background-color: #fff;
color: #333;
max-width: 80px;
margin-top: 5px;
font-size:12px;
border: 1px solid   #DCDCDC;
}
.rd-time-selected {
position: relative;
flex-basis:90%;
background-color: #0078D7;
color:white;
font-size:12px;
vertical-align:middle;
padding-top: 5px;
padding-bottom: 5px;
padding-left: 0px;
cursor:pointer;
}
.rd-time-current {
background-color: #0078D7;
}
.rd-time-option:hover, .rd-time-option.rd-time-current{
cursor: pointer;
background-color: #0078D7;
color: #ffffff;
}
.rd-time-option {
color:#9E9B9C;
padding: 5px;
}
.rd-day-concealed {
visibility: hidden;
}
.rd-day-head{
font-weight:normal;
color:#9E9B9C;
font-family: Arial;
font-size: 12px;
padding: 5px 2px;
}
.rd-days-row .rd-day-body:nth-last-child(-n+2){
color: #3498DB;
}
.rd-days-row .rd-day-body.rd-day-next-month:nth-last-child(-n+2){
color: #E1E1E1;
}
.rd-days-row .rd-day-body.rd-day-prev-month:nth-last-child(-n+2){
color: #D2D2D2;
}
.rd-day-prev-month, .rd-day-next-month{
color:#d7d7d7;
}

</css>
    ' Value returns the element's text with XML escaping undone, so the clock path embedded above
    ' reaches the sheet exactly as EmbedImageToSourcePath returned it. The licence comment at the
    ' top of the literal is text too, and it goes out with the rules. .rd-time-selected::before
    ' uses that path as its content image. Where the time block carries .rd-time-only, the whole
    ' selected-time block is hidden, icon included.
    Return strCSS.Value
  End Function
  ''' <summary>
  ''' The base sheet. It comes first in GetCalendarStyles, so any later sheet that sets the same
  ''' property at equal specificity replaces it. GetNewSettingsCSS does that for many of these
  ''' rules. .content-header drops from 17px to 15px and its bottom margin from 20 to 14,
  ''' .holiday-date-box grows from 100 x 20 to 150 x 32, and the tab li loses its 1px white border.
  ''' Rules that GetNewSettingsCSS never names, such as the approver, leave type and pending leave
  ''' (.col-3) styles, come only from here and from the dark theme.
  ''' </summary>
  Public Shared Function GetMainCSS() As String
    ' Base layout. The !important font on * outranks every later font-family that lacks it, rome's
    ' Arial included. .content-body is the fixed scrolling pane (top 60, left 30, right 0, bottom
    ' 10). body.child raises it to 20, and body.manager keeps 60. .holiday-date is an invisible
    ' input stretched over its .holiday-date-box, so a click anywhere on the box opens rome on
    ' that input, while the visible text is the span that onholidaydatechange fills.
    ' #follower-search-list at z-index 1001 lies over .search-input's 10, and the idle white tab
    ' border keeps tabs from resizing on hover.
    Dim strCSS As XElement = <css>
*, *:before, *:after {
box-sizing: border-box;
}
*{
font-family:'Segoe UI' !important;
}
body {
FONT-FAMILY: Segoe UI;
font-size:10pt;
margin:0px;
padding: 0px;
overflow-y: auto;
overflow-x: hidden;
position:relative;
width:100%;
height:100%;
background:#ffffff;
color: #000000;
}
pre {
margin:0px;
padding:0px;
white-space: pre-wrap;
word-wrap: break-word;
display:inline;
}
ul{
list-style:none;
margin:0px;
padding:0px;
}
.sep {
clear: both;
}
.content-container {
display: inline-block;
vertical-align: top;
padding: 20px 20px 20px 20px;
box-sizing: border-box;
width: 100%;
}
.detail-view {
display: none;
}
.detail-view.active {
display: block;
}
.content-header {
font-size: 17px;
font-weight: 600;
margin-bottom: 20px;
display: block;
}
.edit-row {
color: blue;
cursor: pointer;
text-decoration:underline;
}
.edit-row:hover{
color: #00a;
}
.task-header {
padding: 10px;
position: relative;
}
.display-type {
margin: 0px;
min-width: 200px;
float: left;
}
.row {
margin: 0px 0px 5px 0px;
display: block;
}
.row .ltype {
padding: 7px;
border-radius: 0.25em;
width: 100%;
text-align: center;
font-size: 12px;
display: block;
white-space: nowrap;
}
.edit-type {
width: 100%;
}
.edit-type-container {
margin: 0px;
/*border: 1px solid gray;
border-top:0px;
border-image: none;*/
position: relative;
}
.edit-type table {
width: 100%;
font-family: Segoe UI;
font-size: 13px;
border-spacing: 0px;
}
/*.edit-type table td {
border-top-color: rgb(221, 221, 221);
border-top-width: 1px;
border-top-style: solid;
}*/
.edit-type table td {
border-bottom:solid 1px #ddd;
}
.color-picker {
border-radius: 25px;
width: 20px;
height: 20px;
font-size: 14px;
display: inline-block;
}
.cursor-p {
cursor: pointer;
}
.edit-type table td input {
padding: 5px;
border: 1px solid transparent;
border-image: none;
width: 100%;
}
#holidays-table td input[type='text'] {
padding: 5px;
border: 1px solid transparent;
border-image: none;
}
.edit-type table td input[type='text']:focus, #holidays-table td input[type='text']:focus{
border-radius: 5px !important;
border: 1px solid dodgerblue;
border-image: none;
box-shadow: 0px 0px 1px 0px dodgerblue;
}
#color-picker-ddl {
display: none;
position: absolute;
}
#color-picker-ddl ul {
margin: 10px;
padding: 5px 5px 2px;
border-radius: 4px;
border: 1px solid rgba(0, 0, 0, 0.15);
border-image: none;
width: 224px;
background-clip: padding-box;
background-color: rgb(255, 255, 255);
}
#color-picker-ddl li {
list-style: none;
text-align: left;
font-size: 14px;
display: inline;
}
#color-picker-ddl li span {
margin: 0px;
padding: 0px;
width: 20px;
height: 20px;
display: inline-block;
}
.arrow-down {
left: 45%;
top: 92%;
width: 0px;
height: 0px;
border-top-color: rgba(0, 0, 0, 0.25);
border-right-color: transparent;
border-left-color: transparent;
border-top-width: 5px;
border-right-width: 5px;
border-left-width: 5px;
border-top-style: solid;
border-right-style: solid;
border-left-style: solid;
position: absolute;
}
.arrow-left {
width: 0px;
height: 0px;
border-top-color: transparent;
border-right-color: blue;
border-bottom-color: transparent;
border-top-width: 10px;
border-right-width: 10px;
border-bottom-width: 10px;
border-top-style: solid;
border-right-style: solid;
border-bottom-style: solid;
position: absolute;
}
.arrow-right {
left: 96%;
top: 72%;
width: 0px;
height: 0px;
border-top-color: transparent;
border-bottom-color: transparent;
border-left-color: rgba(0, 0, 0, 0.25);
border-top-width: 5px;
border-bottom-width: 5px;
border-left-width: 5px;
border-top-style: solid;
border-bottom-style: solid;
border-left-style: solid;
position: absolute;
}
.buttons {
margin-top: 10px;
float:left;
}
.load {
vertical-align: middle;
display: none;
}
.back {
padding-right: 10px;
vertical-align: middle;
cursor: pointer;
}
.caption{
padding-right:5px;
float:left;
width:140px;
}
#calendarContainer {
    display: none;
  }
.caption-bold {
font-weight:600;
width:auto;
}
.caption-bold-700{
font-weight: 700;
}
.calendar-caption{
width:160px;
}
ul.non-working-days {
display: inline-block;
min-width:143px;
}
ul.non-working-days li {
padding: 1px 20px 1px 3px;
line-height: 15px;
font-size: 11px;
margin-right: 3px;
display: inline-block;
border-radius: 0.28rem;
border: 1px solid rgb(33, 133, 208);
border-image: none;
color: rgb(33, 133, 208);
position:relative;
}
ul.non-working-days > li > img {
padding-right: 3px;
vertical-align: text-top;
top: 6px;
right: 1px;
display: none;
position: absolute;
cursor: pointer;
}
ul.non-working-days li.noborder {
border: 0px;
border-image: none;
padding: 0px;
margin-bottom: 0px;
position: relative;
background-color: rgb(255, 255, 255);
}
ul.non-working-days > li > img {
padding-right: 3px;
vertical-align: text-top;
}
.input-row{
float:left;
clear:left;
margin-bottom:10px;
}
.input-row.active {
border-bottom: 1px solid #1A88CE;
}
.add-non-working-day{
border:none;
width:100px;
}
.non-working-days-box{
display:inline;
border:solid 1px #707070;
padding:4px 2px 6px 4px;
}
.add-non-working-day:focus{
outline: none;
}
.noselect {
-webkit-touch-callout: none; /* iOS Safari */
-webkit-user-select: none; /* Safari */
-moz-user-select: none; /* Old versions of Firefox */
-ms-user-select: none; /* Internet Explorer/Edge */
user-select: none; /* Non-prefixed version, currently
supported by Chrome, Edge, Opera and Firefox */
}
.holidays-container span{
font-size:10pt;
}
.holiday-date{
border: 1px solid #CCC;
cursor: pointer;
height: 100% !important;
left: 0;
margin-bottom: 6px;
opacity: 0;
position: absolute;
top: 0;
width: 100% !important;
}
.holiday-date-box{
position:relative;
width:100px;
height:20px;
}
#holidays-table td{
border-bottom: 1px solid #ddd;
}
#holidays-table input{
border:0px;
}
.col-3{
width:31%;
float:left;
border:solid 1px #ddd;
margin:10px;
padding:10px;
}
.col-3.first{
margin-left:0px;
}
.col-3 span{
padding-bottom:5px;
}
.p-top-10{
padding-top:10px;
}
.p-top-20{
padding-top: 20px;
}
.p-top-30{
padding-top: 30px;
}
.p-left-0{
padding-left: 0px;
}
.p-left-1 {
padding-left: 1px;
}
.p-bottom-10{
padding-bottom: 10px;
}
.b-border, .col-3 .b-border {
border-bottom:1px solid #ddd;
}
.col-3 span.noborder {
border:0px;
}
.col-3 .buttons{
float:right;
}
.col-head{
font-weight:600;
}
.approve-date{
padding-top:10px;
}
.approve-date span{
display:inline-block;
}
.approve-buttons{
border:solid 1px #ddd;
margin-top:10px;
}
.approve-buttons span{
display:inline-block;
border:0px;
width:50%;
text-align:center;
padding:10px;
cursor:pointer;
}
.approve-buttons span.accept:hover {
background-color:#28A745;
color:white;
}
.approve-buttons span.decline:hover {
background-color:#DC3545;
color:white;
}
.col-3 span.col-r {
float:right;
}
.dlt-box{
border-bottom:1px solid #ddd;
padding-top:10px;
padding-bottom:5px;
}
.leave-color{
width:15px;
height:15px;
display:inline-block;
background-color:aquamarine;
border-radius:25px;
vertical-align:bottom;
padding-bottom:0px;
}
#approvers-table{
width:100%;
font-size: 10pt;
}
#approvers-table thead{
font-weight:600;
}
#approvers-table td{
border-bottom:solid 1px #ddd;
}
#approvers-table tbody tr:hover{
cursor:pointer;
}
#approvers-table tbody tr:hover{
background-color:#f7f7f7;
}
#approver-list{
position:relative;
}
.approver-add{
position:absolute;
top:50px;
right:11px;
cursor:pointer;
}
.w-100{
width:100%;
}
.holiday-name{
width:100%;
}
.name-box{
border-bottom:1px solid #ddd;
padding-bottom:5px;
}
.name-box .circle-photo{
margin-right:3px;
vertical-align:text-top;
}
.reason-box{
padding-top:10px;
}
.accept img, .decline img{
padding-right:5px;
vertical-align:text-bottom;
}
.small{
font-size:11px;
color:grey;
}
#not-found{
display:none;
}
.hday-img{
vertical-align:-2px;
}
.hour-img{
width:12px;
height:12px;
vertical-align:-1px;
margin-right:5px;
}
.approver-img{
vertical-align:-4px !important;
margin-right:5px;
border-radius: 50%;
width: 18px;
height: 18px;
}
#au_leavemenu{
font-size:15px !important;
}
#au_leavemenu .popover{
max-width:376px;
}
#au_leavemenu .popover-content{
width:auto;
}
#txtcalendartime{
padding: 5px 0px 5px 4px;
}
.col-3, #approvers-table, #holidays-display-table, #holidays-table,  #holidays-table input[type='text'], #leave-type-table, #leave-type-table input[type='text']{
background-color:#F7F7F7;
}
.col-3, .dlt-box, .name-box, .approve-buttons{
border-color:#B0B0B0;
}
#approvers-table tbody tr:hover{
background-color: #ececec;
}
.border-radius-0{
border-radius:0px;
}
.approver-dname{
padding-right:10px;
}
#holidays-display-table{
font-size:10pt;
clear:both;
}
#holidays-display-table td{
border-bottom:solid 1px #ddd;
}
.back-form{
position:absolute;
top:22px;
cursor:pointer;
z-index:1;
}
body.child .content-header{
padding-left:35px;
}
.tab-container ul{
list-style:none;
border-bottom:2px solid #2F7FCF;
margin-left:30px;
}
.tab-container ul li{
display:inline-block;
padding: 10px;
cursor:pointer;
border:1px solid #ffffff;
border-bottom:0px !important;
}
.tab-container ul li:hover{
border:1px solid #2F7FCF;
}
.tab-container ul li.active{
background-color:#2F7FCF;
border:1px solid #ffffff;
color:white;
font-weight: 600;
}
body.manager .back-form{
top:30px;
}
body.manager .content-header{
padding-left:0px;
padding-top:15px;
}
.input-max-width{
width:500px;
}
#my_settings input[type='text'] {
padding: 5px 28px 5px 4px;
}
#my_settings .caption {
width:auto;
padding-right:10px;
}
.p-top-4{
padding-top:4px;
}
.integrate-calendar{
clear:both;
float:left;
padding: 10px 0px 0px 10px;
position:relative;
}
.group-caption{
position:absolute;
left:15px;
top:-11px;
font-weight: 600;
background-color:#ffffff;
}
.info{
color:#5b5b5b;
padding-top:10px;
padding-bottom:5px;
display:block;
}
.ul-events{
list-style:none;
clear:both;
}
.ul-events li {
display:block;
}
.copy-clipboard{
position:absolute;
top:15px;
right:5px;
cursor:pointer;
}
.tooltip{
background-color:#535353;
color:white;  
position:absolute;
bottom:0px;
left:40%;
padding:10px;
border-top-left-radius:10px;
border-top-right-radius:10px;
display:none;
}
ul.search-user{
padding: 10px 0px 0px 10px;
display:inline-block;
}
ul.search-user li {
margin: 2px;
padding: 2px 25px 5px 10px;
border-radius: 25px;
color: #ffffff;
line-height: 20px;
display: inline-block;
position: relative;
background-color: blueviolet;
}
ul.search-user li .add-tag-input{
color:black;
}
ul.search-user  li.noborder {
border: 0px;
border-image: none;
padding-right: 0px;
position: relative;
background-color: rgb(255, 255, 255);
display:inline-block;
padding:0px;
}
img.close-followers {
top: 11px;
right: 9px;
position: absolute;
cursor: pointer;
}
img.circle-photo {
border-radius: 50%;
width: 20px;
height: 20px;
vertical-align: middle;
}
.search-input{
color: #000000;
position: relative;
z-index: 10;
padding-right: 5px !important;
}
.search-suggestion {
background: none;
padding: 5px 10px;
border: currentColor !important;
border-image: none !important;
width: 90%;
margin-right: 25px;
}
.search-suggestion {
left: 0px;
top: 0px;
color: rgb(204, 204, 204) !important;
position: absolute;
z-index: 0;
}
#follower-search-list{
border: 1px solid rgb(195, 225, 255);
background-color: #FFFFFF;
cursor: text;
height: auto;
max-height: 100px;
overflow-y: auto;
margin: 0;
position: absolute;
z-index: 1001;
border-radius: 0px;
width: 100%;
left:0px;
display:none;
}
.user-list{
cursor:default;
padding:3px 0px;
height:26px;
color: #000000;
}
.user-list:hover, .user-list.active {
background-color: #0078D7;
color: #ffffff !important;
}
.user-name{
padding-top: 0px;
padding-left: 5px;
vertical-align: middle;
display:block;
}
.float-left{
float:left;
}
.float-right{
float:right;
}
.same-line{
clear:none;
}
.ml-5{
margin-left:5px;
}
.pl-20{
padding-left:20px;
}
.pr-20{
padding-right:20px;
}
.tab-container{
position:fixed;
left:30px;
right:20px;
}
.content-body{
top: 60px;
position: fixed;
right: 0px;
left: 30px;
bottom: 10px;
overflow-y: auto;
}
body.child .content-body{
/*position:static;*/
top:20px;
}
body.manager .content-body{
position:fixed;
top: 60px;
}
.caption-200{
width:200px !important;
}
.sep-line{
border-top:solid 1px #333;
height:10px;
width:650px;
clear:left;
float:left;
}
.sep-line2{
border-top:solid 1px #333;
height:10px;
width:650px;

}
					 </css>
    ' Some selectors are written more than once, and the cascade settles them by order.
    ' #approvers-table tbody tr:hover gets #f7f7f7 and later #ececec, so a hovered approver row
    ' shows #ececec. The two .search-suggestion blocks merge: the first gives size, padding and
    ' border, and the second gives position, colour and z-index. Value also carries the tabs
    ' before the closing tag, which CSS ignores.
    Return strCSS.Value
  End Function
  ''' <summary>
  ''' The sizes here are in rem. The track is 3rem by 1.3rem, and the thumb moves from left -0.05rem
  ''' to 1.8rem when checked. GetNewSettingsCSS adds px rules for the same selectors later at equal
  ''' specificity, so on this page the switch measures 34 x 18 with the thumb at 2 and 18. A
  ''' property set only here still applies, such as the thumb's 0.3s transition on left, which
  ''' animates the move between those two px positions. The indeterminate state shows its mark at
  ''' full opacity, just as the checked state does.
  ''' </summary>
  Public Shared Function GetToggleCheckboxCSS() As String
    ' The real input lies over its label at opacity 0 and z-index 3, so clicks land on the input,
    ' and the :before and :after of the following .box or label draw the box and the mark from its
    ' state through ~. The label must therefore come after the input. The rem sizes here are
    ' overridden by the px switch in GetNewSettingsCSS, which is joined later.
    Dim strCSS As XElement = <css>
.ui.checkbox {
position: relative;
display: inline-block;
-webkit-backface-visibility: hidden;
backface-visibility: hidden;
outline: none;
vertical-align: baseline;
font-style: normal;
min-height: 17px;
line-height: 17px;
min-width: 17px;
}
.ui.checkbox input[type="checkbox"],
.ui.checkbox input[type="radio"] {
cursor: pointer;
position: absolute;
top: 0px;
left: 0px;
opacity: 0 !important;
outline: none;
z-index: 3;
width: 17px;
height: 17px;
}
.ui.checkbox .box,
.ui.checkbox label {
cursor: auto;
position: relative;
display: block;
padding-left: 1.85714em;
outline: none;
}
.ui.checkbox .box:before,
.ui.checkbox label:before {
position: absolute;
top: 0px;
left: 0px;
width: 17px;
height: 17px;
content: '';
background: #FFFFFF;
border-radius: 0.21428571rem;
transition: border 0.1s ease, opacity 0.1s ease, transform 0.1s ease, box-shadow 0.1s ease;
border: 1px solid #D4D4D5;
}
.ui.checkbox .box:after,
.ui.checkbox label:after {
position: absolute;
font-size: 14px;
top: 0px;
left: 0px;
width: 17px;
height: 17px;
text-align: center;
opacity: 0;
color: rgba(0, 0, 0, 0.87);
transition: border 0.1s ease, opacity 0.1s ease, transform 0.1s ease, box-shadow 0.1s ease;
}
.ui.checkbox label,
.ui.checkbox + label {
color: rgba(0, 0, 0, 0.87);
transition: color 0.1s ease;
}
.ui.checkbox + label {
vertical-align: middle;
}
.ui.checkbox .box:hover::before,
.ui.checkbox label:hover::before {
background: #FFFFFF;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox label:hover,
.ui.checkbox + label:hover {
color: rgba(0, 0, 0, 0.8);
}
.ui.checkbox .box:active::before,
.ui.checkbox label:active::before {
background: #F9FAFB;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox .box:active::after,
.ui.checkbox label:active::after {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:active ~ label {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:focus ~ .box:before,
.ui.checkbox input:focus ~ label:before {
background: #FFFFFF;
border-color: #96C8DA;
}
.ui.checkbox input:focus ~ .box:after,
.ui.checkbox input:focus ~ label:after {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:focus ~ label {
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:checked ~ .box:before,
.ui.checkbox input:checked ~ label:before {
background: #FFFFFF;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox input:checked ~ .box:after,
.ui.checkbox input:checked ~ label:after {
opacity: 1;
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:not([type=radio]):indeterminate ~ .box:before,
.ui.checkbox input:not([type=radio]):indeterminate ~ label:before {
background: #FFFFFF;
border-color: rgba(34, 36, 38, 0.35);
}
.ui.checkbox input:not([type=radio]):indeterminate ~ .box:after,
.ui.checkbox input:not([type=radio]):indeterminate ~ label:after {
opacity: 1;
color: rgba(0, 0, 0, 0.95);
}
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ .box:before,
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ label:before,
.ui.checkbox input:checked:focus ~ .box:before,
.ui.checkbox input:checked:focus ~ label:before {
background: #FFFFFF;
border-color: #96C8DA;
}
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ .box:after,
.ui.checkbox input:not([type=radio]):indeterminate:focus ~ label:after,
.ui.checkbox input:checked:focus ~ .box:after,
.ui.checkbox input:checked:focus ~ label:after {
color: rgba(0, 0, 0, 0.95);
}
.ui.read-only.checkbox,
.ui.read-only.checkbox label {
cursor: default;
}
.ui.checkbox input[disabled],
.ui.disabled.checkbox .box:after,
.ui.disabled.checkbox label,
.ui.checkbox input[disabled] ~ .box:after,
.ui.checkbox input[disabled] ~ label {
cursor: default !important;
/*opacity: 0.5;*/
color: #000000;
}
.ui.checkbox input.hidden {
z-index: -1;
}
.ui.checkbox input.hidden + label {
cursor: pointer;
-webkit-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
.ui.toggle.checkbox {
min-height: 1.3rem;
}
.ui.toggle.checkbox input {
width: 3.3rem;
height: 1.3rem;
}
.ui.toggle.checkbox .box,
.ui.toggle.checkbox label {
min-height: 1.3rem;
padding-left: 4rem;
color: rgba(0, 0, 0, 0.87);
}
.ui.toggle.checkbox label {
padding-top: 0.15em;
}
.ui.toggle.checkbox .box:before,
.ui.toggle.checkbox label:before {
display: block;
position: absolute;
content: '';
z-index: 1;
transform: none;
border: none;
top: 0rem;
background: rgba(0, 0, 0, 0.05);
box-shadow: none;
width: 3rem;
height: 1.3rem;
border-radius: 500rem;
}
.ui.toggle.checkbox .box:after,
.ui.toggle.checkbox label:after {
background-color: #FFFFFF;
position: absolute;
content: '' !important;
opacity: 1;
z-index: 2;
border: none;
box-shadow: 0px 1px 2px 0 rgba(34, 36, 38, 0.15), 0px 0px 0px 1px rgba(34, 36, 38, 0.15) inset;
width: 1.3rem;
height: 1.3rem;
top: 0rem;
left: 0em;
border-radius: 500rem;
transition: background 0.3s ease, left 0.3s ease;
}
.ui.toggle.checkbox input ~ .box:after,
.ui.toggle.checkbox input ~ label:after {
left: -0.05rem;
box-shadow: 0px 1px 2px 0 rgba(34, 36, 38, 0.15), 0px 0px 0px 1px rgba(34, 36, 38, 0.15) inset;
}
.ui.toggle.checkbox input:focus ~ .box:before,
.ui.toggle.checkbox input:focus ~ label:before {
background-color: rgba(0, 0, 0, 0.15);
border: none;
}
.calendar-detail-view .ui.toggle.checkbox .box:hover::before,
.calendar-detail-view .ui.toggle.checkbox label:hover::before {
background-color: rgba(0, 0, 0, 0.15);
border: none;
}
.ui.toggle.checkbox input:checked ~ .box,
.ui.toggle.checkbox input:checked ~ label {
color: rgba(0, 0, 0, 0.95) !important;
}
.ui.toggle.checkbox input:checked ~ .box:before,
.ui.toggle.checkbox input:checked ~ label:before {
background-color: #2185D0 !important;
}
.ui.toggle.checkbox input:checked ~ .box:after,
.ui.toggle.checkbox input:checked ~ label:after {
left: 1.8rem;
box-shadow: 0px 1px 2px 0 rgba(34, 36, 38, 0.15), 0px 0px 0px 1px rgba(34, 36, 38, 0.15) inset;
}
/*.ui.toggle.checkbox input:focus:checked ~ .box,
.ui.toggle.checkbox input:focus:checked ~ label {
color: rgba(0, 0, 0, 0.95) !important;
}
.ui.toggle.checkbox input:focus:checked ~ .box:before,
.ui.toggle.checkbox input:focus:checked ~ label:before {
background-color: #0d71bb !important;
}*/
           </css>
    ' The checked track carries !important twice: #2185D0 here and #1A88CE in GetNewSettingsCSS,
    ' both on the same selectors. Between two !important declarations of equal specificity the
    ' later one wins, so the switch shows #1A88CE when on. A new colour must also be !important
    ' and come later, or else win on specificity. The commented block at the end of the literal
    ' goes out as a CSS comment and styles nothing.
    Return strCSS.Value
  End Function
  ''' <summary>
  ''' Worked sizes. The switch track is 34 x 18 at top 1, and the 14px thumb at top 3 leaves 2px
  ''' above and below. The thumb sits at left 2 when off and left 18 when on, and 18 + 14 = 32
  ''' leaves the same 2px at the right end. The label's padding-left of 46 is the 34px track plus a
  ''' 12px gap. Each tab li has margin-bottom -1px, which lays its 2px underline over the ul's 1px
  ''' rule, and a transparent 2px underline on idle and hover tabs keeps every tab one height. Pills
  ''' and week toggles are 30px tall with a 28px line (30 less two 1px borders), so the 16px box
  ''' before an event label sits at (28 - 16) / 2 = 6. Field boxes are 32px outside and 30px inside,
  ''' matching the 30px inputs they hold. The Every Year box uses margin-top 8 = (32 - 16) / 2. In a
  ''' department chip the 24px line centres the 14px mark at 5 and the 12px remove cross at 6. The
  ''' add-pill plus centres both bars at 14 of 28 and at 5.5 of 11.
  ''' </summary>
  Private Shared Function GetNewSettingsCSS() As String
    'Option B of the redesigned Calendar Settings page: CSS only, over the markup
    'that is already there. The icons are drawn as SVG background images.
    Dim strCSS As XElement = <css>
/* ============================================================
   Calendar Settings - Option B
   ============================================================ */

/* ---------- back arrow: the Leave Management chevron, drawn ---------- */
.back-form{
width:20px;
height:20px;
}
.back-form s{
display:block;
width:11px;
height:11px;
margin:4px 0px 0px 3px;
border-left:2px solid #6b7078;
border-bottom:2px solid #6b7078;
-ms-transform:rotate(45deg);
-webkit-transform:rotate(45deg);
transform:rotate(45deg);
}
.back-form:hover s{
border-color:#2F7FCF;
}

/* ---------- tab strip: the filled blue box becomes an underline ---------- */
.tab-container ul{
border-bottom:1px solid #e4e7ec;
}
.tab-container ul li{
padding:9px 2px;
margin:0px 22px -1px 0px;
color:#6b7079;
font-size:13px;
border:0px !important;
border-bottom:2px solid transparent !important;
}
.tab-container ul li:hover{
color:#222222;
border:0px !important;
border-bottom:2px solid transparent !important;
}
.tab-container ul li.active, .tab-container ul li.active:hover{
background-color:transparent;
color:#1a6fc4;
font-weight:600;
border:0px !important;
border-bottom:2px solid #1A88CE !important;
}

/* ---------- pane header: the title on the left, its pills on the right ---------- */
.st-wrap{
max-width:680px;
}
.content-header{
font-size:15px;
margin-bottom:14px;
overflow:hidden;
}
.content-header .htitle{
float:left;
line-height:34px;
}
.content-header .h-action{
float:right;
}
/* .buttons is the scope GetNewButtonCSS skins, so Save and Cancel keep the shared
   pill; GetMainCSS floats it left with a top margin for the old layout */
.content-header .buttons{
float:right;
margin-top:0px;
}
.content-header .buttons .btn{
margin-left:8px;
}
.content-header .buttons .load{
margin-right:2px;
}
.mgmt-btn{
display:inline-block;
padding:7px 18px;
border:1px solid transparent;
border-radius:16px;
font-size:12px;
font-weight:400;
line-height:1.5;
text-align:center;
white-space:nowrap;
cursor:pointer;
}
.mgmt-btn.ghost{
background-color:#f4f5f8;
border-color:#e2e4ea;
color:#6b7079;
}
.mgmt-btn.ghost:hover{
border-color:#1A88CE;
color:#3b4049;
}
/* a 12px mark on the 18px line: top plus (18 - 12) / 2. vertical-align:middle
   would sit it a pixel and a half below the text centre */
.mgmt-btn i{
display:inline-block;
width:12px;
height:12px;
margin:3px 6px 0px -3px;
vertical-align:top;
background-repeat:no-repeat;
background-position:center center;
}

/* ---------- section cards ---------- */
.st-card{
margin-bottom:14px;
padding:14px 16px 16px;
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#fbfbfc;
}
.card-h{
font-size:13px;
font-weight:600;
line-height:18px;
margin:0px 0px 14px;
}
.card-h i{
display:inline-block;
width:16px;
height:16px;
margin:1px 9px 0px 0px;
vertical-align:top;
background-repeat:no-repeat;
background-position:center center;
}
.acap{
display:block;
margin-bottom:7px;
font-size:11px;
line-height:14px;
letter-spacing:0.5px;
text-transform:uppercase;
color:#8a8f98;
}
/* runs out to the card's edges, through its 16px side padding */
.card-sep{
height:1px;
margin:14px -16px;
background-color:#eceef2;
overflow:hidden;
}
.kv{
overflow:hidden;
padding:4px 0px;
}
.kv.kv-flush{
padding:0px;
}
.kv-k{
float:left;
width:210px;
line-height:32px;
color:#6b7079;
}
.kv-v{
display:block;
overflow:hidden;
min-height:32px;
line-height:32px;
}
.kv-v.val{
font-weight:600;
}

/* ============================================================
   Settings tab
   ============================================================ */
/* the iCal address: a read-only box with the copy button attached to its end,
   instead of a 22px bitmap drawn over the last characters of the address */
.ical{
white-space:nowrap;
}
.ical-field{
position:relative;
display:inline-block;
width:440px;
max-width:72%;
height:32px;
padding-right:33px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#f0f2f5;
vertical-align:top;
}
#my_settings .ical-field input[type='text']{
width:100%;
height:30px;
padding:0px 10px;
border:0px;
background-color:transparent;
color:#4a4f58;
font-size:12.5px;
text-overflow:ellipsis;
}
.ical-copy{
position:absolute;
right:0px;
top:0px;
width:32px;
height:30px;
border-left:1px solid #e1e4ea;
border-radius:0px 5px 5px 0px;
background-repeat:no-repeat;
background-position:center center;
cursor:pointer;
}
.ical-copy:hover{
background-color:#eaf3fb;
}
.btn-reset{
display:inline-block;
height:32px;
line-height:30px;
margin-left:8px;
padding:0px 14px 0px 11px;
border:1px solid #d7dbe2;
border-radius:16px;
font-size:12px;
color:#5b616b;
white-space:nowrap;
vertical-align:top;
cursor:pointer;
}
.btn-reset i{
display:inline-block;
width:13px;
height:13px;
margin:8px 6px 0px 0px;
vertical-align:top;
background-repeat:no-repeat;
background-position:center center;
}
.btn-reset:hover{
border-color:#1A88CE;
color:#1a6fc4;
}
#my_settings .info{
padding:8px 0px 0px;
font-size:12px;
line-height:1.6;
color:#8a8f98;
}

/* the four events: CSS only over the existing li, input + label, so chktask and
   friends keep their ids and loadicalsettings / savemysettings are untouched */
.ul-events{
margin:0px 0px -6px;
padding:0px;
}
.ul-events li{
position:relative;
display:inline-block;
margin:0px 6px 6px 0px;
}
.ul-events input{
position:absolute;
left:0px;
top:0px;
margin:0px;
opacity:0;
}
.ul-events label{
display:inline-block;
height:30px;
line-height:28px;
padding:0px 13px 0px 9px;
border:1px solid #d7dbe2;
border-radius:15px;
background-color:#ffffff;
color:#4a4f58;
font-size:12.5px;
white-space:nowrap;
cursor:pointer;
}
.ul-events label:before{
content:"";
display:inline-block;
width:16px;
height:16px;
margin:6px 8px 0px 0px;
vertical-align:top;
border:1px solid #b9bfc9;
border-radius:4px;
background-color:#ffffff;
background-repeat:no-repeat;
background-position:center center;
}
.ul-events label:hover{
border-color:#b9bfc9;
}
.ul-events input:checked + label{
border-color:#1A88CE;
background-color:#eaf3fb;
color:#1a6fc4;
}
.ul-events input:checked + label:before{
border-color:#1A88CE;
background-color:#1A88CE;
}

/* ---------- the switch: 34 x 18, over the existing Semantic UI toggle ---------- */
.ui.toggle.checkbox{
min-height:20px;
}
.ui.toggle.checkbox input{
width:34px;
height:20px;
}
.ui.toggle.checkbox .box, .ui.toggle.checkbox label{
min-height:20px;
padding-top:0px;
padding-left:46px;
line-height:20px;
font-size:13px;
}
.ui.toggle.checkbox .box:before, .ui.toggle.checkbox label:before{
top:1px;
width:34px;
height:18px;
border-radius:9px;
background:#c9ced6;
}
.ui.toggle.checkbox .box:after, .ui.toggle.checkbox label:after{
top:3px;
width:14px;
height:14px;
border-radius:50%;
}
.ui.toggle.checkbox input ~ .box:after, .ui.toggle.checkbox input ~ label:after{
left:2px;
box-shadow:0px 1px 2px rgba(0,0,0,0.25);
}
.ui.toggle.checkbox input:focus ~ .box:before, .ui.toggle.checkbox input:focus ~ label:before{
background-color:#c9ced6;
}
.calendar-detail-view .ui.toggle.checkbox .box:hover::before,
.calendar-detail-view .ui.toggle.checkbox label:hover::before{
background-color:#b9bfc9;
}
.ui.toggle.checkbox input:checked ~ .box:before, .ui.toggle.checkbox input:checked ~ label:before{
background-color:#1A88CE !important;
}
.ui.toggle.checkbox input:checked ~ .box:after, .ui.toggle.checkbox input:checked ~ label:after{
left:18px;
box-shadow:0px 1px 2px rgba(0,0,0,0.25);
}
/* the saved view's switch only reports; Edit is where it changes */
.ui.toggle.checkbox input[disabled] ~ label:before{
opacity:0.6;
}

/* ---------- applicable departments: one boxed field of chips ---------- */
#row-departments .dep-cap{
display:block;
margin-bottom:7px;
font-size:12px;
line-height:16px;
color:#8a8f98;
}
/* onfocusctrl puts .active on the ul's parent, which is this box, so the focus
   ring needs no script of its own */
.dep-box{
min-height:40px;
padding:6px 8px 1px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#ffffff;
cursor:text;
}
.dep-box:hover{
border-color:#b9bfc9;
}
.dep-box.active, .dep-box.active:hover{
border-color:#1A88CE;
box-shadow:0px 0px 0px 2px rgba(26,136,206,0.18);
}
#row-departments ul.search-user{
display:block;
padding:0px;
}
#row-departments ul.search-user li{
height:26px;
line-height:24px;
margin:0px 6px 5px 0px;
padding:0px 10px 0px 6px;
border:1px solid #e2e5ea;
border-radius:13px;
background-color:#f1f3f6;
color:#3b4049;
font-size:12px;
vertical-align:top;
}
/* scoped to the chip li: the suggestion list is a div inside the input's li as well,
   and a bare "li div" handed it - and every row in it - the chip's department mark */
#row-departments ul.search-user li.assignee-margin-right div{
white-space:nowrap;
}
/* every chip here is a department, so every chip gets the square department mark */
#row-departments ul.search-user li.assignee-margin-right div:before{
content:"";
display:inline-block;
width:14px;
height:14px;
margin:5px 6px 0px 0px;
vertical-align:top;
border-radius:3px;
background-color:#1A88CE;
background-repeat:no-repeat;
background-position:center center;
}
#row-departments ul.search-user li .x{
position:relative;
display:inline-block;
width:12px;
height:12px;
margin:6px 0px 0px 8px;
vertical-align:top;
opacity:0.45;
cursor:pointer;
}
#row-departments ul.search-user li .x:hover{
opacity:1;
}
#row-departments ul.search-user li .x:before, #row-departments ul.search-user li .x:after{
content:"";
position:absolute;
left:1px;
top:5px;
width:10px;
height:2px;
background-color:#6b7079;
}
#row-departments ul.search-user li .x:before{
-ms-transform:rotate(45deg);
-webkit-transform:rotate(45deg);
transform:rotate(45deg);
}
#row-departments ul.search-user li .x:after{
-ms-transform:rotate(-45deg);
-webkit-transform:rotate(-45deg);
transform:rotate(-45deg);
}
#row-departments ul.search-user li.noborder{
height:auto;
line-height:normal;
margin:0px;
padding:0px;
border:0px;
border-radius:0px;
background-color:transparent;
}
#row-departments ul.search-user input.search-input, #row-departments ul.search-user input.search-suggestion{
width:180px;
height:26px;
padding:0px 2px !important;
border:0px;
background-color:transparent;
font-size:12.5px;
}
#follower-search-list{
width:280px;
max-height:180px;
margin-top:4px;
padding:4px;
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#ffffff;
box-shadow:0px 6px 18px rgba(0,0,0,0.10);
}
#follower-search-list .user-list{
position:relative;
height:32px;
padding:0px 12px 0px 36px;
border-radius:6px;
line-height:32px;
color:#1e1e1e;
}
#follower-search-list .user-list:before{
content:"";
position:absolute;
left:6px;
top:5px;
width:22px;
height:22px;
border-radius:5px;
background-color:#1A88CE;
background-repeat:no-repeat;
background-position:center center;
}
#follower-search-list .user-name{
display:block;
padding:0px;
overflow:hidden;
white-space:nowrap;
text-overflow:ellipsis;
font-size:12.5px;
}
#follower-search-list .user-list:hover{
background-color:#f3f5f8;
color:#1e1e1e !important;
}
#follower-search-list .user-list.active{
background-color:#eaf3fb;
color:#1e1e1e !important;
}

/* ---------- selects: Month Calendar and the maintenance period ---------- */
select.sel-box{
height:32px;
min-width:150px;
padding:0px 30px 0px 10px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#ffffff;
background-repeat:no-repeat;
background-position:right 11px center;
font-size:12.5px;
-webkit-appearance:none;
-moz-appearance:none;
appearance:none;
vertical-align:top;
cursor:pointer;
}
/* IE's own arrow, so the drawn chevron is the only one */
select.sel-box::-ms-expand{
display:none;
}
select.sel-box:hover{
border-color:#1A88CE;
}

/* the Saved / Copied to clipboard note */
#tooltip.tooltip{
bottom:16px;
padding:5px 14px;
border-radius:14px;
background-color:#2b2f36;
color:#ffffff;
font-size:12px;
white-space:nowrap;
box-shadow:0px 4px 12px rgba(0,0,0,0.18);
}

/* ============================================================
   Admin tab - saved view
   ============================================================ */
#non-working-days .utag{
display:inline-block;
height:26px;
line-height:24px;
margin:3px 6px 0px 0px;
padding:0px 10px;
border:1px solid #e2e5ea;
border-radius:13px;
background-color:#f1f3f6;
color:#3b4049;
font-size:12px;
vertical-align:top;
}
/* holidays as date tiles, two to a row: blue repeats every year, amber is one
   year only - today the only sign of a one-off is the extra year in the date */
.hd-grid{
overflow:hidden;
margin:0px -12px -12px 0px;
}
.hd-item{
float:left;
width:50%;
padding:0px 12px 12px 0px;
}
.hd-in{
overflow:hidden;
}
.hd-tile{
float:left;
width:40px;
height:40px;
margin-right:11px;
border-radius:8px;
text-align:center;
background-color:#eaf3fb;
color:#1a6fc4;
}
.hd-tile.once{
background-color:#fdf1e2;
color:#b36b00;
}
.hd-tile .hd-m{
display:block;
padding-top:5px;
font-size:9.5px;
line-height:12px;
letter-spacing:0.6px;
text-transform:uppercase;
font-weight:600;
}
.hd-tile .hd-d{
display:block;
font-size:15px;
line-height:19px;
font-weight:600;
}
.hd-nm{
display:block;
padding-top:2px;
font-size:13px;
font-weight:600;
line-height:18px;
white-space:nowrap;
overflow:hidden;
text-overflow:ellipsis;
}
.hd-sub{
display:block;
font-size:11.5px;
line-height:16px;
color:#8a8f98;
white-space:nowrap;
}
.hd-sub.every:before{
content:"";
display:inline-block;
width:11px;
height:11px;
margin:2.5px 4px 0px 0px;
vertical-align:top;
background-repeat:no-repeat;
background-position:center center;
}

/* ============================================================
   Admin tab - edit form
   ============================================================ */
/* office start time: a field box with a drawn clock; rome's picker still opens
   from the input inside it */
.tm-field{
display:inline-block;
width:150px;
height:32px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#ffffff;
background-repeat:no-repeat;
background-position:right 9px center;
vertical-align:top;
line-height:normal;
}
.tm-field:hover{
border-color:#b9bfc9;
}
#txtcalendartime{
width:100%;
height:30px;
padding:0px 32px 0px 10px;
border:0px;
background-color:transparent;
color:inherit;
font-size:13px;
}
/* non working days: the whole week as seven toggles, checkbox + label */
ul.wk{
margin:0px;
padding:0px;
line-height:normal;
}
ul.wk li{
position:relative;
display:inline-block;
margin:1px 5px 5px 0px;
}
ul.wk input{
position:absolute;
left:0px;
top:0px;
margin:0px;
opacity:0;
}
ul.wk label{
display:inline-block;
width:46px;
height:30px;
line-height:28px;
text-align:center;
border:1px solid #d7dbe2;
border-radius:15px;
background-color:#ffffff;
color:#4a4f58;
font-size:12px;
cursor:pointer;
}
ul.wk label:hover{
border-color:#b9bfc9;
}
ul.wk input:checked + label{
background-color:#1A88CE;
border-color:#1A88CE;
color:#ffffff;
font-weight:600;
}
/* a holiday row: addholidayrow writes Delete, Every Year, the date and then the
   name - the first two are right floats, the date a left float, and the name is
   the block that takes whatever width is left */
.hl-row{
margin-bottom:8px;
overflow:hidden;
}
.holiday-date-box{
position:relative;
float:left;
width:150px;
height:32px;
margin-right:8px;
padding:0px 30px 0px 10px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#ffffff;
background-repeat:no-repeat;
background-position:right 9px center;
line-height:30px;
white-space:nowrap;
overflow:hidden;
cursor:pointer;
}
.holiday-date-box:hover{
border-color:#1A88CE;
}
.holiday-date-box span{
font-size:12.5px;
}
.hl-name{
height:32px;
padding:0px 10px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#ffffff;
overflow:hidden;
}
.hl-name:hover{
border-color:#b9bfc9;
}
.hl-name.focus, .hl-name.focus:hover{
border-color:#1A88CE;
box-shadow:0px 0px 0px 2px rgba(26,136,206,0.18);
}
.hl-name input.holiday-name{
width:100%;
height:30px;
padding:0px;
border:0px;
background-color:transparent;
color:inherit;
font-size:13px;
outline:none;
}
.hl-every{
position:relative;
float:right;
margin-left:12px;
line-height:32px;
font-size:12.5px;
color:#5b616b;
white-space:nowrap;
cursor:pointer;
}
.hl-every input{
position:absolute;
left:0px;
top:0px;
margin:0px;
opacity:0;
}
.hl-every span:before{
content:"";
display:inline-block;
width:16px;
height:16px;
margin:8px 7px 0px 0px;
vertical-align:top;
border:1px solid #b9bfc9;
border-radius:4px;
background-color:#ffffff;
background-repeat:no-repeat;
background-position:center center;
}
.hl-every input:checked + span:before{
border-color:#1A88CE;
background-color:#1A88CE;
}
/* Delete is always there, in its own 32px box - hiding it until hover is what
   makes a form read as a read-only list */
.hl-del{
float:right;
width:32px;
height:32px;
margin-left:6px;
border:1px solid transparent;
border-radius:6px;
background-repeat:no-repeat;
background-position:center center;
cursor:pointer;
}
.hl-del:hover{
background-color:#fdf1f2;
border-color:#f0d2d6;
}
/* the dashed Add pill; its plus is drawn, because a typed one rides high beside
   the text */
.add-pill{
display:inline-block;
height:30px;
margin-top:2px;
padding:0px 14px;
border:1px dashed #cfd4dc;
border-radius:15px;
color:#7c828c;
font-size:12.5px;
line-height:28px;
cursor:pointer;
}
.add-pill:hover{
border-color:#1A88CE;
color:#1a6fc4;
}
.add-pill .plus{
position:relative;
display:inline-block;
width:11px;
height:28px;
margin-right:8px;
vertical-align:top;
}
.add-pill .plus:before, .add-pill .plus:after{
content:"";
position:absolute;
background-color:#7c828c;
}
.add-pill .plus:before{
left:0px;
top:13px;
width:11px;
height:1.5px;
}
.add-pill .plus:after{
left:4.75px;
top:8px;
width:1.5px;
height:12px;
}
.add-pill:hover .plus:before, .add-pill:hover .plus:after{
background-color:#1a6fc4;
}
</css>
    ' The icon rules are appended after this sheet and set only background-image, so each icon
    ' keeps the repeat, position and background-color set here. For example, a checked event box
    ' gets #1A88CE from .ul-events input:checked + label:before, with the white tick from the icon
    ' sheet on top. Layout figures: .hd-grid pulls 12px out at the right and bottom, and each
    ' .hd-item's 12px padding gives it back, so two 50% tiles fill a row edge to edge. .kv-k
    ' floats 210px wide and .kv-v takes the rest. .card-sep's -16px side margins cancel .st-card's
    ' 16px side padding.
    Return strCSS.Value & vbCrLf & GetNewSettingsIconCSS()
  End Function
  ''' <summary>
  ''' Plain strings rather than an XML literal, because the SVG markup carries raw &lt; and &gt;
  ''' that a literal would try to parse as elements. Each colour state is a full separate image. A
  ''' data-URL background is drawn on its own and takes no colour from the page, so a hover or
  ''' dark-theme colour needs another copy with the same markup, size, box and stroke. Keep the
  ''' copies in step, or the icon shifts on hover. Icons with no body.dark-theme line here keep one
  ''' colour in both themes: the white tick, the department and suggestion marks, the every-year
  ''' flag, the clock, the calendar, the select arrow and the idle trash, copy and reset marks.
  ''' Every rule here sets only background-image. Size, repeat and position come from
  ''' GetNewSettingsCSS, so each selector must match an element that sheet already sizes.
  ''' </summary>
  Private Shared Function GetNewSettingsIconCSS() As String
    'The icons of the redesigned page, each an SVG drawn as a background image.
    Dim sb As New Text.StringBuilder
    ' size is the drawn px and box is the viewBox, so 16 over 18 draws this 18-unit artwork at
    ' about 0.89 scale, and the 1.5 stroke lands near 1.33px. The four card heading icons share
    ' 16, 18 and 1.5 so they read at one weight. The department and suggestion marks use 9 and 13
    ' over 18: half scale in the 14px chip square, about 0.72 in the 22px suggestion square.
    sb.AppendLine(".card-h i.ico-integrate{background-image:" & SettingsIcon("<rect x='2.6' y='3.6' width='12.8' height='11.8' rx='2'/><path d='M2.6 7.4h12.8M6 2.2v2.8M12 2.2v2.8'/><path d='M6.4 11.2l1.8 1.8 3.4-3.6'/>", "#1A88CE", 16, 18, "1.5") & ";}")
    ' An icon rule supplies only the image. The 16px square comes from .card-h i in
    ' GetNewSettingsCSS, so an i.ico-leave outside a .card-h would get the image but no width or
    ' height, and nothing would show. The markup is two open paths, and the fill='none' that
    ' SettingsIcon writes keeps them as outlines.
    sb.AppendLine(".card-h i.ico-leave{background-image:" & SettingsIcon("<path d='M2.4 8.4a6.6 6.6 0 0 1 13.2 0z'/><path d='M9 8.4v5.4a1.6 1.6 0 0 1-3.2 0'/>", "#1A88CE", 16, 18, "1.5") & ";}")
    ' AppendLine writes the rule and then a line break. The & joins give a rule of the form
    ' .card-h i.ico-maint{background-image:url("data:image/svg+xml;charset=utf-8,...");}. The
    ' double quotes come from EncodeSvgUrl, while the markup's own attributes stay in single
    ' quotes, so the two kinds of quote nest and nothing needs escaping.
    sb.AppendLine(".card-h i.ico-maint{background-image:" & SettingsIcon("<rect x='2.4' y='3' width='13.2' height='3.6' rx='1'/><path d='M3.6 6.6v7.2a1.4 1.4 0 0 0 1.4 1.4h8a1.4 1.4 0 0 0 1.4-1.4V6.6M7.2 9.6h3.6'/>", "#1A88CE", 16, 18, "1.5") & ";}")
    ' The star is a single closed path ending in z. With the round stroke-linejoin from
    ' SettingsIcon, its ten corners come out rounded. A short form such as 4.6.5 is SVG path
    ' syntax for the two numbers 4.6 and .5 written with no separator.
    sb.AppendLine(".card-h i.ico-holiday{background-image:" & SettingsIcon("<path d='M9 2.2l2 4.3 4.6.5-3.4 3.1 1 4.6L9 12.4l-4.2 2.3 1-4.6L2.4 7l4.6-.5z'/>", "#1A88CE", 16, 18, "1.5") & ";}")
    ' The copy button is 32 x 30. The field's 33px right padding is those 32px plus the button's
    ' 1px left border, 30 is the field's 32 less its two borders, and the button's 5px corner is
    ' the field's 6 less one border. The 15px glyph is centred in it.
    sb.AppendLine(".ical-copy{background-image:" & SettingsIcon("<rect x='5.2' y='5.2' width='8.6' height='8.6' rx='1.6'/><path d='M10.6 3.2H4.4a1.2 1.2 0 0 0-1.2 1.2v6.2'/>", "#8a8f98", 15, 16, "1.3") & ";}")
    ' Uses the same markup, 15px size, 16-unit box and 1.3 stroke as the idle rule just above, so
    ' only the colour changes on hover. The light blue behind the glyph comes from
    ' .ical-copy:hover in GetNewSettingsCSS. background-color and background-image are separate
    ' properties, so that rule and this one combine rather than replace each other, giving a
    ' #1A88CE glyph on #eaf3fb.
    sb.AppendLine(".ical-copy:hover{background-image:" & SettingsIcon("<rect x='5.2' y='5.2' width='8.6' height='8.6' rx='1.6'/><path d='M10.6 3.2H4.4a1.2 1.2 0 0 0-1.2 1.2v6.2'/>", "#1A88CE", 15, 16, "1.3") & ";}")
    ' The 13px reset mark sits 8px down the 30px inner line, about (30 - 13) / 2.
    sb.AppendLine(".btn-reset i{background-image:" & SettingsIcon("<path d='M11.6 7a4.6 4.6 0 1 1-1.35-3.25'/><path d='M10.6 1.4v2.8H7.8'/>", "#8a8f98", 13, 14, "1.4") & ";}")
    ' The selector hovers the whole .btn-reset pill and recolours the i inside it. The mark
    ' therefore turns blue along with the pill's border and text wherever the pointer is on the
    ' pill, not only over the mark. The glyph is #1A88CE, while the hovered text is #1a6fc4 from
    ' GetNewSettingsCSS, so the two blues are close but not identical.
    sb.AppendLine(".btn-reset:hover i{background-image:" & SettingsIcon("<path d='M11.6 7a4.6 4.6 0 1 1-1.35-3.25'/><path d='M10.6 1.4v2.8H7.8'/>", "#1A88CE", 13, 14, "1.4") & ";}")
    ' 12 over 12 draws at 1:1 in the 12px slot that .mgmt-btn i sets.
    sb.AppendLine(".mgmt-btn i.ico-pen{background-image:" & SettingsIcon("<path d='M2 10l.5-2.4L8 2.1a1.1 1.1 0 0 1 1.6 0l.3.3a1.1 1.1 0 0 1 0 1.6L4.4 9.5z'/>", "#6b7079", 12, 12, "1.2") & ";}")
    ' Only ghost buttons change their pen on hover: a .mgmt-btn without .ghost keeps the #6b7079
    ' pen. #3b4049 is the text colour that .mgmt-btn.ghost:hover gives, so the pen and the label
    ' darken together.
    sb.AppendLine(".mgmt-btn.ghost:hover i.ico-pen{background-image:" & SettingsIcon("<path d='M2 10l.5-2.4L8 2.1a1.1 1.1 0 0 1 1.6 0l.3.3a1.1 1.1 0 0 1 0 1.6L4.4 9.5z'/>", "#3b4049", 12, 12, "1.2") & ";}")
    'checked boxes draw their tick in white
    sb.AppendLine(".ul-events input:checked + label:before, .hl-every input:checked + span:before{background-image:" & SettingsIcon("<path d='M3.2 7.3l2.5 2.5 5.1-5.4'/>", "#ffffff", 14, 14, "1.8") & ";}")
    'the department mark of the chips
    sb.AppendLine("#row-departments ul.search-user li.assignee-margin-right div:before{background-image:" & SettingsFillIcon("<circle cx='6' cy='6' r='3'/><circle cx='13' cy='6.6' r='2.4'/><path d='M0.6 15.6c0-3 2.4-4.6 5.4-4.6s5.4 1.6 5.4 4.6z'/><path d='M12 10.6c2.7 0 4.8 1.4 4.8 4.2h-4.3c0-1.6-.4-3-1.4-4.1z'/>", "#ffffff", 9, 18) & ";}")
    'and the follower suggestions sit in a 32px row, not a 20px line
    sb.AppendLine("#follower-search-list .user-list:before{background-image:" & SettingsFillIcon("<circle cx='6' cy='6' r='3'/><circle cx='13' cy='6.6' r='2.4'/><path d='M0.6 15.6c0-3 2.4-4.6 5.4-4.6s5.4 1.6 5.4 4.6z'/><path d='M12 10.6c2.7 0 4.8 1.4 4.8 4.2h-4.3c0-1.6-.4-3-1.4-4.1z'/>", "#ffffff", 13, 18) & ";}")
    'the every-year flag
    sb.AppendLine(".hd-sub.every:before{background-image:" & SettingsIcon("<path d='M1.8 5.2a3.6 3.6 0 0 1 6.3-2.3M8.6 1.3v1.9H6.7M9.2 5.8a3.6 3.6 0 0 1-6.3 2.3M2.4 9.7V7.8h1.9'/>", "#8a8f98", 11, 11, "1.2") & ";}")
    ' The 14px clock at right 9px takes 23px, inside the 32px right padding of #txtcalendartime,
    ' so typed text never runs under it.
    sb.AppendLine(".tm-field{background-image:" & SettingsIcon("<circle cx='7' cy='7' r='5.4'/><path d='M7 4.2V7l2 1.3'/>", "#8a8f98", 14, 14, "1.3") & ";}")
    ' The 14px calendar at right 9px fits in the box's 30px right padding. The date span before it
    ' is cut off by overflow rather than running over it.
    sb.AppendLine(".holiday-date-box{background-image:" & SettingsIcon("<rect x='1.8' y='2.8' width='10.4' height='9.4' rx='1.6'/><path d='M1.8 5.8h10.4M4.6 1.6v2.2M9.4 1.6v2.2'/>", "#8a8f98", 14, 14, "1.2") & ";}")
    ' 15 over 14 draws the trash slightly larger than its artwork, centred in the 32px Delete box.
    sb.AppendLine(".hl-del{background-image:" & SettingsIcon("<path d='M2.4 3.7h9.2M5.6 3.7V2.5h2.8v1.2M3.7 3.7l.6 7.9h5.4l.6-7.9'/>", "#8a8f98", 15, 14, "1.3") & ";}")
    ' The red #DC3545 glyph sits on the #fdf1f2 fill and #f0d2d6 border that .hl-del:hover sets in
    ' GetNewSettingsCSS. The two rules share the selector and set different properties, so both
    ' apply. The idle bin uses #8a8f98, the same grey as the clock, the calendar and the select
    ' arrow.
    sb.AppendLine(".hl-del:hover{background-image:" & SettingsIcon("<path d='M2.4 3.7h9.2M5.6 3.7V2.5h2.8v1.2M3.7 3.7l.6 7.9h5.4l.6-7.9'/>", "#DC3545", 15, 14, "1.3") & ";}")
    'the select's own arrow
    sb.AppendLine("select.sel-box{background-image:" & SettingsIcon("<path d='M2 3.5l3 3 3-3'/>", "#8a8f98", 10, 10, "1.6") & ";}")
    'the dark theme variants
    sb.AppendLine("body.dark-theme .card-h i.ico-integrate{background-image:" & SettingsIcon("<rect x='2.6' y='3.6' width='12.8' height='11.8' rx='2'/><path d='M2.6 7.4h12.8M6 2.2v2.8M12 2.2v2.8'/><path d='M6.4 11.2l1.8 1.8 3.4-3.6'/>", "#4BA5FF", 16, 18, "1.5") & ";}")
    ' The body.dark-theme prefix adds a class and an element, so these win over the light icon
    ' rules wherever they fall in the sheet.
    sb.AppendLine("body.dark-theme .card-h i.ico-leave{background-image:" & SettingsIcon("<path d='M2.4 8.4a6.6 6.6 0 0 1 13.2 0z'/><path d='M9 8.4v5.4a1.6 1.6 0 0 1-3.2 0'/>", "#4BA5FF", 16, 18, "1.5") & ";}")
    ' Specificity in numbers: .card-h i.ico-maint has two classes and one element, and
    ' body.dark-theme .card-h i.ico-maint has three classes and two elements. The dark rule
    ' therefore wins while body has dark-theme and drops out when it does not, with no script
    ' change. Its markup, 16px size, 18 box and 1.5 stroke match the light rule.
    sb.AppendLine("body.dark-theme .card-h i.ico-maint{background-image:" & SettingsIcon("<rect x='2.4' y='3' width='13.2' height='3.6' rx='1'/><path d='M3.6 6.6v7.2a1.4 1.4 0 0 0 1.4 1.4h8a1.4 1.4 0 0 0 1.4-1.4V6.6M7.2 9.6h3.6'/>", "#4BA5FF", 16, 18, "1.5") & ";}")
    ' #4BA5FF is written in rather than read from Template, so these dark icons stay the same blue
    ' whatever template colours GetLeaveDarkThemeCss and GetNewSettingsThemeCSS read. It is the
    ' same value those sheets use for the active tab text and the hovered reset pill.
    sb.AppendLine("body.dark-theme .card-h i.ico-holiday{background-image:" & SettingsIcon("<path d='M9 2.2l2 4.3 4.6.5-3.4 3.1 1 4.6L9 12.4l-4.2 2.3 1-4.6L2.4 7l4.6-.5z'/>", "#4BA5FF", 16, 18, "1.5") & ";}")
    ' GetNewSettingsThemeCSS puts rgba(75,165,255,0.14) behind the hovered copy button. That is
    ' this #4BA5FF at 14% opacity, since 4B is 75, A5 is 165 and FF is 255. The dark hover
    ' therefore shows a blue glyph on a faint wash of the same blue.
    sb.AppendLine("body.dark-theme .ical-copy:hover{background-image:" & SettingsIcon("<rect x='5.2' y='5.2' width='8.6' height='8.6' rx='1.6'/><path d='M10.6 3.2H4.4a1.2 1.2 0 0 0-1.2 1.2v6.2'/>", "#4BA5FF", 15, 16, "1.3") & ";}")
    ' GetNewSettingsThemeCSS's body.dark-theme .btn-reset:hover sets the border and text to
    ' #4BA5FF. Together with this rule, the border, label and mark of a hovered dark reset pill
    ' all take one colour. Size, box and stroke match the light pair, 13 over 14 at 1.4.
    sb.AppendLine("body.dark-theme .btn-reset:hover i{background-image:" & SettingsIcon("<path d='M11.6 7a4.6 4.6 0 1 1-1.35-3.25'/><path d='M10.6 1.4v2.8H7.8'/>", "#4BA5FF", 13, 14, "1.4") & ";}")
    ' #c9ced8 is the text colour that body.dark-theme .mgmt-btn.ghost gives, so the idle pen
    ' matches its label. The selector has no .ghost, so it also covers a .mgmt-btn without that
    ' class.
    sb.AppendLine("body.dark-theme .mgmt-btn i.ico-pen{background-image:" & SettingsIcon("<path d='M2 10l.5-2.4L8 2.1a1.1 1.1 0 0 1 1.6 0l.3.3a1.1 1.1 0 0 1 0 1.6L4.4 9.5z'/>", "#c9ced8", 12, 12, "1.2") & ";}")
    ' Needed beside the rule above. The light hover rule .mgmt-btn.ghost:hover i.ico-pen scores
    ' four classes and one element, which beats the three classes and two elements of
    ' body.dark-theme .mgmt-btn i.ico-pen. Without this line, the hovered pen would take the light
    ' theme's #3b4049 on the dark page.
    sb.AppendLine("body.dark-theme .mgmt-btn.ghost:hover i.ico-pen{background-image:" & SettingsIcon("<path d='M2 10l.5-2.4L8 2.1a1.1 1.1 0 0 1 1.6 0l.3.3a1.1 1.1 0 0 1 0 1.6L4.4 9.5z'/>", "#e6e9ee", 12, 12, "1.2") & ";}")
    ' The rgba(220,53,69,0.14) that GetNewSettingsThemeCSS puts behind it is #DC3545, the light
    ' hover red, at 14%. The glyph itself moves to the lighter #ff6b78 so it stands out on the
    ' dark page.
    sb.AppendLine("body.dark-theme .hl-del:hover{background-image:" & SettingsIcon("<path d='M2.4 3.7h9.2M5.6 3.7V2.5h2.8v1.2M3.7 3.7l.6 7.9h5.4l.6-7.9'/>", "#ff6b78", 15, 14, "1.3") & ";}")
    ' The builder holds 28 rules: 19 for the light page and 9 prefixed with body.dark-theme, each
    ' ended by AppendLine's line break. The dark ones travel inside the text of GetCalendarStyles,
    ' not the theme sheet. They apply wherever that sheet is loaded and body has dark-theme,
    ' independently of GetLeaveDarkThemeCss.
    Return sb.ToString
  End Function
  ''' <summary>
  ''' Colours are written with their #, which EncodeSvgUrl encodes.
  ''' </summary>
  Private Shared Function SettingsIcon(inner As String, color As String, size As Integer, box As Integer, strokeWidth As String) As String
    ' A stroke-only outline. size sets the drawn width and height in px, box sets the square
    ' viewBox, and the attributes are single-quoted so they survive inside the double-quoted
    ' url(). strokeWidth stays a String: a Double joined with & is formatted in the current
    ' culture and could come out as 1,5, which SVG does not read.
    Return EncodeSvgUrl("<svg xmlns='http://www.w3.org/2000/svg' width='" & size & "' height='" & size & "' viewBox='0 0 " & box & " " & box & "' fill='none' stroke='" & color & "' stroke-width='" & strokeWidth & "' stroke-linecap='round' stroke-linejoin='round'>" & inner & "</svg>")
  End Function
  ''' <summary>
  ''' Solid shapes, filled and never stroked. size and box work as in SettingsIcon.
  ''' </summary>
  Private Shared Function SettingsFillIcon(inner As String, color As String, size As Integer, box As Integer) As String
    ' Same layout as SettingsIcon, with fill in place of stroke. SettingsFillIcon(markup,
    ' "#ffffff", 9, 18) gives width='9' height='9' viewBox='0 0 18 18' fill='#ffffff', so the
    ' 18-unit figure is drawn at half size, and EncodeSvgUrl then turns the # into %23. Both calls
    ' pass white, which shows only because GetNewSettingsCSS paints a #1A88CE square behind each
    ' image.
    Return EncodeSvgUrl("<svg xmlns='http://www.w3.org/2000/svg' width='" & size & "' height='" & size & "' viewBox='0 0 " & box & " " & box & "' fill='" & color & "'>" & inner & "</svg>")
  End Function
  ''' <summary>
  ''' In a data URL a # starts the fragment and cuts off everything after it, so each colour's #
  ''' must be sent as %23. For example, "&lt;path d='M2 3.5l3 3 3-3'/&gt;" becomes "%3Cpath d='M2
  ''' 3.5l3 3 3-3'/%3E" and stroke='#8a8f98' becomes stroke='%238a8f98'. A % is not encoded, so icon
  ''' markup must not contain one.
  ''' </summary>
  Private Shared Function EncodeSvgUrl(svg As String) As String
    'a background-image url holds no raw angle bracket and no # of a colour value
    svg = svg.Replace("<", "%3C").Replace(">", "%3E").Replace("#", "%23").Replace("""", "'")
    ' The url is wrapped in double quotes, which is why any double quote in the markup was turned
    ' into a single one first: left as it was, it would end the url early. Spaces stay raw, which
    ' a quoted url() accepts.
    Return "url(""data:image/svg+xml;charset=utf-8," & svg & """)"
  End Function
  ''' <summary>
  ''' Reached only by being embedded at the end of GetLeaveDarkThemeCss, after the older dark rules.
  ''' Where both set one property at equal specificity, this later text wins. So the switch track is
  ''' rgba(255,255,255,0.22) and not #474747, and border:0 !important on the tab li replaces the 1px
  ''' border in the back colour.
  ''' </summary>
  Private Shared Function GetNewSettingsThemeCSS() As String
    'The dark theme for GetNewSettingsCSS. Text takes the header fore colour;
    'the checked state, the focus and the switch stay blue.
    Dim accent As String = FromColor(Template.HEADER_FORE_COLOR)
    ' accent is embedded at each use, and nothing here goes through String.Format, so unlike
    ' GetSlimScrollBarCSS these braces stay single.
    Dim strCSS As XElement = <css>
body.dark-theme .back-form s{
border-color:#9aa0a8;
}
body.dark-theme .back-form:hover s{
border-color:#2F7FCF;
}
body.dark-theme .tab-container ul{
border-bottom:1px solid rgba(255,255,255,0.10);
}
body.dark-theme .tab-container ul li, body.dark-theme .tab-container ul li:hover,
body.dark-theme .tab-container ul li.active, body.dark-theme .tab-container ul li.active:hover{
border:0px !important;
border-bottom:2px solid transparent !important;
}
body.dark-theme .tab-container ul li{
color:#9aa0a8;
}
body.dark-theme .tab-container ul li:hover{
color:<%= accent %>;
}
body.dark-theme .tab-container ul li.active, body.dark-theme .tab-container ul li.active:hover{
color:#4BA5FF;
border-bottom:2px solid #2F7FCF !important;
}
body.dark-theme .mgmt-btn.ghost{
background-color:rgba(255,255,255,0.06);
border-color:rgba(255,255,255,0.12);
color:#c9ced8;
}
body.dark-theme .mgmt-btn.ghost:hover{
border-color:#4BA5FF;
color:<%= accent %>;
}
body.dark-theme .st-card{
background-color:rgba(255,255,255,0.04);
border-color:rgba(255,255,255,0.10);
}
body.dark-theme .card-sep{
background-color:rgba(255,255,255,0.07);
}
body.dark-theme .kv-k{
color:#9aa0a8;
}
body.dark-theme .acap, body.dark-theme #row-departments .dep-cap, body.dark-theme #my_settings .info, body.dark-theme .hd-sub{
color:#8a8f98;
}
/* ---------- Settings tab ---------- */
body.dark-theme .ical-field{
background-color:rgba(255,255,255,0.05);
border-color:rgba(255,255,255,0.16);
}
body.dark-theme #my_settings .ical-field input[type='text']{
color:#c9ced8;
}
body.dark-theme .ical-copy{
border-left-color:rgba(255,255,255,0.12);
}
body.dark-theme .ical-copy:hover{
background-color:rgba(75,165,255,0.14);
}
body.dark-theme .btn-reset{
border-color:rgba(255,255,255,0.16);
color:#c9ced8;
}
body.dark-theme .btn-reset:hover{
border-color:#4BA5FF;
color:#4BA5FF;
}
body.dark-theme .ul-events label{
background-color:rgba(255,255,255,0.04);
border-color:rgba(255,255,255,0.16);
color:#c9ced8;
}
body.dark-theme .ul-events label:before{
background-color:rgba(0,0,0,0.25);
border-color:rgba(255,255,255,0.30);
}
body.dark-theme .ul-events label:hover{
border-color:rgba(255,255,255,0.32);
}
body.dark-theme .ul-events input:checked + label{
border-color:#2F7FCF;
background-color:rgba(75,165,255,0.14);
color:#8cc4ff;
}
body.dark-theme .ul-events input:checked + label:before{
border-color:#1A88CE;
background-color:#1A88CE;
}
body.dark-theme .ui.toggle.checkbox .box:before, body.dark-theme .ui.toggle.checkbox label:before,
body.dark-theme .ui.toggle.checkbox input:focus ~ .box:before, body.dark-theme .ui.toggle.checkbox input:focus ~ label:before{
background-color:rgba(255,255,255,0.22);
}
body.dark-theme .calendar-detail-view .ui.toggle.checkbox .box:hover::before,
body.dark-theme .calendar-detail-view .ui.toggle.checkbox label:hover::before{
background-color:rgba(255,255,255,0.30);
}
body.dark-theme .ui.toggle.checkbox input:checked ~ .box:before, body.dark-theme .ui.toggle.checkbox input:checked ~ label:before{
background-color:#2F7FCF !important;
}
body.dark-theme .dep-box{
background-color:rgba(0,0,0,0.28);
border-color:rgba(255,255,255,0.18);
}
body.dark-theme .dep-box:hover{
border-color:rgba(255,255,255,0.30);
}
body.dark-theme .dep-box.active, body.dark-theme .dep-box.active:hover{
border-color:#1A88CE;
}
body.dark-theme #row-departments ul.search-user, body.dark-theme #row-departments ul.search-user li.noborder{
background-color:transparent;
}
body.dark-theme #row-departments ul.search-user li{
background-color:rgba(255,255,255,0.07);
border-color:rgba(255,255,255,0.12);
color:#c9ced8;
}
body.dark-theme #row-departments ul.search-user li.noborder{
border:0px;
background-color:transparent;
}
body.dark-theme #row-departments ul.search-user li .x:before, body.dark-theme #row-departments ul.search-user li .x:after{
background-color:#c9ced8;
}
body.dark-theme #row-departments ul.search-user input.search-input{
border:0px;
background-color:transparent;
color:<%= accent %>;
}
body.dark-theme #follower-search-list{
background-color:#252629;
border-color:rgba(255,255,255,0.12);
box-shadow:0px 6px 18px rgba(0,0,0,0.45);
}
body.dark-theme #follower-search-list .user-list{
color:<%= accent %>;
}
body.dark-theme #follower-search-list .user-list:hover{
background-color:rgba(255,255,255,0.06);
color:<%= accent %> !important;
}
body.dark-theme #follower-search-list .user-list.active{
background-color:rgba(75,165,255,0.14);
color:<%= accent %> !important;
}
body.dark-theme select.sel-box{
border-color:rgba(255,255,255,0.18);
color:<%= accent %>;
}
body.dark-theme select.sel-box:hover{
border-color:#4BA5FF;
}
body.dark-theme #tooltip.tooltip{
background-color:#e9ecf1;
color:#1e1e1e;
}
/* ---------- Admin tab, saved view ---------- */
body.dark-theme #non-working-days .utag{
background-color:rgba(255,255,255,0.07);
border-color:rgba(255,255,255,0.12);
color:#c9ced8;
}
body.dark-theme .hd-tile{
background-color:rgba(75,165,255,0.14);
color:#8cc4ff;
}
body.dark-theme .hd-tile.once{
background-color:rgba(240,147,43,0.16);
color:#f0b46a;
}
/* ---------- Admin tab, edit form ---------- */
body.dark-theme .tm-field, body.dark-theme .holiday-date-box, body.dark-theme .hl-name{
background-color:rgba(0,0,0,0.28);
border-color:rgba(255,255,255,0.18);
}
body.dark-theme .tm-field:hover, body.dark-theme .hl-name:hover{
border-color:rgba(255,255,255,0.30);
}
body.dark-theme .holiday-date-box:hover, body.dark-theme .hl-name.focus, body.dark-theme .hl-name.focus:hover{
border-color:#1A88CE;
}
body.dark-theme #txtcalendartime, body.dark-theme .hl-name input.holiday-name{
background-color:transparent;
color:<%= accent %>;
}
body.dark-theme ul.wk label{
background-color:rgba(255,255,255,0.04);
border-color:rgba(255,255,255,0.16);
color:#c9ced8;
}
body.dark-theme ul.wk label:hover{
border-color:rgba(255,255,255,0.32);
}
body.dark-theme ul.wk input:checked + label{
background-color:#1A88CE;
border-color:#1A88CE;
color:#ffffff;
}
body.dark-theme .hl-every{
color:#b9bfc9;
}
body.dark-theme .hl-every span:before{
background-color:rgba(0,0,0,0.25);
border-color:rgba(255,255,255,0.30);
}
body.dark-theme .hl-every input:checked + span:before{
border-color:#1A88CE;
background-color:#1A88CE;
}
body.dark-theme .hl-del:hover{
background-color:rgba(220,53,69,0.14);
border-color:rgba(220,53,69,0.35);
}
body.dark-theme .add-pill{
border-color:rgba(255,255,255,0.22);
color:#9aa0a8;
}
body.dark-theme .add-pill:hover{
border-color:#4BA5FF;
color:#4BA5FF;
}
body.dark-theme .add-pill .plus:before, body.dark-theme .add-pill .plus:after{
background-color:#9aa0a8;
}
body.dark-theme .add-pill:hover .plus:before, body.dark-theme .add-pill:hover .plus:after{
background-color:#4BA5FF;
}
</css>
    ' Value returns the text with each embedded accent replaced by FromColor's result exactly as
    ' given, so that result must read as a CSS colour; accent is used only as a text colour. Take
    ' the tab rules as an example. The reset group and the active rule both contain
    ' body.dark-theme .tab-container ul li.active, with three classes and three elements, and both
    ' are !important. The later active rule therefore wins, and its 2px #2F7FCF underline survives
    ' the reset.
    Return strCSS.Value
  End Function
  ''' <summary>
  ''' Dark theme rules, applied only while body carries dark-theme. setbodyclassname replaces the
  ''' whole class attribute, so dark-theme, child and manager have to be passed together in one
  ''' string. Each selector adds a class and an element to the light rule it shadows, so it wins
  ''' whatever the order. A light rule marked !important still wins unless the dark rule is
  ''' !important too, as the tab borders and the checked switch track are in GetNewSettingsThemeCSS.
  ''' </summary>
  Public Shared Function GetLeaveDarkThemeCss() As String
    ' Taken from Template on each call, so a change of template shows only in CSS built after it.
    Dim mainBackColor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
    ' HEADER_FORE_COLOR is also what GetNewSettingsThemeCSS reads for accent. The older dark text
    ' and the newer hover and input text therefore share one colour and change together.
    Dim mainForeColor As String = FromColor(Template.HEADER_FORE_COLOR)
    Dim deletecolor As String = FromColor(Template.DISABLED_COLOR)
    ' Used once, for the .cbox border in the dark theme.
    Dim splitpanelcolor As String = FromColor(Template.PANEL_SPLIT_COLOR)
    ' Used once, as the 1px bottom border of an .input-row.active in the dark theme, in place of
    ' the #1A88CE line that GetMainCSS draws.
    Dim approvecolor As String = FromColor(Template.HEADER_COLOR)
    ' The tabs and .search-input carry a 1px border in the page's own back colour. It looks like
    ' no border, but it keeps each tab the same size as when hover draws the blue one, so nothing
    ' moves. The two embedded calls at the end go in as text nodes, so their braces and angle
    ' brackets are never read as XML, and Value returns them as written.
    Dim strCss As XElement = <style>
body.dark-theme {
background:<%= mainBackColor %>;
color: <%= mainForeColor %>;
}
body.dark-theme .content-container {
background:<%= mainBackColor %>;
}
body.dark-theme .content-header {
color:#ffffff;
}
body.dark-theme #approvers-table td{
color:<%= mainForeColor %>;
}
body.dark-theme .popover-item{
color:<%= mainForeColor %>;
}
body.dark-theme .popover-content, body.dark-theme #approver-search-list, body.dark-theme #follower-search-list{
background:#222;
color:<%= mainForeColor %>;
border-color:#3c3c3c;
}
body.dark-theme .popover-content {
border: none;
}
body.dark-theme .popover{
border-color: #404040;
box-shadow: 0px 5px 10px #404040; 
background:#252526;
}
body.dark-theme .popover-item a{
color: #ffffff;
}
body.dark-theme .popover-item.active{
color:#ffffff;
}
body.dark-theme .popover-item:hover{
background:#383838;
}
body.dark-theme .edit-row{
color: #1a88ce;	
}
body.dark-theme #holidays-display-table td, body.dark-theme #holidays-table td {
border-bottom-color: #474747;
}
body.dark-theme .col-3, body.dark-theme .col-3, body.dark-theme .dlt-box, body.dark-theme .name-box, body.dark-theme .approve-buttons,
body.dark-theme #approvers-table td, body.dark-theme #approver-search-list, body.dark-theme #follower-search-list, body.dark-theme .edit-type table td{
border-color: #404040;
}
body.dark-theme .edit-type-container {
border-bottom:0px;
}
body.dark-theme #approver-details .caption{
color:<%= mainForeColor %>;
}
body.dark-theme .b-border{
border-bottom-color:#404040;
}
body.dark-theme ul.search-user li.noborder{
background:<%= mainBackColor %>;
}
body.dark-theme .search-input{
border: 1px solid <%= mainBackColor %>;
color:<%= mainForeColor %>;
}
body.dark-theme    ul.search-user {
background:<%= mainBackColor %>;
color:<%= mainForeColor %>;
}
body.dark-theme .caption{
color:<%= mainForeColor %>;
}
body.dark-theme .caption-w{
color:#ffffff;
}
body.dark-theme #approvers-table tr:hover{
background:#1E1E1E;
color:<%= mainForeColor %>;
}
body.dark-theme .text-input{
background:<%= mainBackColor %>;
color:<%= mainForeColor %>;
border:1px solid #707070;
border-radius:2px;
}
body.dark-theme .non-working-days-box{
border: 1px solid #707070;
}
body.dark-theme .add-non-working-day{
background:<%= mainBackColor %>;
color: <%= mainForeColor %>;
}
body.dark-theme .holiday-date {
color:<%= mainForeColor %>;
}
body.dark-theme .holiday-name {
background:<%= mainBackColor %>;
color:<%= mainForeColor %>;
}
body.dark-theme .holiday-date-box span{
color:<%= mainForeColor %>;
}
body.dark-theme .noselect {
color:<%= mainForeColor %>;
}
body.dark-theme .holiday-year {
background:<%= mainBackColor %>;
}
body.dark-theme .edit-type table  {
/*border-top:1px solid #404040;*/
}
body.dark-theme .edit-type td{
border-bottom:1px solid #404040;
border-top-width:0px; 
}
body.dark-theme  .edit-type table td input {
background:<%= mainBackColor %>;
color:<%= mainForeColor %>;
}
body.dark-theme  .edit-type table td input {
background:<%= mainBackColor %>;
color:<%= mainForeColor %>;
border-bottom: none;
border-image: none;
}
body.dark-theme  #color-picker-ddl ul{
background:#1E1E1E;
}
body.dark-theme #approvers-table tbody tr:hover {
background-color: #282828;
}
body.dark-theme .input-row.active {
border-bottom: 1px solid <%= approvecolor %>;
}
body.dark-theme .col-3, body.dark-theme #approvers-table, body.dark-theme #holidays-display-table, body.dark-theme #holidays-table, 
body.dark-theme #holidays-table input[type='text'], body.dark-theme #leave-type-table, body.dark-theme #leave-type-table input[type='text']{
background-color:#111;
}
body.dark-theme .row .ltype{
color:white;
}
body.dark-theme .group-caption {
background-color:<%= mainBackColor %>;
}
body.dark-theme .info{
color:#9b9b9b;
}
body.dark-theme .tooltip{
background-color:black;
color:white;
}
body.dark-theme .user-list {
color:<%= mainForeColor %>;
}
body.dark-theme .ui.toggle.checkbox label {
color:<%= mainForeColor %> !important;
}
body.dark-theme .ui.toggle.checkbox .box:before,
body.dark-theme .ui.toggle.checkbox label:before  {
background-color: #474747;
}
body.dark-theme .calendar-detail-view .ui.toggle.checkbox .box:hover::before,
body.dark-theme .calendar-detail-view .ui.toggle.checkbox label:hover::before {
background-color: rgba(71, 71, 71, 0.8);
}
body.dark-theme .cbox {
outline: 0px;
border: 1px solid <%= splitpanelcolor %>;
border-image: none;
box-shadow: none;
color:<%= mainForeColor %>;
background-color: #333333;
}
body.dark-theme .tab-container ul li, body.dark-theme .tab-container ul li.active{
border:1px solid <%= mainBackColor %>;
}
body.dark-theme .tab-container ul li:hover {
border: solid 1px #2F7FCF;
}
<%= BELREDOR.Common.HtmlHelper.GetNewButtonThemeCSS(".buttons") %><%= GetNewSettingsThemeCSS() %></style>
    ' Value gives only the text inside the style element, without the style tags themselves. The
    ' two embedded calls come after every older rule with nothing between them, which CSS allows
    ' because each rule ends at its brace. Older dark rules that repeat a selector merge the same
    ' way light ones do. The two body.dark-theme .edit-type table td input blocks both set the
    ' background and text colours, and the second adds border-bottom:none.
    Return strCss.Value
  End Function
  ''' <summary>
  ''' The page script. It reaches the host only through window.external, the host's scripting
  ''' object. It calls AddNewHoliDayRow, GetDateDisplay, SaveCalendarSettings, SaveMySettings,
  ''' AddNewLeaveTypeRow, EditLeaveTypes, SaveLeaveTypes, EditCalendar, EditApprover,
  ''' DeleteApprover, UpdateLeaveStatus, CopyToClipboard, ResetUrl and SearchFollowerUser by name.
  ''' These calls are bound late, so a renamed host member fails only when the page calls it, as a
  ''' script error at that moment. Functions that nothing in this script calls, such as
  ''' addholidayrow, loadicalsettings, editcalendarsettings and updatedisplaycalendar, are reached
  ''' from outside by name, so renaming one means renaming its caller too. Flags arrive as '0' and
  ''' '1' and are tested with == '1', which matches the number 1 as well.
  ''' </summary>
  Public Shared Function GetMainJS() As String
    ' The path ends up in a single-quoted script string inside a double-quoted src attribute, so
    ' it must contain neither quote. changetrashicon swaps icons by replacing the text
    ' trash_14.png with trash_14_red.png in src, which works only while the src contains that
    ' text.
    Dim imgTrash As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png", True)
    Dim imgTrashHover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png", True)
    ' The script sits in CDATA so its less-than signs, ampersands and quotes stay raw. Where the
    ' trash image is needed, the literal closes the CDATA, embeds imgTrash as text and reopens it,
    ' so the path lands inside the single-quoted string that adddisplayapprover builds. Value
    ' joins all these pieces into one string. The script must never contain the CDATA end sequence
    ' itself, or the literal breaks at compile time. The trash icon is written only when isdefault
    ' is '0'. Otherwise the cell is left empty with no click handler, so that approver cannot be
    ' deleted from the list.
    Dim js As XElement = <js><![CDATA[
function rgb2hex(rgb) {
  if (rgb.search("rgb") == -1) {
    return rgb;
  }
  else if (rgb == 'rgba(0, 0, 0, 0)') {
    return 'transparent';
  }
  else {
    rgb = rgb.match(/^rgba?\((\d+),\s*(\d+),\s*(\d+)(?:,\s*(\d+))?\)$/);
    function hex(x) {
      return ("0" + parseInt(x).toString(16)).slice(-2);
    }
    return "#" + hex(rgb[1]) + hex(rgb[2]) + hex(rgb[3]);
  }
}
function showCalendarOptions() {
    document.getElementById('calendarContainer').style.display = 'block';
}
function hideCalendarOptions() {
    document.getElementById('calendarContainer').style.display = 'none';
}
function getSelectedCalendar() {
  var calendarType = document.getElementById('calendarType').value;
  return calendarType;
}
function updatecalendartype(str) {
document.getElementById('calendarType').value = str;
}
/* Holiday rows are divs now - the table went with the Option B form - so nothing
   addresses a row by rowIndex any more: every handler walks up to its .hl-row */
function getholidayrow(el) {
  while (el && (' ' + el.className + ' ').indexOf(' hl-row ') == -1) {
    el = el.parentNode;
  }
  return el;
}
function getholidayrows() {
  return getElementsByClassName(document.getElementById('holidays-rows'), 'hl-row');
}
function onkeyupholidayevent(that) {
  if (that.value == '') return;
  var rows = getholidayrows();
  if (rows[rows.length - 1] == getholidayrow(that)) {
    addholidaynewrow();
  }
}
function addholidayrow(td1html, td2html, td3html, td4html) {
  var row = document.createElement('div');
  row.className = 'hl-row';
  /* Delete and Every Year are right floats and the date a left float, so all three
     go ahead of the name - the block that takes whatever width is left */
  row.innerHTML = td4html + td3html + td1html + td2html;
  document.getElementById('holidays-rows').appendChild(row);
  initializenewrowholidaydatepicker(row);
}
function addholidaynewrow() {
  window.external.AddNewHoliDayRow();
}
/* the Add pill. Typing in the last row appends one as well, and that path must not
   take the caret out of the word being typed, so only this one focuses */
function addholidayfromlink() {
  addholidaynewrow();
  focusholiydayslastrow();
}
function onholidayfocus(that) {
  var box = that.parentNode;
  if (box.className.indexOf('focus') == -1) box.className += ' focus';
}
function onholidayblur(that) {
  var box = that.parentNode;
  box.className = box.className.replace(/ ?focus/g, '');
}
function onholidaydatechange(that){
  var span = that.parentNode.getElementsByTagName('span')[0];
  var chkbox = getElementsByClassName(getholidayrow(that), 'holiday-year')[0];
  var iseveryyear=0;
  if(chkbox.checked) iseveryyear=1;
  span.innerHTML = window.external.GetDateDisplay(that.value, iseveryyear);
}
function onholidaycheckboxchange(that) {
  var tbox = getElementsByClassName(getholidayrow(that), 'holiday-date')[0];
  onholidaydatechange(tbox);
}
function removeholidayrow(that) {
  var row = getholidayrow(that);
  if (row) row.parentNode.removeChild(row);
}
function clearholidayrows() {
  document.getElementById('holidays-rows').innerHTML = '';
  destroyholidaydatepicker();
}
function collectholidays() {
  var rows = getholidayrows();
  var row;
  var holidays = '';
  var dt, name, everyyear;

  for (var i = 0; i < rows.length; i++) {
    row = rows[i];
    name = getElementsByClassName(row, 'holiday-name')[0].value;
    if(name == '') continue;
    dt = getElementsByClassName(row, 'holiday-date')[0].value;
    everyyear = 0;
    if (getElementsByClassName(row, 'holiday-year')[0].checked) everyyear = 1;
    holidays += dt + '||' + name + '||' + everyyear + ';';
  }
  if (holidays != '') {
    holidays = holidays.substring(0, holidays.length - 1);
  }
  return holidays;
}
function togglecalendarbuttonenabled(val) {
  var btn = document.getElementById('savecalendar');
  if (val == 0) {
    btn.disabled = true;
    btn.className += ' disabled';
  } else {
    btn.disabled = false;
    btn.className = btn.className.replace(/disabled/g, '');
  }
}
function savecalendarsettings(that) {
  var starttime = document.getElementById("txtcalendartime").value;
  var deleteleave = document.getElementById("cbodeleteleave").value;
 
  var viewdepartmentleaveonly = 0;
  if(document.getElementById("chkleaveview").checked){
    viewdepartmentleaveonly = 1;
  }
  var nonworkingdays = collectnonworkingdays();
  var holidays = collectholidays();
  showcalendarloadicon(1);
  togglecalendarbuttonenabled(0);
  window.external.SaveCalendarSettings(starttime, nonworkingdays, holidays, viewdepartmentleaveonly, deleteleave);
}
function savemysettings(that, msg) {
  var url = document.getElementById("txticaladdress").value;
  var events = '';
  if (document.getElementById('chktask').checked) {
    events += 'TA||';
  }
  if (document.getElementById('chkmeeting').checked) {
    events += 'ME||';
  }
  if (document.getElementById('chkreminder').checked) {
    events += 'RE||';
  }
  if (document.getElementById('chkleave').checked) {
    events += 'LE';
  }
  showtooltip(msg);
  var leaveacceptnotify = 0;
  if(document.getElementById("chkleaveacceptnotify").checked){
    leaveacceptnotify = 1;
  }
   var calendartype= getSelectedCalendar();
   window.external.SaveMySettings(url, events, getfollowers(), leaveacceptnotify,calendartype);
}
function onleavetypekeyupevent(that) {
  var par = document.getElementById('leave-type-table');
  var rowscount = par.getElementsByTagName('tbody')[0].rows.length;
  var tr = that.parentNode.parentNode;
  if (rowscount - 1 == tr.rowIndex) {
    addleavetypenewrow();
  }
}
function clearleavetyperows() {
  document.getElementById('leave-type-table').getElementsByTagName('tbody')[0].innerHTML="";
}
function addleavetyperow(id, td1html, td2html, td3html) {
  var ftable = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var newRow = ftable.insertRow(ftable.rows.length);
  newRow.setAttribute("typeid", id);

  var cell1 = newRow.insertCell(-1);
  cell1.innerHTML = td1html;

  var cell2 = newRow.insertCell(-1);
  cell2.setAttribute("width", 30);
  cell2.innerHTML = td2html;

  var cell3 = newRow.insertCell(-1);
  cell3.setAttribute("width", 30);
  cell3.innerHTML = td3html;
}
function addleavetypenewrow() {
  window.external.AddNewLeaveTypeRow();
}
function removeleavetyperow(that) {
  var par = document.getElementById('leave-type-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
}
function focusleavetypelastrow() {
  var par = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var row =par.rows[ par.rows.length-1];
  getElementsByClassName(row, "ltype-name")[0].focus();
}
function focusholiydayslastrow() {
  var rows = getholidayrows();
  if (rows.length == 0) return;
  getElementsByClassName(rows[rows.length - 1], "holiday-name")[0].focus();
}
function showcolorpicker(that, e) {
  var td = that.parentNode;
  var tr = td.parentNode;
  var par = document.getElementById('edit-type');
  var editcontainer = getElementsByClassName(par, "edit-type-container")[0];
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.setAttribute("pindx", tr.rowIndex);
  colorpicker.style.display = 'block';
  colorpicker.style.left = e.clientX - colorpicker.offsetWidth;
  colorpicker.style.top = e.clientY - colorpicker.offsetHeight + 20;
}
function oneditscroll() {
  hidecolorpicker();
}
function hidecolorpicker() {
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.style.display = 'none';
}
function selectcolor(that) {
  var colorpicker = document.getElementById('color-picker-ddl');
  var rowindex = colorpicker.getAttribute("pindx");
  var par = document.getElementById('leave-type-table');
  var tr = par.getElementsByTagName('tbody')[0].rows[rowindex];
  var span = getElementsByClassName(tr, "color-picker")[0];
  span.style.backgroundColor = '#' + that.parentNode.id;
  hidecolorpicker();
}
function editleavetype() {
  var btnsave = document.getElementById('saveleavetype');
  var btncancel = document.getElementById('canceleavetype');
  var displaystatus = document.getElementById('display-type');
  var editstatus = document.getElementById('edit-type');

  btnsave.style.display = 'inline';
  btncancel.style.display = 'inline';

  displaystatus.style.display = 'none';
  editstatus.style.display = 'block';
  window.external.EditLeaveTypes();
}
function canceleavetype() {
  showleavetypeloadicon(0);
  toggleleavetypebuttonenabled(1);
  //var btnedit = document.getElementById('editleavetype');
  var btnsave = document.getElementById('saveleavetype');
  var btncancel = document.getElementById('canceleavetype');
  var displaystatus = document.getElementById('display-type');
  var editstatus = document.getElementById('edit-type');

  //btnedit.style.display = 'inline';
  btnsave.style.display = 'none';
  btncancel.style.display = 'none';

  displaystatus.style.display = 'block';
  editstatus.style.display = 'none';
}
function toggleleavetypebuttonenabled(val) {
  var btn = document.getElementById('saveleavetype');
  if (val == 0) {
    btn.disabled = true;
    btn.className += ' disabled';
  } else {
    btn.disabled = false;
    btn.className = btn.className.replace(/disabled/g, '');
  }
}
function saveleavetype() {
  showleavetypeloadicon(1);
  toggleleavetypebuttonenabled(0);
  var leavetypes = collectleavetypes();
  leavetypes = leavetypes.substring(0, leavetypes.length - 1);
  window.external.SaveLeaveTypes(leavetypes);
}
function editcalendar() {
  document.getElementById("calendar-display-view").style.display = 'none';
  document.getElementById("calendar-detail-view").style.display = 'block';
  window.external.EditCalendar();
}
function showdisplaycalendar() {
  showcalendarloadicon(0);
  togglecalendarbuttonenabled(1);
  document.getElementById("calendar-display-view").style.display = 'block';
  document.getElementById("calendar-detail-view").style.display = 'none';
}
function assigndisplayleavetype(html) {
  var par = document.getElementById('display-type');
  var container = getElementsByClassName(par, "dtype-container")[0];
  container.innerHTML = html;
}
function adddisplayleavetype(html) {
  var par = document.getElementById('display-type');
  var container = getElementsByClassName(par, "dtype-container")[0];
  container.innerHTML += html;
}
function collectleavetypes() {
  var par = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var rowcount = par.rows.length;
  var taskname;
  var taskcolor;
  var fullstatus = '';
  var ltypeid = 0;
  var row;

  for (var i = 0; i < rowcount; i++) {
    ltypeid = 0;
    taskname = '';
    taskcolor = '';
    row = par.rows[i];
    ltypeid = row.getAttribute("typeid");
    taskname = getElementsByClassName(row, "ltype-name")[0].value;
    if (taskname == '') continue;
    taskcolor = getElementsByClassName(row, "color-picker")[0].style.backgroundColor;
    fullstatus += ltypeid + '||' + taskname + '||' + rgb2hex(taskcolor) + ';';
  }
  return fullstatus;
}
function showleavetypeloadicon(val) {
  var par = getElementsByClassName(document, "edit-type")[0];
  var img = getElementsByClassName(par, "load")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showcalendarloadicon(val) {
  var par = document.getElementById('calendar-detail-view');
  var img = getElementsByClassName(par, "load")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showapproverloadicon(val) {
  var par = document.getElementById('approver-details');
  var img = getElementsByClassName(par, "load")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function deselectallmenu() {
  document.getElementById('calendar_settings').style.display = 'none';
  document.getElementById('my_settings').style.display = 'none';

  var ul = document.getElementById('ul-tab');
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    lis[i].className = lis[i].className.replace(/active/g, '');
  }
}
function selectmenu(contentid) {
  deselectallmenu();
  var li = document.getElementById('li_' + contentid);
  li.className = li.className + ' active';
  document.getElementById(contentid).style.display = 'block';
}
var STARTIMETPICKER;
var ARRAYHOLIDAYDATEPICKER = [];
function documentinit() {
  STARTIMETPICKER = rome(txtcalendartime, { date: false });
  initializeholidaydatepicker();
 }
function initializeholidaydatepicker() {
  var trows = getholidayrows();
  var trow, tbox;

  ARRAYHOLIDAYDATEPICKER = [];
  for (i = 0; i < trows.length; i++) {
    trow = trows[i];
    tbox = getElementsByClassName(trow, 'holiday-date')[0];
    ARRAYHOLIDAYDATEPICKER[ARRAYHOLIDAYDATEPICKER.length] = rome(tbox, { time: false, weekStart: 1 });
  }
}
function initializenewrowholidaydatepicker(trow) {
  var tbox = getElementsByClassName(trow, 'holiday-date')[0];
  ARRAYHOLIDAYDATEPICKER[ARRAYHOLIDAYDATEPICKER.length] = rome(tbox, { time: false, weekStart: 1 });
}
function destroyholidaydatepicker() {
  if (ARRAYHOLIDAYDATEPICKER.length == 0) return;
  for (i = 0; i < ARRAYHOLIDAYDATEPICKER.length; i++) {
    ARRAYHOLIDAYDATEPICKER[i].destroy();
  }
  ARRAYHOLIDAYDATEPICKER = [];
}
function appendleavepending(html) {
  var par = document.getElementById("pending-leaves");
  par.innerHTML += html;
  checkleavesavailable();
}
function checkandaddleavepending(id, html) {
  var par = document.getElementById("pending-leaves");
  var leave = document.getElementById("la_" + id);
  if(leave){
    leave.outerHTML = html;
  }else{
    par.innerHTML += html;
  }
  checkleavesavailable();
  rearrangeheight();
}
/* Non Working Days are seven checkbox toggles now, one per weekday, each carrying the
   full English day name the saved settings already hold - so LoadEditCalendarSettings
   and SaveCalendarSettings are unchanged, and these three are all that the old chip
   list and its weekday drop down had to become */
function getnonworkingdayboxes() {
  return document.getElementById('ul-non-working-days').getElementsByTagName('input');
}
function clearnonworkingday() {
  var boxes = getnonworkingdayboxes();
  for (var i = 0; i < boxes.length; i++) {
    boxes[i].checked = false;
  }
}
function addnonworkingdayhtml(value, isfocus) {
  var boxes = getnonworkingdayboxes();
  var day = (value || '').replace(/^\s+|\s+$/g, '').toLowerCase();
  for (var i = 0; i < boxes.length; i++) {
    if (boxes[i].value.toLowerCase() == day) boxes[i].checked = true;
  }
}
function collectnonworkingdays() {
  var boxes = getnonworkingdayboxes();
  var nwdays = '';

  for (var i = 0; i < boxes.length; i++) {
    if (boxes[i].checked) nwdays = nwdays + boxes[i].value + ',';
  }
  if(nwdays!=''){
    nwdays = nwdays.substring(0, nwdays.length - 1);
  }
  return nwdays;
}
 function changeimgonmouseover(that) {
  var img = that.getElementsByTagName('img')[0];
  var mouseinimg = img.getAttribute('mouseinimg');
  var mouseoutimg = img.getAttribute('mouseoutimg');

  if (img.src.indexOf(mouseinimg) > -1) {
    img.src = img.src.replace(mouseinimg, mouseoutimg);
  } else {
    img.src = img.src.replace(mouseoutimg, mouseinimg);
  }
}
function changeaddapprovericon(that) {
  if (that.src.indexOf('plus_icon_b.png') > -1) {
    that.src = that.src.replace('plus_icon_b.png', 'plus_icon.png');
  } else {
    that.src = that.src.replace('plus_icon.png', 'plus_icon_b.png');
  }
}
function changemoremenu(that) {
  if (that.src.indexOf('more_menu_b_16.png') > -1) {
    that.src = that.src.replace('more_menu_b_16.png', 'more_menu_16.png');
  } else {
    that.src = that.src.replace('more_menu_16.png', 'more_menu_b_16.png');
  }
}
function changetrashicon(that) {
  if (that.src.indexOf('trash_14_red.png') > -1) {
    that.src = that.src.replace('trash_14_red.png', 'trash_14.png');
  } else {
    that.src = that.src.replace('trash_14.png', 'trash_14_red.png');
  }
}
function showapproverdetails(approverid) {
  var list = document.getElementById("approver-list");
  var detail = document.getElementById("approver-details");
  var header = document.getElementById("approver-details-header");

  list.style.display = 'none';
  detail.style.display = 'block';
  if(parseInt(approverid) > 0){
    header.innerHTML = header.getAttribute('header2');
    document.getElementById('fsearch').focus();
  }else{
    header.innerHTML = header.getAttribute('header1');
    var ul = document.getElementById('ui-approver');
    var li = getElementsByClassName(ul, 'noborder')[0];
    li.style.display = 'inline-block';
    document.getElementById('asearch').focus();
  }
  window.external.EditApprover(approverid);
}
function showapproverlist() {
  var list = document.getElementById("approver-list");
  var detail = document.getElementById("approver-details");
  list.style.display = 'block';
  detail.style.display = 'none';
  showapproverloadicon(0);
  toggleapproverbuttonenabled(1);
}
function removedisplayapprover(that, e) {
  e.stopPropagation();
  var result = confirm("Are you sure to delete?");
  if(result == false) return;
  var par = document.getElementById('approvers-table');
  var tr = that.parentNode;
  var approverid = tr.id.replace('aid_','');
  par.deleteRow(tr.rowIndex);
  window.external.DeleteApprover(approverid);
}
function removeuser(that) {
  var par = that.parentElement;
  if (par) par.remove();
}
function adddisplayapprover(approverid, username, users, isdefault) {
  var tr = document.getElementById('aid_' + approverid);
  if (tr) {
    var alltd = tr.getElementsByTagName("td");
    alltd[1].innerHTML = users;
  } else {
    var ftable = document.getElementById('approvers-table').getElementsByTagName('tbody')[0];
    var newRow = ftable.insertRow(ftable.rows.length);
    newRow.id = 'aid_' + approverid;
    newRow.setAttribute('onclick', 'showapproverdetails(' + approverid + ')');

    var cell1 = newRow.insertCell(-1);
    cell1.innerHTML = username;

    var cell2 = newRow.insertCell(-1);
    cell2.innerHTML = users;

    var cell3 = newRow.insertCell(-1);
    cell3.width = 20;
    if(isdefault=='0'){
      cell3.setAttribute('onclick', 'removedisplayapprover(this, event)');
      cell3.innerHTML = '<img src="]]><%= imgTrash %><![CDATA[" onmouseover="changetrashicon(this)" onmouseout="changetrashicon(this)" />';
    }
  }
}
function updatedisplaycalendar(starttime, nonworkingdays, viewdepartmentleaveonly, deleteleave) {
  document.getElementById('office-start-time').innerHTML = starttime;
  /* the days arrive as one "Sunday, Saturday" string; each becomes a chip */
  var nwbox = document.getElementById('non-working-days');
  var days = nonworkingdays.split(',');
  var chip, day;
  nwbox.innerHTML = '';
  for (var i = 0; i < days.length; i++) {
    day = days[i].replace(/^\s+|\s+$/g, '');
    if (day == '') continue;
    chip = document.createElement('span');
    chip.className = 'utag';
    chip.innerText = day;
    nwbox.appendChild(chip);
  }
  var chkleaveview = document.getElementById("chkdisplayleaveview");
  chkleaveview.checked = false;
  if(viewdepartmentleaveonly == '1'){
    chkleaveview.checked = true;
  }
  document.getElementById('lbldeleteleave').innerHTML = deleteleave;
}
function editcalendarsettings(starttime, viewdepartmentleaveonly, deleteleave) {
  document.getElementById('txtcalendartime').value = starttime;
  var chkleaveview = document.getElementById("chkleaveview");
  chkleaveview.checked = false;
  if(viewdepartmentleaveonly == '1'){
    chkleaveview.checked = true;
  }
  document.getElementById('cbodeleteleave').value = deleteleave;
}
function cleardisplayholiday() {
  document.getElementById('holidays-display').innerHTML = '';
}
/* one date tile per holiday. Blue repeats every year; amber is one year only and shows
   that year where an every-year holiday says so. Text goes in through innerText, so a
   name is shown as typed and never read as markup. */
function adddisplayholiday(name, month, day, year, everyyear) {
  var once = (everyyear != '1');
  var item = document.createElement('div');
  item.className = 'hd-item';
  item.innerHTML = '<div class="hd-in"><span class="hd-tile' + (once ? ' once' : '') + '"><span class="hd-m"></span><span class="hd-d"></span></span>' +
                   '<span class="hd-nm"></span><span class="hd-sub' + (once ? '' : ' every') + '"></span></div>';
  var spans = item.getElementsByTagName('span');
  spans[1].innerText = month;
  spans[2].innerText = day;
  spans[3].innerText = name;
  spans[3].title = name;
  spans[4].innerText = once ? year : 'Every Year';
  document.getElementById('holidays-display').appendChild(item);
}
function deleteleavependings(eventids) {
  var aeventid = eventids.split(',');
  for (var i=0; i<aeventid.length; i++){
    deleteleavepending(aeventid[i]);
  }
  rearrangeheight();
}
function setbodyclassname(classname){
  document.body.className = classname;
}
function deleteleavepending(eventid) {
  var par = document.getElementById('la_' + eventid);
  if(par) par.remove();
}
function updateleavestatus(eventid, statusid) {
  deleteleavepending(eventid);
  checkleavesavailable();
  window.external.UpdateLeaveStatus(eventid, statusid);
  rearrangeheight();
}
function checkleavesavailable() {
  var par = document.getElementById('leave_approve');
  var leaves = getElementsByClassName(par, 'col-3');
  var notfound = document.getElementById('not-found');
  if (leaves.length > 0) {
    notfound.style.display = 'none';
  } else {
    notfound.style.display = 'block';
  }
}
function onfocusctrl(that) {
  switch (that.id) {
    case "asearch":
    case "fsearch":
      that = that.parentElement.parentElement;
      break;
  }
  var el = that.parentElement;
  if (el) {
    if (el.className.indexOf('active') == -1) {
      el.className = el.className + ' active';
    }
  }
}
function onblurctrl(that) {
  switch (that.id) {
    case "asearch":
    case "fsearch":
      that = that.parentElement.parentElement;
      break;
  }
  var el = that.parentElement;
  if (el) {
    that.parentElement.className = that.parentElement.className.replace(/active/g, '');
  }
}
function rearrangeheight() {
  var par = document.getElementById('leave_approve');
  var leaves = getElementsByClassName(par, 'col-3');
  if (leaves.length == 0) return;
  var box, box2;

  for (i = 0; i < leaves.length; i++) {
    leaves[i].style.height='auto';
  }
  var defualtoffsetleft = par.offsetLeft + 20;
  var maxh = 0;
  for (i = 0; i < leaves.length; i++) {
    box = leaves[i];
    if (box.offsetLeft == defualtoffsetleft) {
      if (maxh > 0){
        for (j = i - 1; j >= 0; j--) {
          if (j < 0) break;
          box2 = leaves[j];
          if (!box2) break;
          box2.style.height = maxh + 'px';
          if (box2.offsetLeft == defualtoffsetleft) {
            break;
          }
        }
      }
      maxh = 0;
    }
    if (maxh < box.offsetHeight){
      maxh=box.offsetHeight;
    }
  }
  if (maxh>0){
    for (j = i - 1; j >= 0; j--) {
      if (j < 0) break;
      box2 = leaves[j];
      if (!box2) break;
      box2.style.height = maxh + 'px';
      if (box2.offsetLeft == defualtoffsetleft) {
        break;
      }
    }
  }
}
function hidetabcontainer() {
  var par = document.getElementById('tab-container');
  par.style.display = 'none';
  selectmenu('my_settings');
}
function loadicalsettings(url, events, leaveacceptnotify) {
  document.getElementById('txticaladdress').value = url;
  var aevents = events.split("||");
  var chktask = document.getElementById('chktask');
  var chkmeeting = document.getElementById('chkmeeting');
  var chkreminder = document.getElementById('chkreminder');
  var chkleave = document.getElementById('chkleave');

  if(leaveacceptnotify == '1') {
    document.getElementById('chkleaveacceptnotify').checked = true;
  }
  for (var i = 0; i < aevents.length; i++) {
    switch (aevents[i]) {
      case "TA":
        chktask.checked = true;
        break;
      case "ME":
        chkmeeting.checked = true;
        break;
      case "RE":
        chkreminder.checked = true;
        break;
      case "LE":
        chkleave.checked = true;
        break;
    }
  }
}
function copytoclipboard(msg) {
  showtooltip(msg);
  window.external.CopyToClipboard(document.getElementById('txticaladdress').value);
}
function showtooltip(msg) {
  var tooltip = document.getElementById('tooltip');
  tooltip.innerHTML = msg;
  tooltip.style.display = 'block';
  setTimeout(function () {
    tooltip.style.display = 'none';
  }, 1000);
}
function reseturl(){
  document.getElementById('txticaladdress').value = window.external.ResetUrl();
}
function searchfollowers(that, e) {
  switch (e.keyCode) {
    case 13: //enter
    case 16: //shift
    case 17: //ctrl
    case 35: //end
    case 36: //home
      return;
    case 38: //down arrow
      upfollowersearchuserlist();
      return;
    case 40:  //up arrow
      downfollowersearchuserlist();
      return;
  }
  setTimeout(function () {
    var st = that.value;
    if (st == '') {
      clearfolloweruserlist();
      return;
    }
    clearfollowersearchboxattributes();
    var suggestion = document.getElementById('fsuggestion');
    window.external.SearchFollowerUser(that.value, getfollowers());
  }, 100);
}
function getfollowers() {
  var ul = getElementsByClassName(document, 'followers')[0];
  var lielements = ul.getElementsByTagName("li");
  var followers = '';
  var key;

  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].hasAttribute("key")) {
      key = lielements[i].getAttribute("key");
      if(key == '-1') { //All users
        followers = key + ',';
        break;
      }
      followers = followers + key + ',';
    }
  }
  if(followers !=''){
    followers= followers.substring(0, followers.length-1);
  }
  return followers;
}
function addfollowersearchusertolist(name, key) {
  var ul =  document.getElementById('follower-search-list');
  var li = document.createElement("div");
  li.className='user-list';
  var nameSpan = document.createElement("span");
  nameSpan.className = 'user-name';
  nameSpan.innerText = name + ' ';
  li.appendChild(nameSpan);
  li.setAttribute('key', key);
  li.setAttribute('orgname', name);
  li.onclick = function () { onfollowerclick(li, key, name); };
  var indx = ul.childNodes.length - 1;
  ul.appendChild(li);
  ul.style.display='block';
  var firstli = ul.childNodes[0];
  if (firstli.className.indexOf('active') == -1) {
    firstli.className = firstli.className + ' active';
  }
}
function onfollowerclick(that, key, name) {
  /*insert the value for the autocomplete text field:*/
  var par =  document.getElementById('fsuggestion');
  par.setAttribute("key", key);
  par.setAttribute("orgname", name);
  clearfolloweruserlist();
  addfollower();
  par.focus();
}
function addfollower() {
  clearfolloweruserlist();
  var search = document.getElementById('fsearch');
  var suggestion = document.getElementById('fsuggestion');
  var selectedvalue = suggestion.getAttribute('orgname');
  if (selectedvalue != '') {
    addfollowertolist(selectedvalue, suggestion.getAttribute('key'));
  }
  suggestion.value = '';
  search.value = '';
  search.focus();
}
function addfollowertolist(name, key) {
  var ul = getElementsByClassName(document, 'followers')[0];
  addselectedusertolist(ul, name, key);
}
function addselectedusertolist(ul, name, key) {
  if(name == null){
    return;
  }
  var indx;
  var li = document.createElement("li");
  li.innerHTML = '<div><span class="assignee-name"></span><span class="x" onclick="javascript:removefollower(this.parentNode);"></span></div>';
  li.getElementsByTagName('span')[0].innerText = name;
  var exclass='';
  li.setAttribute('key', key);
	li.setAttribute('class','assignee-margin-right' + exclass);
	var indx = ul.childNodes.length - 2;
  ul.insertBefore(li, ul.childNodes[indx]);
  ul.style.display='block';
}
function removefollower(that) {
  removeuser(that);
}
function removeuser(that) {
  var par = that.parentElement;
  if(par) par.remove();
}
function selectfollower(that, e) {
  switch (e.keyCode){
    case 9: //tab
      if (document.getElementById('follower-search-list').style.display!='none') {
        setfollowersearchactiveuser();
        addfollower();
      }
      break;
    case 13: //enter
      setfollowersearchactiveuser();
      addfollower();
      break;
    case  8: //backspace
      var search = document.getElementById('fsearch');
      if (search.value == ''){
        var ul = getElementsByClassName(document, 'followers')[0];
        var lielements = ul.getElementsByTagName("li");
        if ( lielements.length>1 ) {
          ul.removeChild(lielements[lielements.length-2]);   
        } 
        return;
      }
    break;
  }
}
function setfollowersearchactiveuser() {
  var par = document.getElementById('follower-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = -1;
  var user;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i;
      break;
    }
  }
  if (activeindx < 0 && users.length > 0) { activeindx = 0; }
  clearfollowersearchboxattributes();
  if (activeindx > -1) {
    user = users[activeindx];
    var tbox =  document.getElementById('fsuggestion');
    tbox.setAttribute('key', user.getAttribute('key'));
    tbox.setAttribute('orgname', user.getAttribute('orgname'));
  }
}
function addfollower() {
  clearfolloweruserlist();
  var search = document.getElementById('fsearch');
  var suggestion = document.getElementById('fsuggestion');
  var selectedvalue = suggestion.getAttribute('orgname');
  if (selectedvalue != '') {
    addfollowertolist(selectedvalue, suggestion.getAttribute('key'));
  }
  suggestion.value = '';
  search.value = '';
  search.focus();
}
function upfollowersearchuserlist() {
  var search = document.getElementById('fsearch');
  var par = document.getElementById('follower-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i - 1;
      user.className = user.className.replace("active", "");
      break;
    }
  }
  if (activeindx < 0) activeindx = users.length-1;
  users[activeindx].className = user.className + ' active';
  scrollelementintoview(users[activeindx], true);
}
function downfollowersearchuserlist() {
  var search = document.getElementById('fsearch');
  var par = document.getElementById('follower-search-list');
  var users = getElementsByClassName(par, 'user-list');
  var activeindx = 0;
  var user;

  if (users.length < 1) return;
  for (var i = 0; i < users.length; i++) {
    user = users[i];
    if (user.className.indexOf('active') > -1) {
      activeindx = i+ 1;
      user.className = user.className.replace("active", "");
      break;
    }
  }
  if (activeindx >= users.length) activeindx = 0;
  users[activeindx].className = user.className + ' active';
     scrollelementintoview(users[activeindx], false);
}
function clearfolloweruserlist() {
  var searchlist = document.getElementById('follower-search-list');
  searchlist.innerHTML = '';
  searchlist.style.display = 'none';
}
function clearfollowersearchboxattributes() {
  var par = document.getElementById('fsuggestion');
  par.removeAttribute('key');
  par.removeAttribute('orgname');
}
function toggledepartments(val) {
  var row = document.getElementById('row-departments');
  if (parseInt(val) == 1) {
    row.style.display = 'block';
  } else {
    row.style.display = 'none';
  }
}
function scrollelementintoview(ele, val) {
  if (ele) {
    ele.scrollIntoView(val);
  }
}

window.onclick = function (e) {
  e = window.event || e;

  var target = e.target || e.srcElement;
  if (target) {
    var par = target.parentNode;
    var parentclass='';
    if (par) {
      parentclass = target.parentNode.className;
    }
    var classname = target.className;
    if (classname.indexOf('more-img') > -1 || classname.indexOf('dropdown-toggle') > -1 || parentclass.indexOf('dropdown-toggle') > -1 || classname.indexOf('popover-item') > -1 ||
      classname.indexOf('add-non-working-day') > -1 || classname.indexOf('non-working-days') > -1 || classname.indexOf('color-picker') > -1 || classname.indexOf('scolor') > -1) {
      return;
    }
  }
  hidepopovermenu();
  //hidecolorpicker();
};
]]></js>
    ' Strings sent to the host use || between fields and ; or , between items, with the trailing
    ' separator cut off. Take three holiday rows: (date A, Founders, Every Year), (date B, no
    ' name) and (date C, Audit). They give A||Founders||1;C||Audit||0, because a row with no name
    ' is skipped. savemysettings leaves a trailing || when Leave is unchecked, so Task and
    ' Reminder give TA||RE||. loadicalsettings splits that on || and meets an empty last part,
    ' which matches no case. getfollowers stops at key -1 and returns -1 alone.
    Return js.Value
  End Function
  ''' <summary>
  ''' The piece order matters only for what runs at load. rome is first called in documentinit, and
  ''' hidepopovermenu on the first click, so both only have to be defined by then.
  ''' getElementsByClassName(root, name) here is a two-argument page function, not the DOM method,
  ''' and it must exist before any handler runs.
  ''' </summary>
  Public Shared Function GetCalendarSettingsJS() As String
    ' The five pieces become one script text joined by vbCrLf. Within one script, the last
    ' declaration of a function name replaces the earlier ones. A name declared in GetMainJS and
    ' again in a later piece therefore runs the later piece's version everywhere.
    ' GetSlimScrollBarJS can return an empty string, and then the text simply ends after the
    ' context menu piece and a line break.
    Return HtmlHelper.GetCommonJS() & vbCrLf & GetMainJS() & vbCrLf & HtmlHelper.GetRomeJS() & vbCrLf & HtmlHelper.GetContextMenuJS() & vbCrLf & GetSlimScrollBarJS()
  End Function
  ''' <summary>
  ''' SLIM_FINDER returns plain elements for the two settings panes and { el, narrow: true } for
  ''' lists. offsetHeight &gt; 0 skips anything hidden with display:none: a closed popover or time
  ''' list, and the follower list once clearfolloweruserlist has emptied it. A third pane would need
  ''' its id both here and in deselectallmenu, which hides only these two.
  ''' </summary>
  Public Shared Function GetSlimScrollBarJS() As String
    ' The CDATA literal is parsed when the project compiles. At run time, the work inside this Try
    ' is the Value read, SlimScrollBarHtml.GetJS and the join. SLIM_FINDER is assigned without
    ' var, so in a non-strict script it becomes a global of the page. On the My Settings tab,
    ' calendar_settings is display:none and its offsetHeight is 0, so the finder returns only the
    ' my_settings pane plus whichever lists are open.
    Try
      'Picks the panes that get a slim scroll bar: the two settings panes, the
      'follower suggestions and any visible popover or time list.
      Dim strJs As String = <string><![CDATA[
SLIM_FINDER = function () {
  var out = [], i;
  var ids = ['my_settings', 'calendar_settings'];
  for (i = 0; i < ids.length; i++) {
    var pane = document.getElementById(ids[i]);
    if (pane && pane.offsetHeight > 0) out.push(pane);
  }
  var list = document.getElementById('follower-search-list');
  if (list && list.offsetHeight > 0) out.push({ el: list, narrow: true });
  /* Guarded: if the native lookup were missing the throw would be swallowed by
     slimbarpoll and the settings panes above would lose their bars too. */
  if (document.getElementsByClassName) {
    var groups = ['popover-content', 'rd-time-list'];
    for (i = 0; i < groups.length; i++) {
      var els = document.getElementsByClassName(groups[i]);   /* native, a live collection */
      for (var j = 0; j < els.length; j++) {
        if (els[j].offsetHeight > 0) out.push({ el: els[j], narrow: true });
      }
    }
  }
  return out;
};
]]></string>.Value
      ' strJs goes after GetJS, so its assignment to SLIM_FINDER is the later one in the text.
      Return SlimScrollBarHtml.GetJS() & vbCrLf & strJs
    Catch ex As Exception
      ' On any failure the page loses only its slim bars. GetCalendarSettingsJS still joins every
      ' other piece, with an empty one at the end.
      LogData("CalendarSettings GetSlimScrollBarJS", ex)
      ' LogData runs before this line, so a failure leaves a log entry under the name
      ' CalendarSettings GetSlimScrollBarJS. If LogData itself throws, that exception is not
      ' caught here and leaves through GetCalendarSettingsJS.
      Return String.Empty
    End Try
  End Function
End Class
