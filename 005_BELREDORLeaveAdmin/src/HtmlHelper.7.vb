' Produces the stylesheet text for the rome date and time picker through two shared functions on
' the partial HtmlHelper class. GetRomeCss gives the base light look and embeds a clock image from
' the project resources into the selected-time bar. GetRomeDarkThemeCss adds overrides that apply
' only under body.dark-theme and take their colors from the Template settings. Both functions
' build the CSS as a VB XML literal and return the element's Value, so embedded expressions end up
' as plain text inside the rules. The dark rules carry an extra class and element in every
' selector, so they win over the base rules whatever the load order, except where the base sheet
' uses !important.
Imports BELREDOR.Common

Partial Public Class HtmlHelper
    ''' <summary>
    ''' The container's :before and :after triangles are both anchored at left 15px and pulled back
    ''' by their own border width, 7px and 6px, so both are centred on the same point. The 1px-wider
    ''' grey triangle therefore shows as an outline around the white one, forming a bordered arrow
    ''' above the popup. The show-top rule sets both widths to 0, so no arrow is drawn when that
    ''' class is present.
    ''' </summary>
    Public Shared Function GetRomeCss()
        ' The returned value is placed unchanged inside url('...') in .rd-time-selected::before,
        ' so it must be text that works as a CSS image source. The clock icon then sits to the
        ' left of the selected time.
        Dim esconsImg = EmbedImageToSourcePath(My.Resources.Resources.clock_16, "timeim1.png")
        ' The CSS lives inside an XML element, so it must stay well-formed XML, and a raw < or &
        ' would not compile. The \003C and \003E CSS escapes supply those glyphs without that
        ' problem. The nth-last-child(-n+2) rules colour the last two cells of each day row, using
        ' lighter shades when those cells belong to the adjacent month. In time-only mode the
        ' selected-time bar is hidden and the list is lifted by 6px.
        Dim css = <css>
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
/* Above .popover (1060): the report date filter opens its calendar from a
   field inside that drop down, and the panel's border and shadow otherwise
   paint straight over the calendar's top edge. */
z-index:1070;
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
content: url('<%= esconsImg %>');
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
        ' Value returns only the concatenated text content, without the css tags, so callers
        ' receive bare CSS with the image reference already substituted.
        Return css.Value
    End Function
    ''' <summary>
    ''' Each FromColor result fills a colour property: headForeColor sets the text colours,
    ''' panelSplitColor the borders, bgDisabled the popup background and inner arrow fill, and
    ''' bgColor the time list background. The arrow pseudo-elements are declared again so the inner
    ''' triangle matches the dark popup background and the outline uses #999.
    ''' </summary>
    Public Shared Function GetRomeDarkThemeCss() As String
        ' Takes column 0 of the TEMPLATE_COLORS row selected by TEMPLATE_COLOR_INDEX, so the time
        ' list background follows the active template colour set.
        Dim bgColor = Common.Modcommon.FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim headForeColor = Common.Modcommon.FromColor(Template.HEADER_FORE_COLOR)
        Dim panelSplitColor = Common.Modcommon.FromColor(Template.PANEL_SPLIT_COLOR)
        Dim bgDisabled = Common.Modcommon.FromColor(Template.DISABLED_COLOR)
        Dim html = <style>
/*** Rome Calendar ***/
body.dark-theme .rd-day-body{
color: <%= headForeColor %>;
}
body.dark-theme .rd-month{
color: <%= headForeColor %>;
}
body.dark-theme .rd-today{
color: <%= headForeColor %>;
}
body.dark-theme .rd-clear{
color: <%= headForeColor %>;
}
body.dark-theme .rd-day-head{
color: <%= headForeColor %>;
}
body.dark-theme .rd-time-option{
color: <%= headForeColor %>;
}
body.dark-theme .rd-day-next-month{
color: #999;
}
body.dark-theme .rd-day-prev-month{
color: #999;
}
body.dark-theme .rd-day-disabled {
color: #fcc;
}
body.dark-theme .rd-days-row .rd-day-body.rd-day-next-month:nth-last-child(-n+2){
color: #999;
}
body.dark-theme .rd-days-row .rd-day-body.rd-day-prev-month:nth-last-child(-n+2){
color: #999;
}
body.dark-theme .rd-time{
color: <%= headForeColor %>;
}
body.dark-theme .rd-back:before {
content: '\003C';
color: <%= headForeColor %>;
}
body.dark-theme .rd-next:before {
content: '\003E';
color: <%= headForeColor %>;
}
body.dark-theme .rd-container {
border: 1px solid <%= panelSplitColor %>;
box-shadow: 0px 4px 8px 0px rgba(0,0,0,0.2);
background-color: <%= bgDisabled %>;
}
body.dark-theme .rd-container:after, body.dark-theme .rd-container:before {
bottom: 100%;
left: 15px;
border: solid transparent;
content: " ";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
body.dark-theme .rd-container:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: <%= bgDisabled %>;
border-width: 6px;
margin-left: -6px;
}
body.dark-theme .rd-container:before {
border-color: rgba(194, 225, 245, 0);
border-bottom-color:#999;
border-width: 7px;
margin-left: -7px;
}
body.dark-theme .rd-container.show-top:before, body.dark-theme .rd-container.show-top:after{
border-width: 0px;
}
body.dark-theme .rd-time-list{
background:<%= bgColor %>;
border: 1px solid <%= panelSplitColor %>;
}
body.dark-theme .rd-day-body:hover {
background-color:#0b3d6f;
}
/*** End Rome Calendar ***/
               </style>

        ' As in GetRomeCss, Value drops the style tags and returns only the CSS text with the
        ' colours filled in.
        Return html.Value
    End Function
    
End Class
