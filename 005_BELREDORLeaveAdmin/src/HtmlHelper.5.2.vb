' Builds the stylesheet text for the rd- prefixed date and time picker in two forms, a light base
' set and a dark variant, each returned as one string. GetRomeCss holds fixed rules plus the path
' of one embedded clock image. GetRomeDarkThemeCss splices colors from the shared template
' constants into rules scoped under body.dark-theme. Both append text nodes to a throwaway
' XElement and read back its Value, which joins them in the order they were added. The dark rules
' carry the extra body.dark-theme selector, so they outrank the base rules whatever order the two
' blocks are emitted in, except where a base rule uses !important.
Imports BELREDOR.Common.Template

Partial Public Class HtmlHelper

#Region ""
    Private Shared Function GetRomeCss()
        ' Embeds the clock resource under the given file name and returns a path. That path is
        ' spliced into the content url of .rd-time-selected::before, so the selected-time bar
        ' shows the icon in front of the time.
        Dim time = EmbedImageToSourcePath(My.Resources.clock_16, "timeim1.png")
        Dim css As New XElement("css")
        ' In a VB string literal a doubled quote is one quote character, so content: "" "" reaches
        ' the browser as a quoted space, which the arrow pseudo-elements need in order to render.
        ' Rules ending in nth-last-child(-n+2) match the last two cells of each day row: n=0 gives
        ' the 2nd-from-last cell, n=1 the last.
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
content: url('" & time & "');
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
        ' Value joins the element's text nodes, so the single string added above comes back
        ' unchanged, with the image path already inside it.
        Return css.Value
    End Function


    Public Shared Function GetRomeDarkThemeCss() As String

        ' Row TEMPLATE_COLOR_INDEX, column 0 of the template color table gives the primary color,
        ' which is used only for the time list background below.
        Dim primaryColor = BELREDOR.Common.Modcommon.FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))

        Dim headerForeColor = BELREDOR.Common.Modcommon.FromColor(HEADER_FORE_COLOR)
        Dim panelSplitColor = BELREDOR.Common.Modcommon.FromColor(PANEL_SPLIT_COLOR)
        Dim disabledColor = BELREDOR.Common.Modcommon.FromColor(DISABLED_COLOR)

        ' Each Add appends a text node. Literal fragments and color strings alternate, so every
        ' color lands right after a property name and before its closing semicolon. Moving or
        ' dropping one fragment breaks the CSS syntax of the following rules.
        Dim style As New XElement("style")
        style.Add("
/*** Rome Calendar ***/
body.dark-theme .rd-day-body{
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-month{
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-today{
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-clear{
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-day-head{
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-time-option{
color: ")
        style.Add(headerForeColor)
        style.Add(";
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
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-back:before {
content: '\003C';
color: ")
        ' The base CSS sets these arrows to red with !important on hover, so that color still wins
        ' over this one while the pointer hovers.
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-next:before {
content: '\003E';
color: ")
        style.Add(headerForeColor)
        style.Add(";
}
body.dark-theme .rd-container {
border: 1px solid ")
        style.Add(panelSplitColor)
        style.Add(";
box-shadow: 0px 4px 8px 0px rgba(0,0,0,0.2);
background-color: ")
        ' The container background uses the disabled color. The :after arrow below reuses it so
        ' the pointer triangle blends into the panel, while :before keeps a #999 outline one pixel
        ' wider.
        style.Add(disabledColor)
        style.Add(";
}
body.dark-theme .rd-container:after, body.dark-theme .rd-container:before {
bottom: 100%;
left: 15px;
border: solid transparent;
content: "" "";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
body.dark-theme .rd-container:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: ")

        style.Add(disabledColor)

        style.Add(";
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
background:")
        ' The time dropdown gets the template's primary color as its background and the panel
        ' split color as its border, which sets it apart from the container behind it.
        style.Add(primaryColor)
        style.Add(";
border: 1px solid ")
        style.Add(panelSplitColor)
        style.Add(";
}
body.dark-theme .rd-day-body:hover {
background-color:#0b3d6f;
}
/*** End Rome Calendar ***/
               ")
        ' Returns every fragment and color joined in the order they were added.
        Return style.Value
    End Function

#End Region

End Class
