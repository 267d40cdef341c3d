Imports System.Text
Imports BELREDOR.Common

''' <summary>
''' Shared helpers that build the CSS and JavaScript text for the settings page. No instance state
''' is kept, so every call rebuilds the text from the current resources and template colors.
''' </summary>
Public Class HtmlHelperCalendarSettings

    ''' <summary>
    ''' Joins the light-theme stylesheets into one string. The dark theme is not part of it;
    ''' GetLeaveDarkThemeCss has to be added by the caller.
    ''' </summary>
    Public Shared Function GetCalendarStyles() As String
        ' The five stylesheets are joined in a fixed order: main, buttons, rome picker, popover,
        ' toggle. Order only settles ties, and specificity still wins across pieces. For example,
        ' the main section's #au_leavemenu .popover sets max-width 376px. It beats the popover
        ' section's .popover max-width 276px even though it comes earlier, because an id selector
        ' outweighs classes. In the same way, #au_leavemenu .popover-content width auto overrides
        ' .popover-content width 120px. The main rule * { font-family: 'Segoe UI' !important }
        ' also beats every later font-family, such as Arial in the rome rules, because !important
        ' outranks normal declarations wherever they sit.
        Dim sb As New StringBuilder()
        ' The order of these sections matters. When two rules have the same specificity, the one
        ' that comes later wins, so rules in the checkbox section override main rules of equal
        ' weight.
        sb.Append(GetMainCSS())
        ' The line break keeps the last rule of one builder apart from the first rule of the next.
        ' Each builder's literal already starts with a newline, so the break adds only blank
        ' lines, which CSS ignores.
        sb.Append(vbCrLf)
        ' The button rules come after the main rules, so a class defined in both with equal weight
        ' takes the button value. Inside this section, .btn-xs follows .btn with the same
        ' single-class weight, so an element with class 'btn btn-xs' gets padding 5px 25px and
        ' line-height 1.5 instead of 3px and 1.25. The script's togglecalendarbuttonenabled and
        ' toggleleavetypebuttonenabled add ' disabled' and later strip every 'disabled' substring.
        ' .btn-success.disabled keeps the normal green and only sets the cursor to not-allowed. It
        ' comes after .btn-success:hover with equal weight, so a disabled save button stays green
        ' on hover too.
        sb.Append(GetButtonCSS())
        sb.Append(vbCrLf)
        ' Visual Basic names are case-insensitive, so this call resolves to GetRomeCss.
        sb.Append(getRomeCss())
        sb.Append(vbCrLf)
        ' Inside the popover section, the arrow of a popover with class top is built from two
        ' zero-size boxes with transparent borders. The outer .arrow has an 11px border whose top
        ' color is the grey rgba(0, 0, 0, 0.25). Its ::after has a 10px white border, set at
        ' bottom: 1px and margin-left -10px against the outer -11px. The white triangle is
        ' therefore one pixel smaller and one pixel inward, which leaves a thin grey outline
        ' around a white tip. The right, bottom and left variants do the same along their own
        ' axis.
        sb.Append(GetContextPopupCSS())
        sb.Append(vbCrLf)
        ' The toggle rules come last, so they win ties of equal weight against everything above.
        ' Their hover rule is scoped under .calendar-detail-view, so the darker track on hover
        ' shows only inside an ancestor with that class. Elsewhere only focus darkens the track.
        ' The checked track color carries !important, so a checked switch stays #2185D0 even where
        ' the dark theme sets the track to #474747.
        sb.Append(GetToggleCheckboxCSS())
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Popover menu styles used by the non-working-day picker and the leave menu. No return type is
    ''' declared, so the result is an Object, and StringBuilder.Append(Object) appends its string
    ''' form.
    ''' </summary>
    Private Shared Function GetContextPopupCSS()
        ' The element is only a holder for text and its name is never written out. Value returns
        ' the text unescaped, so quotes and braces in the CSS come out as written.
        Dim css As XElement = <css></css>

        ' Inside a Visual Basic string literal a doubled quote is one quote, so content: """"
        ' produces content: "". Within this string, later blocks override earlier ones with the
        ' same selector: the second .popover block sets font-size to 12px over the 14px set above.
        css.Add("
/* Popover */
.popover-container {
float: left;
position: relative;
}
.popover-container.right {
float: right;
}
.popover {
padding: 1px;
border-radius: 6px;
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
-ms-word-break: normal;
-ms-word-wrap: normal;
max-width: 276px;
box-shadow: 0px 5px 10px rgba(0,0,0,0.2);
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
}
.popover.bottom {
margin-top: 10px;
}
.popover.left {
margin-left: -10px;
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
content: """";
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
content: "" "";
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
content: "" "";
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
content: "" "";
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
content: "" "";
}
.popover {
right: auto;
font-size: 12px;
cursor: auto;
}
.popover-content {
white-space: nowrap;
overflow-x: hidden;
overflow-y: auto;
max-height: 200px;
width: 120px;
}
.popover-item {
padding: 5px 10px !important;
position: relative;
float:none !important;
color:rgb(67, 70, 81);
}
.popover-item a{
color: #7B7B7B;
text-decoration:none;
cursor:pointer;
}
.popover-item.active,.popover-item.active a{
background-color:#428bca;
color:#ffffff;
}
.popover-item:hover{
background-color: #E6E6E6;
}
.popover-item:hover {
background-color: #E6E6E6;
}
.popover-item.no-hover:hover {
background-color: #ffffff;
}
.popover-item.active:hover{
background-color:#428bca;
}
/* End Popover */
           ")
        ' Value concatenates every text node in order. This is the CSS text itself, not XML
        ' markup.
        Return css.Value
    End Function

    ''' <summary>
    ''' Styles for the rome date and time picker. It is used for the office start time box and the
    ''' holiday date boxes.
    ''' </summary>
    Private Shared Function GetRomeCss()
        ' The returned image source is placed inside url('...') below. It must contain no single
        ' quote, or it would end the CSS string early.
        Dim imgsource As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.clock_16, "timeim1.png", True)
        ' The picker's caret above the popup is drawn like the popover arrow. The :before part is
        ' a 7px triangle in #DCDCDC and the :after part is a 6px white one, each pulled left by
        ' its own width so both centre on left: 15px, which leaves a 1px grey edge. In .rd-time,
        ' display: flex is followed by display: table in the same rule, and the later one applies.
        ' The nth-last-child(-n+2) rules color the last two day cells of each week row. The
        ' holiday pickers pass weekStart: 1, so with a Monday-first week those columns are
        ' Saturday and Sunday.
        Dim css As XElement = <css></css>

        ' The picker markup uses the rd- class names. Renaming a class here without changing the
        ' picker script breaks the styling.
        css.Add("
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
content: "" "";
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
content: url('" & imgsource & "');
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

")
        ' This is plain CSS text, and the embedded image reference sits in the
        ' .rd-time-selected::before rule.
        Return css.Value
    End Function

    ''' <summary>
    ''' Button styles for save, cancel and delete actions. The ' disabled' class that the script
    ''' adds and removes is styled by .btn-success.disabled and the matching rules.
    ''' </summary>
    Private Shared Function GetButtonCSS() As String
        ' The element is used only as a text holder, as in the other builders.
        Dim css As XElement = <style></style>
        ' In the focus rules the box-shadow spread is 0px, so the variant colors show no focus
        ' ring. Only the base .btn:focus rule draws the 3px ring.
        css.Add("
.btn {
padding: 3px;
border-radius: 0;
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
border-radius: 0px;
line-height: 1.5;
font-size: 12px;
}
  ")
        ' This is raw CSS text taken from the text node.
        Return css.Value
    End Function

    ''' <summary>
    ''' Layout and component styles for all tabs of the settings page, covering calendar, holidays,
    ''' leave types, approvers, approvals and the personal calendar feed.
    ''' </summary>
    Public Shared Function GetMainCSS() As String
        ' Some later rules here restate earlier ones. #approvers-table tbody tr:hover is set to
        ' #f7f7f7 and then to #ececec, so #ececec applies. The shared border-color rule turns the
        ' #ddd borders of .col-3, .dlt-box, .name-box and .approve-buttons to #B0B0B0. The .col-3
        ' cards float left at 31% width with 10px margins. The script's rearrangeheight first
        ' resets each card to auto height. It then treats a card whose offsetLeft equals its
        ' container's offsetLeft plus 20 as the start of a new row, and gives every card of the
        ' finished row the tallest height. With five cards three to a row, cards 0 to 2 share one
        ' height and cards 3 and 4 another.
        Dim css As XElement = <css></css>
        ' The script relies on several of these rules. .detail-view and #calendarContainer start
        ' with display: none, and the script shows them by setting style.display. The .load images
        ' also start hidden and are toggled by the show...loadicon functions. .holiday-date is a
        ' full-size transparent input laid over its box, so clicking the box opens the date picker
        ' while a span shows the formatted date. The fixed .tab-container and .content-body
        ' offsets, 60px from the top, assume the tab strip fits inside that height. body.child and
        ' body.manager change those offsets, so the body class chosen by the host changes the
        ' layout.
        css.Add("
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
					 ")
        ' This is raw CSS text taken from the text node.
        Return css.Value
    End Function

    ''' <summary>
    ''' Toggle and checkbox styles. The real input is stretched over the label at opacity 0, so
    ''' clicks reach the input while the label's ::before and ::after draw the visible switch.
    ''' </summary>
    Public Shared Function GetToggleCheckboxCSS() As String
        ' For the toggle variant, three layers stack. The label's :before track sits at z-index 1,
        ' its :after knob at 2, and the invisible input at 3. The input is 3.3rem by 1.3rem and
        ' covers the 3rem track, so clicks on the switch land on it. The unchecked knob sits at
        ' left -0.05rem, because the input ~ label:after rule outweighs the plain label:after rule
        ' that sets 0em. The 0.3s left transition animates the slide to 1.8rem. The label's 4rem
        ' left padding leaves 1rem between the track and its text.
        Dim css As XElement = <css></css>
        ' The doubled quotes in input[type=""checkbox""] become single double quotes in the
        ' output. The checked knob moves to left 1.8rem on a 3rem track. With a 1.3rem knob, it
        ' ends 0.1rem short of the track end.
        css.Add("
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
.ui.checkbox input[type=""checkbox""],
.ui.checkbox input[type=""radio""] {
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
           ")
        ' The returned text still starts with the literal's newline and ends with its trailing
        ' spaces, both of which CSS ignores.
        Return css.Value
    End Function

    ''' <summary>
    ''' Dark-theme overrides. Every rule is scoped under body.dark-theme, so they apply only while
    ''' the body carries that class. The body.dark-theme prefix also gives them higher specificity
    ''' than the matching main rules, wherever this CSS is placed.
    ''' </summary>
    Public Shared Function GetLeaveDarkThemeCss() As String
        ' The template colors are read when this method is called. A later change of template
        ' color takes effect only after the CSS is built and applied again.
        Dim maincolor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        ' darkfore is the text color for most dark rules, including the body, table cells,
        ' captions, inputs, search lists and toggle labels. A few rules use a fixed #ffffff
        ' instead: .content-header, .caption-w, .popover-item a and .popover-item.active. The
        ' value is pasted in as it stands. If darkfore were the text #cccccc, the piece "color: "
        ' & darkfore & ";" would produce color: #cccccc;.
        Dim darkfore As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim disableColor As String = FromColor(Template.DISABLED_COLOR)
        ' splitpanelcolor is used once, as the 1px border of .cbox elements under the dark theme.
        Dim splitpanelcolor As String = FromColor(Template.PANEL_SPLIT_COLOR)
        ' activecolor draws the bottom border of .input-row.active. The script's onfocusctrl adds
        ' 'active' to the focused control's parent. For the asearch and fsearch boxes it climbs
        ' two extra levels first, so the class lands three levels up. onblurctrl removes it again,
        ' so this underline follows keyboard focus from box to box.
        Dim activecolor = FromColor(Template.HEADER_COLOR)
        ' The element is used only as a text holder; Value returns the concatenated text.
        Dim css As XElement = <style></style>
        ' FromColor's result is pasted straight into CSS values, so it has to be valid CSS color
        ' text. The script's setbodyclassname replaces the whole body class, so the host must pass
        ' dark-theme together with any child or manager class the page needs.
        css.Add("
body.dark-theme {
background:" & maincolor & ";
color: " & darkfore & ";
}
body.dark-theme .content-container {
background:" & maincolor & ";
}
body.dark-theme .content-header {
color:#ffffff;
}
body.dark-theme #approvers-table td{
color:" & darkfore & ";
}
body.dark-theme .popover-item{
color:" & darkfore & ";
}
body.dark-theme .popover-content, body.dark-theme #approver-search-list, body.dark-theme #follower-search-list{
background:#222;
color:" & darkfore & ";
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
color:" & darkfore & ";
}
body.dark-theme .b-border{
border-bottom-color:#404040;
}
body.dark-theme ul.search-user li.noborder{
background:" & maincolor & ";
}
body.dark-theme .search-input{
border: 1px solid " & maincolor & ";
color:" & darkfore & ";
}
body.dark-theme    ul.search-user {
background:" & maincolor & ";
color:" & darkfore & ";
}
body.dark-theme .caption{
color:" & darkfore & ";
}
body.dark-theme .caption-w{
color:#ffffff;
}
body.dark-theme #approvers-table tr:hover{
background:#1E1E1E;
color:" & darkfore & ";
}
body.dark-theme .text-input{
background:" & maincolor & ";
color:" & darkfore & ";
border:1px solid #707070;
border-radius:2px;
}
body.dark-theme .non-working-days-box{
border: 1px solid #707070;
}
body.dark-theme .add-non-working-day{
background:" & maincolor & ";
color: " & darkfore & ";
}
body.dark-theme .holiday-date {
color:" & darkfore & ";
}
body.dark-theme .holiday-name {
background:" & maincolor & ";
color:" & darkfore & ";
}
body.dark-theme .holiday-date-box span{
color:" & darkfore & ";
}
body.dark-theme .noselect {
color:" & darkfore & ";
}
body.dark-theme .holiday-year {
background:" & maincolor & ";
}
body.dark-theme .edit-type table  {
/*border-top:1px solid #404040;*/
}
body.dark-theme .edit-type td{
border-bottom:1px solid #404040;
border-top-width:0px; 
}
body.dark-theme  .edit-type table td input {
background:" & maincolor & ";
color:" & darkfore & ";
}
body.dark-theme  .edit-type table td input {
background:" & maincolor & ";
color:" & darkfore & ";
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
border-bottom: 1px solid " & activecolor & ";
}
body.dark-theme .col-3, body.dark-theme #approvers-table, body.dark-theme #holidays-display-table, body.dark-theme #holidays-table, 
body.dark-theme #holidays-table input[type='text'], body.dark-theme #leave-type-table, body.dark-theme #leave-type-table input[type='text']{
background-color:#111;
}
body.dark-theme .row .ltype{
color:white;
}
body.dark-theme .group-caption {
background-color:" & maincolor & ";
}
body.dark-theme .info{
color:#9b9b9b;
}
body.dark-theme .tooltip{
background-color:black;
color:white;
}
body.dark-theme .user-list {
color:" & darkfore & ";
}
body.dark-theme .ui.toggle.checkbox label {
color:" & darkfore & " !important;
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
border: 1px solid " & splitpanelcolor & ";
border-image: none;
box-shadow: none;
color:" & darkfore & ";
background-color: #333333;
}
body.dark-theme .tab-container ul li, body.dark-theme .tab-container ul li.active{
border:1px solid " & maincolor & ";
}
body.dark-theme .tab-container ul li:hover {
border: solid 1px #2F7FCF;
}
    ")

        ' This returns the CSS with the colors filled in.
        Return css.Value
    End Function

    ''' <summary>
    ''' Builds the page script. It handles calling into the host through window.external, building
    ''' rows, and the tag and follower pickers. Image sources are spliced in between the fixed
    ''' pieces of script text.
    ''' </summary>
    Public Shared Function GetMainJS() As String
        ' Each image source below is placed inside a JavaScript string literal. A double quote in
        ' it would end the literal. The ones used inside '<img src="...">' must contain no single
        ' quote either.
        Dim closeimg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png", True)
        ' This is the delete icon in approver rows. changetrashicon swaps the src text between
        ' 'trash_14.png' and 'trash_14_red.png' with a plain string replace. The hover change
        ' therefore happens only if one of those names appears in the source returned here.
        ' showapproverdetails, bound to each row's click, hides the list and shows the details
        ' panel. When the id parses above 0, it uses the header2 attribute and focuses fsearch.
        ' Otherwise it uses header1, shows the approver input li and focuses asearch. In both
        ' cases it then asks the host to load the approver through EditApprover.
        Dim trashimg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png", True)
        Dim trashimgR As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png", True)
        ' Both kinds of tag use the same pair of hover functions. Non-working-day tags start with
        ' closeimg and follower tags with closewhite. Both call mouseovercloseimage on enter and
        ' mouseoutcloseimage on leave, which set src to closered and then to this image.
        Dim imgclose As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes, "closes.png", True)
        ' Follower tags are li elements carrying a key attribute. getfollowers joins the keys in
        ' list order with commas. A key of '-1' makes the result just '-1' and drops any keys
        ' gathered before it. So keys 5 and 9 give '5,9', while 5, -1, 9 gives '-1'. Typing in the
        ' search box ignores Enter, Shift, Ctrl, End and Home, and the arrows move the highlight.
        ' Any other key waits 100 ms, clears the key and orgname on fsuggestion, and asks the host
        ' to search with the text and the chosen followers. An empty box just clears and hides the
        ' result list.
        Dim closewhite As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.close_w, "close_w.png", True)
        ' In the follower box, Enter, and Tab while the result list is shown, copy the active
        ' result's key and orgname onto fsuggestion. If no result is active, the first one is
        ' used. addfollower then adds that user and empties both boxes. With no results, the
        ' cleared orgname reads as null, and addselectedusertolist returns without adding
        ' anything. Backspace in an empty search box removes the second-to-last li of the
        ' followers list. The up and down handlers move 'active' one result and wrap at either
        ' end.
        Dim closered As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes_red, "closered.png", True)

        ' Value returns all text and CDATA nodes joined in the order they were added, unescaped.
        ' The Add calls below therefore have to keep their order: each XCData piece ends just
        ' after an opening quote, and the next piece starts with the closing quote.
        Dim js As XElement = <js></js>
        ' rgb2hex turns the browser's rgb() text into hex. For example, rgb(255, 0, 128) gives
        ' #ff0080. rgba(0, 0, 0, 0) gives 'transparent', and text without "rgb" is returned
        ' unchanged.
        js.Add(New XCData("
function rgb2hex(rgb) {
  if (rgb.search(""rgb"") == -1) {
    return rgb;
  }
  else if (rgb == 'rgba(0, 0, 0, 0)') {
    return 'transparent';
  }
  else {
    rgb = rgb.match(/^rgba?\((\d+),\s*(\d+),\s*(\d+)(?:,\s*(\d+))?\)$/);
    function hex(x) {
      return (""0"" + parseInt(x).toString(16)).slice(-2);
    }
    return ""#"" + hex(rgb[1]) + hex(rgb[2]) + hex(rgb[3]);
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
function onkeyupholidayevent(that) {
  var par = document.getElementById('holidays-table');
  var rowscount = par.getElementsByTagName('tbody')[0].rows.length;
  var tr = that.parentNode.parentNode;
  var holidayname = getElementsByClassName(tr, ""holiday-name"")[0];
  if (holidayname.value == '') return;
  if (rowscount - 1 == tr.rowIndex) {
    addholidaynewrow();
  }
}
function addholidayrow(td1html, td2html, td3html, td4html) {
  var par = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  var row = par.insertRow(par.rows.length);
  var cell1 = row.insertCell(-1);
  cell1.innerHTML = td1html;
  /*cell1.className = 'p-left-0';*/
  cell1.width = 250;

  var cell2 = row.insertCell(-1);
  cell2.innerHTML = td2html;

  var cell3 = row.insertCell(-1);
  cell3.innerHTML = td3html;
  cell3.width = 150;

  var cell4 = row.insertCell(-1);
  cell4.innerHTML = td4html;
  cell4.width = 20;

  initializenewrowholidaydatepicker(row);
}
function addholidaynewrow() {
  window.external.AddNewHoliDayRow();
}
function onholidaydatechange(that){
  var par = that.parentNode;
  var span = par.getElementsByTagName('span')[0];
  var row = par.parentNode.parentNode;  
  var chkbox = getElementsByClassName(row, 'holiday-year')[0];
  var iseveryyear=0;
  if(chkbox.checked) iseveryyear=1;
  span.innerHTML = window.external.GetDateDisplay(that.value, iseveryyear);
}
function onholidaycheckboxchange(that) {
  var par = that.parentNode.parentNode.parentNode;
  var tbox = getElementsByClassName(par, 'holiday-date')[0];
  onholidaydatechange(tbox);
}
function removeholidayrow(that) {
  var par = document.getElementById('holidays-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
}
function clearholidayrows() {
  var table = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  table.innerHTML='';
  destroyholidaydatepicker();
}
function collectholidays() {
  var table = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  var row;
  var holidays = '';
  var dt, name, everyyear;

  for (var i = 0; i < table.rows.length; i++) {
    row = table.rows[i];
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
  var starttime = document.getElementById(""txtcalendartime"").value;
  var deleteleave = document.getElementById(""cbodeleteleave"").value;
 
  var viewdepartmentleaveonly = 0;
  if(document.getElementById(""chkleaveview"").checked){
    viewdepartmentleaveonly = 1;
  }
  var nonworkingdays = collectnonworkingdays();
  var holidays = collectholidays();
  showcalendarloadicon(1);
  togglecalendarbuttonenabled(0);
  window.external.SaveCalendarSettings(starttime, nonworkingdays, holidays, viewdepartmentleaveonly, deleteleave);
}
function savemysettings(that, msg) {
  var url = document.getElementById(""txticaladdress"").value;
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
  if(document.getElementById(""chkleaveacceptnotify"").checked){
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
  document.getElementById('leave-type-table').getElementsByTagName('tbody')[0].innerHTML="""";
}
function addleavetyperow(id, td1html, td2html, td3html) {
  var ftable = document.getElementById('leave-type-table').getElementsByTagName('tbody')[0];
  var newRow = ftable.insertRow(ftable.rows.length);
  newRow.setAttribute(""typeid"", id);

  var cell1 = newRow.insertCell(-1);
  cell1.innerHTML = td1html;

  var cell2 = newRow.insertCell(-1);
  cell2.setAttribute(""width"", 30);
  cell2.innerHTML = td2html;

  var cell3 = newRow.insertCell(-1);
  cell3.setAttribute(""width"", 30);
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
  getElementsByClassName(row, ""ltype-name"")[0].focus();
}
function focusholiydayslastrow() {
  var par = document.getElementById('holidays-table').getElementsByTagName('tbody')[0];
  var row = par.rows[par.rows.length - 1];
  getElementsByClassName(row, ""holiday-name"")[0].focus();
}
function showcolorpicker(that, e) {
  var td = that.parentNode;
  var tr = td.parentNode;
  var par = document.getElementById('edit-type');
  var editcontainer = getElementsByClassName(par, ""edit-type-container"")[0];
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.setAttribute(""pindx"", tr.rowIndex);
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
  var rowindex = colorpicker.getAttribute(""pindx"");
  var par = document.getElementById('leave-type-table');
  var tr = par.getElementsByTagName('tbody')[0].rows[rowindex];
  var span = getElementsByClassName(tr, ""color-picker"")[0];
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
  document.getElementById(""calendar-display-view"").style.display = 'none';
  document.getElementById(""calendar-detail-view"").style.display = 'block';
  window.external.EditCalendar();
}
function showdisplaycalendar() {
  showcalendarloadicon(0);
  togglecalendarbuttonenabled(1);
  document.getElementById(""calendar-display-view"").style.display = 'block';
  document.getElementById(""calendar-detail-view"").style.display = 'none';
}
function assigndisplayleavetype(html) {
  var par = document.getElementById('display-type');
  var container = getElementsByClassName(par, ""dtype-container"")[0];
  container.innerHTML = html;
}
function adddisplayleavetype(html) {
  var par = document.getElementById('display-type');
  var container = getElementsByClassName(par, ""dtype-container"")[0];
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
    ltypeid = row.getAttribute(""typeid"");
    taskname = getElementsByClassName(row, ""ltype-name"")[0].value;
    if (taskname == '') continue;
    taskcolor = getElementsByClassName(row, ""color-picker"")[0].style.backgroundColor;
    fullstatus += ltypeid + '||' + taskname + '||' + rgb2hex(taskcolor) + ';';
  }
  return fullstatus;
}
function showleavetypeloadicon(val) {
  var par = getElementsByClassName(document, ""edit-type"")[0];
  var img = getElementsByClassName(par, ""load"")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showcalendarloadicon(val) {
  var par = document.getElementById('calendar-detail-view');
  var img = getElementsByClassName(par, ""load"")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showapproverloadicon(val) {
  var par = document.getElementById('approver-details');
  var img = getElementsByClassName(par, ""load"")[0];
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
function changecopyclipboardicon(that) {
  if (that.src.indexOf('copy-22-b.png') > -1) {
    that.src = that.src.replace('copy-22-b.png', 'copy-22-g.png');
  } else {
    that.src = that.src.replace('copy-22-g.png', 'copy-22-b.png');
  }
}

var STARTIMETPICKER;
var ARRAYHOLIDAYDATEPICKER = [];
function documentinit() {
  STARTIMETPICKER = rome(txtcalendartime, { date: false });
  initializeholidaydatepicker();
 }
function initializeholidaydatepicker() {
  var par = document.getElementById('holidays-table');
  var trows = par.getElementsByTagName('tbody')[0].rows;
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
function onnonworkingdaykeypress(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 13: //enter
      selectactivenonworkingday();
      break;
  }
}
function onnonworkingdaykeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 8: //backspace
      var svalue = that.value.toLowerCase();
      if (svalue == '') {
        removelastnonworkingday();
      }
      return;
    case 9: //tab
      document.getElementById('au_nonworkingday').style.display='none';
      break;
  }
}
function selectactivenonworkingday() {
  var par = document.getElementById(""au_nonworkingday"");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    if (lis[i].style.display != 'none' && lis[i].className.indexOf('active') > -1) {
      addnonworkingdayhtml(lis[i].innerText, 1);
      par.style.display = 'none';
      break;
    }
  }
}
function appendleavepending(html) {
  var par = document.getElementById(""pending-leaves"");
  par.innerHTML += html;
  checkleavesavailable();
}
function checkandaddleavepending(id, html) {
  var par = document.getElementById(""pending-leaves"");
  var leave = document.getElementById(""la_"" + id);
  if(leave){
    leave.outerHTML = html;
  }else{
    par.innerHTML += html;
  }
  checkleavesavailable();
  rearrangeheight();
}
function resetnonworkingdaymenus() {
  var par = document.getElementById(""au_nonworkingday"");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    lis[i].style.display = 'block';
    lis[i].className = lis[i].className.replace(/active/g, '');
  }
  lis[0].className += ' active';
}
function keydownnonworkingdaymenu() {
  var par = document.getElementById(""au_nonworkingday"");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var ismatched = false;
  var nextindx = 0;
  while (nextindx < lis.length - 1 && lis[nextindx].style.display == 'none') nextindx++;

  for (i = 0; i < lis.length; i++) {
    if (lis[i].style.display != 'none') {
      if (ismatched) {
        nextindx = i;
        break;
      }
      if (lis[i].className.indexOf('active') > -1) {
        lis[i].className = lis[i].className.replace(/active/g, '');
        ismatched = true;
      }
    }
  }
  lis[nextindx].className += ' active';
}
function keyupnonworkingdaymenu() {
  var par = document.getElementById(""au_nonworkingday"");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var ismatched = false;
  var nextindx = lis.length -1;
  while (nextindx > 0 && lis[nextindx].style.display == 'none') nextindx--;

  for (i = lis.length - 1; i >= 0; i--) {
    if (lis[i].style.display != 'none') {
      if (ismatched) {
        nextindx = i;
        break;
      }
      if (lis[i].className.indexOf('active') > -1) {
        lis[i].className = lis[i].className.replace(/active/g, '');
        ismatched = true;
      }
    }
  }
  lis[nextindx].className += ' active';
}
function removelastnonworkingday() {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName(""li"");

  if (lis.length > 1) {
    lis[lis.length - 2].remove();
    selectnonworkingdays();
  }
}
function onnonworkingdaykeyup(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  var svalue = that.value.toLowerCase();

  switch (keypressed) {
    case 13: //enter
      return;
    case 38: //up arrow
      keyupnonworkingdaymenu();
      return;
    case 40: //down arrow
      keydownnonworkingdaymenu();
      return;
  }
  var par = document.getElementById(""au_nonworkingday"");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');
  var ismatched = false;

  if (svalue == '') {
    ismatched = true;
    resetnonworkingdaymenus();
  }else{
    for (i = 0; i < lis.length; i++) {
      if (lis[i].innerText.toLowerCase().indexOf(svalue,0) >-1 ) {
        lis[i].style.display = 'block';
        if (ismatched == false) lis[i].className += ' active';
        ismatched = true;
      } else {
        lis[i].style.display = 'none';
      }
    }
  }
  par.style.display = 'block';
  if (ismatched == false) {
    par.style.display = 'none';
    resetnonworkingdaymenus();
  }
}
function addnonworkingday(that, e) {
  if (e.keyCode == 13) {
    if (that.value == '') return;
    var tag = that.value;
    addnonworkingdayhtml(tag, 1);
    that.value = '';
    //window.external.AddContactTag(tag);
  }
}
function checknonworkingdayexists(value) {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName(""li"");

  for (var i = 0; i < lis.length; i++) {
    if (lis[i].innerText == value) {
      return true;
    }
  }
  return false;
}
function mouseovercloseimage(that) {
 that.src = """))

        ' The hover image for the close icons on the non-working-day and follower tags.
        js.Add(closered)
        ' These hover functions only swap the img src. Each non-working-day li also calls
        ' toggleimage on its own mouseover and mouseout, which shows its first img inline and
        ' hides it again. The main CSS starts images directly inside ul.non-working-days items
        ' hidden, so a tag's close icon appears only while the pointer is over the tag. Clicking
        ' the icon removes its li. clearnonworkingday removes every li except the last one.
        ' collectnonworkingdays joins the innerText of every li but the last with commas and skips
        ' empty ones, so tags Sat and Sun give 'Sat,Sun'.
        js.Add(New XCData(""";
}
function mouseoutcloseimage(that) {
 that.src = """))
        ' The normal close image, restored on mouseout.
        js.Add(imgclose)
        ' The non-working-day suggestions are driven by the input's key handlers. Keyup filters
        ' items whose text contains the typed text, ignoring case, marks the first match active,
        ' and hides the popover when nothing matches. An empty box restores every item with the
        ' first one active. Up and down move 'active' among the visible items and wrap, so down
        ' from the last visible item returns to the first. Keypress Enter passes the active item's
        ' text here, keydown Tab hides the popover, and Backspace in an empty box removes the last
        ' tag.
        js.Add(New XCData(""";
}
function addnonworkingdayhtml(value, isfocus) {
  var ul = document.getElementById('ul-non-working-days');

  if (checknonworkingdayexists(value) == false) {
    var li = document.createElement(""li"");
    li.innerHTML = value + '<img src="""))
        ' The tag's close image. Its markup is built inside a single-quoted JavaScript string as
        ' an HTML attribute value.
        js.Add(closeimg)
        ' Each tag is inserted before the last li, so the input box stays at the end. A value
        ' already present, compared by innerText, is not added again.
        js.Add(New XCData(""" onclick=""javascript:removenonworkingday(this);"" onmouseover =""javascript:mouseovercloseimage(this);"" onmouseout =""javascript:mouseoutcloseimage(this);""  />';
    li.setAttribute(""onmouseover"", ""javascript: toggleimage(this, true);"");
    li.setAttribute(""onmouseout"", ""javascript: toggleimage(this, false);"");
    //ul.appendChild(li);
    var lis = ul.getElementsByTagName('li');
    ul.insertBefore(li, lis[lis.length - 1]);
  }
  var tbox = document.getElementById('addnonworkingday');
  tbox.value = '';
  if(isfocus==1){
    tbox.focus();
  }
  resetnonworkingdaymenus();
}
function removenonworkingdayhtmltag(value) {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName(""li"");
  for (var i = lis.length - 1; i >= 0 ; i--) {
    if (lis[i].innerText == value) {
      lis[i].remove();
      return;
    }
  }
}
function removenonworkingday(that) {
  var par = that.parentElement;
  par.remove();
  //window.external.RemoveContactTag(par.innerText);
}
function clearnonworkingday() {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName(""li"");
  for (var i = lis.length - 2; i >= 0 ; i--) {
    lis[i].remove();
  }
}
function collectnonworkingdays() {
  var ul = document.getElementById('ul-non-working-days');
  var lis = ul.getElementsByTagName(""li"");
  var nwdays = '';

  for (var i = 0; i < lis.length-1; i++) {
    if(lis[i].innerText =='') continue;
    nwdays  = nwdays +  lis[i].innerText + ',';
  }
  if(nwdays!=''){
    nwdays = nwdays.substring(0, nwdays.length - 1);
  }
  return nwdays;
}
function arrayincludes(arr, k) {
  for (var i = 0; i < arr.length; i++) {
    if (arr[i] === k || (arr[i] !== arr[i] && k !== k)) {
      return true;
    }
  }
  return false;
}
function selectnonworkingdays() {
  var nwdays = collectnonworkingdays();
  var anwdays = nwdays.split("","");
  var par = document.getElementById(""au_nonworkingday"");
  var ul = getElementsByClassName(par, 'popover-list')[0];
  var lis = ul.getElementsByTagName('li');

  for (i = 0; i < lis.length; i++) {
    if (arrayincludes(anwdays,lis[i].innerText)) {
      lis[i].className += ' selected';
    } else {
      lis[i].className = lis[i].className.replace(/selected/g,'');
    }
  }
}
function toggleimage(that, val) {
  var img = that.getElementsByTagName('img')[0];
  if (val) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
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
  var list = document.getElementById(""approver-list"");
  var detail = document.getElementById(""approver-details"");
  var header = document.getElementById(""approver-details-header"");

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
  var list = document.getElementById(""approver-list"");
  var detail = document.getElementById(""approver-details"");
  list.style.display = 'block';
  detail.style.display = 'none';
  showapproverloadicon(0);
  toggleapproverbuttonenabled(1);
}
function removedisplayapprover(that, e) {
  e.stopPropagation();
  var result = confirm(""Are you sure to delete?"");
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
    var alltd = tr.getElementsByTagName(""td"");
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
      cell3.innerHTML = '<img src="""))
        ' The trash icon is drawn only for approvers whose isdefault is '0'. Default approvers get
        ' no delete cell action.
        js.Add(trashimg)
        ' The approvers table: rows are keyed by id 'aid_' + approverid. adddisplayapprover with
        ' an existing id only replaces the users cell. removedisplayapprover stops the click from
        ' also opening the row, asks for confirmation, then removes the row and tells the host.
        js.Add(New XCData(""" onmouseover=""changetrashicon(this)"" onmouseout=""changetrashicon(this)"" />';
    }
  }
}
function updatedisplaycalendar(starttime, nonworkingdays, viewdepartmentleaveonly, deleteleave) {
  var par = document.getElementById('calendar-display-view');
  document.getElementById('office-start-time').innerHTML = starttime;
  document.getElementById('non-working-days').innerHTML = nonworkingdays;
  var chkleaveview = document.getElementById(""chkdisplayleaveview"");
  chkleaveview.checked = false;
  if(viewdepartmentleaveonly == '1'){
    chkleaveview.checked = true;
  }
  document.getElementById('lbldeleteleave').innerHTML = deleteleave;
}
function editcalendarsettings(starttime, viewdepartmentleaveonly, deleteleave) {
  document.getElementById('txtcalendartime').value = starttime;
  var chkleaveview = document.getElementById(""chkleaveview"");
  chkleaveview.checked = false;
  if(viewdepartmentleaveonly == '1'){
    chkleaveview.checked = true;
  }
  document.getElementById('cbodeleteleave').value = deleteleave;
}
function cleardisplayholiday() {
  var ftable = document.getElementById('holidays-display-table').getElementsByTagName('tbody')[0];
  ftable.innerHTML = '';
}
function adddisplayholiday(name, dt) {
  var ftable = document.getElementById('holidays-display-table').getElementsByTagName('tbody')[0];
  var newRow = ftable.insertRow(ftable.rows.length);

  var cell1 = newRow.insertCell(-1);
  /*cell1.className = 'p-left-0';*/
  cell1.innerHTML = dt;
  cell1.width = 150;

  var cell2 = newRow.insertCell(-1);
  cell2.className = 'caption-bold caption-w';
  cell2.innerHTML = name;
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
    case ""asearch"":
    case ""fsearch"":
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
    case ""asearch"":
    case ""fsearch"":
      that = that.parentElement.parentElement;
      break;
  }
  var el = that.parentElement;
  if (el) {
    that.parentElement.className = that.parentElement.className.replace(/active/g, '');
  }
}
function changebackarrow(that) {
  if (that.src.indexOf('arrow_back3_blue.png') > -1) {
    that.src = that.src.replace('arrow_back3_blue.png', 'arrow_back3.png');
  } else {
    that.src = that.src.replace('arrow_back3.png', 'arrow_back3_blue.png');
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
  var aevents = events.split(""||"");
  var chktask = document.getElementById('chktask');
  var chkmeeting = document.getElementById('chkmeeting');
  var chkreminder = document.getElementById('chkreminder');
  var chkleave = document.getElementById('chkleave');

  if(leaveacceptnotify == '1') {
    document.getElementById('chkleaveacceptnotify').checked = true;
  }
  for (var i = 0; i < aevents.length; i++) {
    switch (aevents[i]) {
      case ""TA"":
        chktask.checked = true;
        break;
      case ""ME"":
        chkmeeting.checked = true;
        break;
      case ""RE"":
        chkreminder.checked = true;
        break;
      case ""LE"":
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
  var lielements = ul.getElementsByTagName(""li"");
  var followers = '';
  var key;

  for (var i = 0; i < lielements.length; i++) {
    if (lielements[i].hasAttribute(""key"")) {
      key = lielements[i].getAttribute(""key"");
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
  var li = document.createElement(""div"");
  li.className='user-list';
  li.innerHTML = '<span class=""user-name"">' + name + ' </span>';
  li.setAttribute('key', key);
  li.setAttribute('orgname', name);
  li.setAttribute('onclick', 'javascript:onfollowerclick(this,""' + key + '"",""' + name + '"")');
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
  par.setAttribute(""key"", key);
  par.setAttribute(""orgname"", name);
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
  var li = document.createElement(""li"");
  li.innerHTML = '<div><span class=""assignee-name"">' + name + '</span><img class=""close-followers"" src=""" ))
        ' The white close image for the follower tags.
        js.Add(closewhite)
        ' New followers go before ul.childNodes[length - 2], so the last two child nodes stay at
        ' the end. Whitespace text nodes count in childNodes.
        js.Add(New XCData(""" onclick=""javascript:removefollower(this.parentNode);"" onmouseover =""javascript:mouseovercloseimage(this);"" onmouseout =""javascript:mouseoutcloseimage(this);""></div>';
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
        var lielements = ul.getElementsByTagName(""li"");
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
      user.className = user.className.replace(""active"", """");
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
      user.className = user.className.replace(""active"", """");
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
function changecustomscrollbartheme(theme) {
  $(""#leftcontainer"").mCustomScrollbar(""destroy""); // Destroy the current instance
  setcustomscrollbar(theme);
}
function setcustomscrollbar(theme) {
  $(""#leftcontainer"").mCustomScrollbar({
    theme: theme,
    scrollInertia: 300,
    autoExpandScrollbar: false
  });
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
"))
        ' This returns the whole script, with the image sources in place.
        Return js.Value
    End Function


    ''' <summary>
    ''' Builds the full script for the page. rome is called only from documentinit, so GetRomeJS may
    ''' come after GetMainJS as long as documentinit runs once this whole string has loaded.
    ''' </summary>
    Public Shared Function GetCalendarSettingsJS() As String
        ' The script pieces are joined in this order: common helpers, page script, rome picker,
        ' context menu.
        Dim sb As New StringBuilder()
        ' vbCrLf separates the pieces so that a piece ending without a newline, or in a line
        ' comment, does not run into the next one.
        sb.Append(HtmlHelper.GetCommonJS())
        ' If this string is loaded as one script, function declarations from every piece are
        ' visible to all the others. The page script can then call helpers such as
        ' getElementsByClassName and hidepopovermenu that it does not declare itself, as long as
        ' some piece or the page defines them. If two pieces declare a function with the same
        ' name, every caller gets the later declaration.
        sb.Append(vbCrLf)
        ' The page script reaches the host only through window.external. It calls
        ' AddNewHoliDayRow, GetDateDisplay, SaveCalendarSettings, SaveMySettings,
        ' AddNewLeaveTypeRow, EditLeaveTypes, SaveLeaveTypes, EditCalendar, EditApprover,
        ' DeleteApprover, UpdateLeaveStatus, CopyToClipboard, ResetUrl and SearchFollowerUser, and
        ' a name changed on one side breaks that action. Holidays are sent as
        ' date||name||everyyear records joined by ';', and rows with an empty name are skipped:
        ' 'd1||Fair||1;d2||Feast||0'. Leave types are sent as id||name||hexcolor records, and
        ' saveleavetype drops the final ';'. My settings send events as codes joined by '||':
        ' task, meeting and leave give 'TA||ME||LE'.
        sb.Append(GetMainJS())
        sb.Append(vbCrLf)
        ' documentinit creates the start-time picker, using the browser's global for the
        ' txtcalendartime element id. It also creates one date picker per holiday row and keeps
        ' them in ARRAYHOLIDAYDATEPICKER. addholidayrow adds a picker for each row it inserts.
        ' clearholidayrows empties the table and then destroys every stored picker. When the rows
        ' are rebuilt, clearholidayrows has to run before the new rows are added, or their pickers
        ' are destroyed along with the old ones.
        sb.Append(HtmlHelper.GetRomeJS())
        sb.Append(vbCrLf)
        ' The page script's window.onclick leaves open menus alone when the clicked element's
        ' class contains more-img, dropdown-toggle, popover-item, add-non-working-day,
        ' non-working-days, color-picker or scolor. It does the same when the parent's class
        ' contains dropdown-toggle. Every other click calls hidepopovermenu. The checks are
        ' substring tests, so a class such as non-working-days-box also keeps the menus open.
        sb.Append(HtmlHelper.GetContextMenuJS())

        Return sb.ToString

    End Function

End Class
