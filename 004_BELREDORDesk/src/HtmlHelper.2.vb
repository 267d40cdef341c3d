' Supplies the stylesheet text and the combined script text that the desk's HTML pages embed. Each
' CSS function builds its text by adding string pieces to a throwaway XElement and reading back
' Value, which joins all of its text in the order it was added. The theme functions put Template
' colours, converted by FromColor, between fixed fragments, and every rule that carries such a
' colour is scoped under body.dark-theme, so those rules take effect only while the page body has
' that class. GetJS, GetCannedResponseJS and GetSearchMenuJS build script bundles by joining the
' output of other HtmlHelper functions with CRLF separators, and each bundle starts with
' GetCommonJS.
Imports BELREDOR.Common
Imports System.Xml.Linq

Partial Public Class HtmlHelper
    ''' <summary>
    ''' Styles the canned response picker: a list pane on the left, a preview pane on the right and
    ''' a bar of buttons along the bottom.
    ''' </summary>
    Private Shared Function GetCannedResponseCSS() As String
        ' The element name never reaches the output, because Value returns only the text content
        ' and no tags.
        Dim css As New XElement(XName.Get("css", ""))
        ' The body hides its own overflow, so only the two fixed panes scroll. The left pane takes
        ' 33% of the width, and the right pane starts at left 33% with a width of 67%. Both panes
        ' keep a 32px bottom margin, which leaves room for the fixed .canned-bottom bar. The
        ' selected list item gets .active. The search clear icon starts hidden.
        css.Add("
body {
background: #ffffff;
FONT-FAMILY: Segoe UI;
font-size: 10pt;
color: #434651;
padding: 0px;
overflow-y: hidden;
overflow-x: hidden;
}
.canned-left,.canned-right {
position:fixed;
top:0px;
bottom:0px;
overflow-y:auto;
overflow-x:hidden;
margin-bottom: 32px;
}
.canned-left{
width:33%;
float:left;
padding:10px;
border-right: solid 1px #CCCCCC;
}
.canned-right{
left:33%;
width:67%;
float:left;
padding:10px;
}
#canned-response {
margin-top:5px;
}
.canned-response-list{
list-style: none;
padding: 0;
margin: 0;
display: block;
}
.canned-response-list li{
list-style: none;
padding: 0;
margin: 0;
display: block;
padding: 15px;
position: relative;
color: #333;
border-bottom: 1px solid #ececec;
cursor:pointer;
}
.canned-response-list li:hover{
background-color: #87CEFA;
}
.canned-response-list li.active {
background-color: #208ED3;
color:#ffffff;
}#canned-search{
border: 1px solid #ccc;
background-color: #FFFFFF;
border: 1px solid #CCCCCC;
cursor: text;
height: 35px !important;
margin: 0;
overflow: hidden;
padding: 0;
position: relative;
z-index: 1;
border-radius: 5px;
}
#canned-search input {
background: none repeat scroll 0 0 rgba(0, 0, 0, 0) !important;
border: 0 none !important;
box-shadow: none;
color: #555555;
height: 34px;
margin: 0;
outline: 0 none;
padding: 4px 25px 4px 4px;
width: 100%;
}
#canned-title{
font-size: 20px;
padding-top:5px;
padding-bottom:15px;
}
.canned-bottom{
position:fixed;
bottom:0px;
border-top:solid 1px #CCCCCC;
padding:5px;
text-align:right;
width:100%;
}
.search-icon{
position:absolute;
right:5px;
top:11px;
}
.search-close-icon {
position:absolute;
right:7px;
top:8px;
cursor:pointer;
display:none;
}
.close{
position:fixed;
right: 20px;
top: 10px;
cursor:pointer;
}
           ")
        ' Value returns the literal just as it was added, including the leading line break and the
        ' trailing indentation spaces inside the string.
        Return css.Value
    End Function

    Private Shared Function GetVisitorInfoCSS()
        Dim css As New XElement(XName.Get("css", ""))
        ' The side panel starts just past the right edge (left:100%) until .open pins it at
        ' right:0. Adding .ticket-info-show moves the header, subject, chats and reply areas in by
        ' 350px, the same as the panel's width, so the open panel does not cover them. The recent
        ' ticket list scrolls once it passes 200px. It has scrollbar colours for both the IE-style
        ' properties and the WebKit pseudo-elements, and each has a dark-theme variant.
        css.Add("
.ticket-info-show .ticket-header-fixed, .ticket-info-show .subject, .ticket-info-show .ticket-chats, .ticket-info-show .reply-container {
margin-right: 350px;
}
.ticket-info{
position:fixed;
left:100%;
right:auto;
top:0px;
bottom:0px;
width:350px;
z-index:1000;
padding-left:5px;
padding-right:5px;
border-left: 1px solid #EAE8E8;
overflow-x:hidden;
overflow-y:auto;
background-color:#ffffff;
}
.ticket-info.open{
left:auto;
right:0px;
}
.ticket-info-header .ustatus{
margin-top:7px;
background-color: #999;
}
.ticket-info .header-name {
font-weight: 600;
font-size: 16px;
line-height:21px;
}
.ticket-info-header .header-email{
margin-left:0px;
color: #2a6496;
font-size:inherit;
}
.recent-ticket-arrow {
vertical-align:middle;
padding-top:5px;
}
.ticket-count{
display:inline-block;
padding-top: 6px;
padding-left:5px;
font-size: 9px;
vertical-align:middle;
}
.recent-ticket-list{
max-height:200px;
overflow-y:auto;
overflow-x:hidden;
/* Native space-reserving scrollbar (IE11 can't render a slim one via CSS).
   Reserves its own column so it never paints over the right-aligned dates. */
padding-right:5px;
-ms-overflow-style:scrollbar;
scrollbar-base-color:#c1c1c1;
scrollbar-face-color:#c1c1c1;
scrollbar-track-color:#ffffff;
scrollbar-arrow-color:#c1c1c1;
scrollbar-shadow-color:#c1c1c1;
scrollbar-highlight-color:#ffffff;
scrollbar-3dlight-color:#ffffff;
scrollbar-darkshadow-color:#c1c1c1;
}
.recent-ticket-list::-webkit-scrollbar{
width:4px;
height:4px;
}
.recent-ticket-list::-webkit-scrollbar-track{
background:transparent;
}
.recent-ticket-list::-webkit-scrollbar-thumb{
background-color:#c1c1c1;
border-radius:2px;
}
.recent-ticket-list::-webkit-scrollbar-thumb:hover{
background-color:#a8a8a8;
}
body.dark-theme .recent-ticket-list{
scrollbar-base-color:#6b7280;
scrollbar-face-color:#6b7280;
scrollbar-track-color:#2d2d2d;
scrollbar-arrow-color:#6b7280;
scrollbar-shadow-color:#6b7280;
scrollbar-highlight-color:#2d2d2d;
scrollbar-3dlight-color:#2d2d2d;
scrollbar-darkshadow-color:#6b7280;
}
body.dark-theme .recent-ticket-list::-webkit-scrollbar-thumb{
background-color:#6b7280;
}
body.dark-theme .recent-ticket-list::-webkit-scrollbar-thumb:hover{
background-color:#7c8190;
}
.recent-ticket-list li, .recent-pages li{
padding:5px 0px;
color:#777;
font-size:11px;
position:relative;
cursor:pointer;
}
.recent-ticket-list li:hover, .recent-pages li:hover{
background-color:#e1f5fe;
}
.ticket-date{
position: absolute;
background-color: transparent;
right: 6px;
top: 6px;
}
.rt-arrow{
width:12px;
display:inline-block;
}
.rt-arrow img {
cursor:pointer;
}
.email-chat{
display:inline-block;
width:16px;
}
.fix-setting {
background: #fff none repeat scroll 0 0;
border: 1px solid #ccc;
border-right: solid 1px #fff;
color: #fff;
cursor: pointer;
padding-left: 4px;
position: fixed;
text-align: center;
z-index: 1;
border-radius: 50% 0 0 50%;
top:60px;
width:25px;
height:26px;
margin-left:-30px;
padding-top:3px;
}
.ticket-header-status{
padding-right:5px;
}
.recent-ticket-more{
text-align:center;
}
.recent-ticket-more .more-dot {
display:inline;
cursor:pointer;
font-size:15px;
font-weight:bold;
}
.recent-ticket-more .more-load {
display:inline;
}
.recent-ticket-code{
padding-right:5px;
}
.recent-ticket-subject{
overflow:hidden;
display: inline-block;
white-space: nowrap;
text-overflow: ellipsis;
width:75%;
line-height:1.5;
vertical-align:middle;
}
.system-details{
padding: 10px 0px 0px 0px;
}
           ")
        Return css.Value
    End Function

    Private Shared Function GetMergeTicketCSS()
        Dim css As New XElement(XName.Get("css", ""))
        ' The merge popup covers the whole viewport above the page (z-index 1000) but stays
        ' display:none until the .show class is added. Its ticket list scrolls inside a fixed
        ' container that starts 98px down, below the .ticket-top header. The .merge-load indicator
        ' is placed at the viewport's centre point.
        css.Add("
#merge-ticket-popup{
position:fixed;
left:0px;
top:0px;
right:0px;
bottom:0px;
overflow-y:auto;
display:none;
z-index:1000;
background-color:white;
line-height:18px;
}
#merge-ticket-popup.show{
display:block;
}
.ticket-top {
display:block;
padding:10px;
border-bottom: 1px solid rgba(34, 36, 38, 0.15);
}
.ticket-title{
font-size: 17px;
display:inline;
vertical-align: top;
padding-left: 10px;
}
.ticket-sub-title{
font-size: 14px;
display:block;
}
.tickets-container{
padding:10px;
}
.title-caption{
font-size: 12px;
color:grey;
display:block;
}
.merge-tickets{
padding-top:10px;
}
.merge-tickets input[type=""radio""] {
vertical-align:top;
}
.ticket-back{
display:inline;
cursor:pointer;
}
.ticket-back img{
width:20px;
height:20px;
vertical-align:middle;
}
.merge-tickets li{
padding:5px 10px;
}
.ticket-status{
color:gray;
padding-left:5px;
}
.ticket-subject{
padding-left:5px;
}
.edit_subject_img:hover {
 cursor:pointer;
 }

.ticket-subject-edit{
width:20px;

}
.ticket-email{
display:block;
color:gray;
padding-left:67px;
}
.ticket-button{
display: inline;
float: right;
padding: 0px;
margin: 0px;
}
.load-more {
text-align:center;
height:25px;
}
.load-more img {
display:none;
}
.load-more span {
padding: 0px 4px 1px;
color: rgb(85, 81, 81);
line-height: 6px;
font-size: 12px;
cursor: pointer;
background-color: transparent;
}
.merge-tickets-container{
overflow-y: auto;
position: fixed;
left: 0px;
top: 98px;
bottom: 0px;
right: 0px;
}
.merge-load{
left:50%;
top:50%;
position:fixed;
}
           ")
        Return css.Value
    End Function

    Private Shared Function GetContextPopupCSS()
        Dim css As New XElement(XName.Get("css", ""))
        ' Popovers are hidden by default and absolutely placed inside a relative
        ' .popover-container; a .right container anchors them to its right edge instead. The
        ' top/right/bottom/left classes shift the box 10px and place the arrow. The arrow is drawn
        ' with CSS borders: an 11px translucent grey triangle with a 10px white ::after triangle
        ' inset 1px, which gives an outlined point. A later .popover rule overrides the font size
        ' to 12px. The content area scrolls past 200px within a 120px width.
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
display:block;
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
        Return css.Value
    End Function

    Private Shared Function GetNewTicketCSS() As String
        Dim css As New XElement(XName.Get("css", ""))
        ' The form has a fixed grey header at the top and a fixed, scrollable
        ' .new-ticket-container that starts 55px down, beneath it. Text inputs, the reply box and
        ' the attachment panel share a 70% width. .btn-box uses padding-left 70% with a -87px
        ' margin, so its buttons end near that same right edge. Rules with a trailing \9 or a
        ' leading * are legacy Internet Explorer hacks; for example, .ie8-caption stays hidden
        ' except where the \9 rule applies. In single-view mode the header image shows and the
        ' header text moves right by 85px.
        css.Add("
* {
font-family: 'Segoe UI' !important;
}
body {
background: #ffffff;
FONT-FAMILY: Segoe UI;
font-size: 10pt;
color: #434651;
padding: 0px;
margin: 0px;
overflow-y: auto;
overflow-x: hidden;
}
pre {
font-family: Segoe UI\9;
margin: 0px;
padding: 0px;
font-size: 10pt;
white-space: pre-wrap;
word-wrap: break-word;
*display: inline;
}
.pull-left {
float: left;
}
.pull-right {
float: right;
}
.assignee{
padding-right:5px;
}
.assignee-name{
border-radius: 50%;
background-color:#004b8b;
width: 20px;
height: 20px;
line-height:18px;
color:#ffffff;
text-align:center;
cursor:pointer;
}
.assignee-name img{
border-radius: 50%;
width: 20px;
height: 20px;
}
.assignee-popup{
float:left;
width: 16px;
height: 16px;
line-height:14px;
margin-right:5px;
text-align:center;
font-size:10px;
}
.assignee-popup img{
width: 16px;
height: 16px;
border-radius: 50%;
}
.reply-toolbar{
height:27px;
border-bottom:solid 1px #AACBE8;
width:100%;
padding:5px 10px;
}
.reply-toolbar-items{
float:left;
padding-bottom:10px;
}
.reply-toolbar-items li{
float:left;
padding:0px 5px;
cursor:pointer;
}
#reply-load{
display:none;
}
.new-ticket-container{
padding:20px 30px 30px 30px;
position: fixed;
top: 55px;
left: 0;
right: 0;
bottom: 0;
overflow: auto;
}
.header{
font-weight:bold;
font-size:17px;
display:block;
padding:19px 10px;
background: rgb(241, 241, 241);
position:fixed;
width:100%;
top:0;
left:0;
right:0;
}
.sub-header{
font-weight:bold;
font-size:14px;
display:block;
padding:10px 0px;
}
input[type=radio]{
padding:0px 3px 0px 0px;
margin:0px 3px 0px 0px;
vertical-align:top;
}
input[type=text], select{
border: 1px solid rgba(34,36,38,.15);
padding:5px;
width:70%;
}
.odd-radio{
margin-left:15px !important;
}
.row{
padding:8px 0px;
display:block;
clear:both;
}
.assignee-dropdown-name{
padding:2px 0px 0px 3px;
}
.assignee-dropdown-name img{
vertical-align:middle;
margin-left:3px;
}
.reply-box {
padding: 0px 3px;
line-height: 20px;
white-space: pre-line !important;
overflow-y:auto;
min-height: 80px;
border: 1px solid rgba(34,36,38,.15);
width: 70%;
}
.caption, .ie8-caption{
margin-bottom:4px;
}
.cfield-caption {
margin-bottom: 6px;
}
.ie8-caption{
display:none;
display:block\9;
}
.assignee-dropdown-name{
cursor:pointer;
}
.btn-box{
padding-left: 70%;
margin-left: -87px;
}
.btn-status{
display:inline-block;
padding-right:10px;
width:30px;
}
.btn-status img {
vertical-align:middle;
display:none;
}
.ticket-status{
color:red;
}
#reply-attachemnt{
margin-top: -9px;
width: 70%;
background-color: #FBFBFB;
border: 1px solid rgba(34,36,38,.15);
border-top: 0px;
margin-bottom: 8px;
padding: 5px;
display: none;
}
.reply-attachemnt-list {
padding: 5px 0px;
width: 100%;
}
.reply-attachemnt-list li {
padding: 0px 5px;
width: 200px;
line-height: 20px;
display: inline;
}
.reply-attachemnt-list li img {
cursor: pointer;
}
#contact-container{
position:relative;
}
#au_contact{
max-width:70%;
width:70%;
}
#au_contact .popover-content{
width:100%;
}
input[type=""text""]:-ms-input-placeholder{
color:#B1B1AE;
}
input[type=""text""].disabled {
cursor:not-allowed;
color:#848484;
}
.header-icons{
padding: 5px;
top: 10px;
right: 4px;
position: absolute;
cursor: pointer;
}
.header-icons ul{
list-style:none;
}
.header-icons ul li{
display:inline-block;
padding:3px 3px 3px 10px;
}
.header-icons li.bg-danger-hover:hover{
background-color: #dc3545;
}
.header-image{
position:absolute;
top:10px;
left:39px;
display:none;
z-index:1000;
}
body.single-view .header-image{
display:block;
}
body.single-view .header{
padding-left:85px;
}
           ")
        Return css.Value
    End Function

    Shared Function GetNewTicketThemeCSS() As String
        ' Reads column 0 of the TEMPLATE_COLORS row selected by TEMPLATE_COLOR_INDEX once, then
        ' uses it for both the page background and the text input fill below.
        Dim chatBgColor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim css As New XElement(XName.Get("css", ""))
        ' Each literal fragment ends just after a property name, and the next Add supplies the
        ' colour. Fragments and colours must therefore keep strict alternation. The result reads,
        ' for example, "background:" followed by the colour and then the ";" that opens the next
        ' fragment.
        css.Add("
body.dark-theme{
background:")
        css.Add(chatBgColor)
        css.Add(";
color: ")
        css.Add(FromColor(Template.FORE_COLOR))
        css.Add(";
}
body.dark-theme .header{
background: ")
        ' The fixed header takes its background from the left menu colour and its text from the
        ' chat name header colour, so it matches those areas in the dark theme.
        css.Add(FromColor(Template.LEFT_MENU_COLOR))
        css.Add(";
color:")
        css.Add(FromColor(Template.CHAT_NAME_HEADER))
        css.Add(";
}
body.dark-theme input[type=""text""], body.dark-theme select{
border: 1px solid ")
        ' Inputs and selects use the control background colour only for the border. Their fill is
        ' the same page background colour, so the fields blend into the page.
        css.Add(FromColor(Template.CONTROL_BG_COLOR))
        css.Add(";
background-color:")
        css.Add(chatBgColor)
        css.Add(";
color:")
        css.Add(FromColor(Template.FORE_COLOR))
        css.Add(";
}
body.dark-theme .reply-box{
border: 1px solid ")
        css.Add(FromColor(Template.CONTROL_BG_COLOR))
        css.Add(";
}
body.dark-theme #reply-attachemnt{
background-color:")
        ' The attachment panel under the reply box swaps its fixed light grey for the template's
        ' detail background.
        css.Add(FromColor(Template.DETAIL_BG_COLOR2))
        ' The placeholder and disabled-input colours stay fixed values rather than template
        ' colours, so they do not follow the selected template.
        css.Add(";
}
body.dark-theme input[type=""text""]:-ms-input-placeholder {
color:#6B6B6C;
}
body.dark-theme input[type=""text""].disabled {
background-color:#313131;
color:#808080;
}
")
        ' Returns the fixed text and the inserted colours as one string, in the order they were
        ' added.
        Return css.Value
    End Function

    Shared Function GetSearchTicketCSS() As String
        Dim css As New XElement(XName.Get("css", ""))
        ' Border-box sizing on every element, plus hidden horizontal overflow on html and body,
        ' keeps the search menu from showing a horizontal scrollbar. Menu items do not wrap and
        ' are clipped. .search-content is an absolutely placed 200px dropdown whose items are cut
        ' off with an ellipsis, and .active uses a fixed blue.
        css.Add("
*, *:before, *:after {
box-sizing: border-box;
}
html, body {
max-width: 100%;
overflow-x: hidden;
}
body {
background: #ffffff;
FONT-FAMILY: Segoe UI;
font-size: 10pt;
overflow-y: auto;
overflow-x: hidden;
padding:0px;
margin:0px;

}
ul.search-menu{
list-style:none;
margin:0px;
padding:0px;
 white-space: nowrap;
 overflow: hidden;
 width: calc(99%);
 border-left:    1px solid #E9F3FD;
 border-right:  1px solid #E9F3FD;
 border-bottom: 1px solid #E9F3FD;
 
}
ul.search-menu li {
cursor: pointer;
color:black;
font-family:Segoe UI;
font-size:13px;
margin:0px 7px;
padding:2px 2px 3px 0px;
 
}
.search-content {
 min-width: 160px;
 padding: 1px;
 position: absolute;
 background-color: #f9f9f9;
 min-width: 160px;
 z-index: 1;
 width:200px;
   
}
.search-item {
padding: 5px 10px !important;
color: rgb(67, 70, 81);
float: none !important;
position: relative;
margin:0px !important;
display:block;
     overflow: hidden;
 text-overflow: ellipsis; 
}
.search-item:hover {
background-color: rgb(238, 243, 255);
}
.search-item.no-hover:hover {
background-color: rgb(255, 255, 255);
}
.search-item.active, .search-item.active:hover {
background-color: #007ACC;
color:white;
}
ul li .search-val{
font-weight:bold;
}
")
        Return css.Value
    End Function

    Shared Function GetSearchTicketThemeCSS() As String
        ' All three colours are worked out before building. headerBackColor is used twice: once
        ' for the dropdown background and once for the hover state of no-hover items. Those items
        ' therefore show no change when hovered in the dark theme.
        Dim chatBgColor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim headerForeColor As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim headerBackColor As String = FromColor(Template.LEFT_MENU_COLOR)
        Dim css As New XElement(XName.Get("css", ""))
        css.Add("
body.dark-theme{
background:")
        css.Add(chatBgColor)
        css.Add(";
color: ")
        css.Add(FromColor(Template.FORE_COLOR))
        css.Add(";
}
body.dark-theme  ul.search-menu{
 border-left:   1px solid #404040; 
 border-right:  1px solid #404040; 
 border-bottom: 1px solid #404040; 
 }
body.dark-theme .search-content {
 background: ")
        ' The dropdown loses its border in the dark theme and takes the left menu colour as its
        ' background.
        css.Add(headerBackColor)
        css.Add(";
border:solid 0px;
}
body.dark-theme .search-item {
color:")
        css.Add(headerForeColor)
        css.Add(";
}
body.dark-theme .search-item:hover {
background: ")
        ' Hovered items use the template's row selection colour.
        css.Add(FromColor(Template.ROW_SEL_BG_COLOR))
        css.Add(";
}
body.dark-theme .search-item.no-hover:hover {
background: ")
        css.Add(headerBackColor)
        css.Add(";
}
body.dark-theme .search-item.active, .search-item.active:hover {
background-color: #007ACC;
color:white;

}
")
        Return css.Value
    End Function

    ''' <summary>
    ''' Unlike the ticket pages, this page puts the base styles and the dark-theme override in one
    ''' stylesheet. The body gets 10px of padding, and blockquotes indent by 15px.
    ''' </summary>
    Public Shared Function GetViewHtmlCSS()
        ' Uses the same template colour lookup as the other theme functions, so viewed content
        ' gets the same background as the chat area.
        Dim chatBgColor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim css As New XElement(XName.Get("css", ""))
        css.Add("
*{
font-family:'Segoe UI' !important;
}
body {
background: #ffffff;
FONT-FAMILY: Segoe UI;
font-size:10pt;
color: #434651;
padding: 10px;
overflow-y: auto;
overflow-x: hidden;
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
blockquote{
padding:0px;
margin:0px 0px 0px 15px;
}
body.dark-theme{
background:")
        css.Add(chatBgColor)
        css.Add(";
color: ")
        css.Add(FromColor(Template.FORE_COLOR))
        css.Add(";
}

")
        Return css.Value
    End Function

    ''' <summary>
    ''' Bundles every desk script into one string in a fixed order, separated by CRLF. The common
    ''' helpers come first and the slim scrollbar script comes last. GetMoveTabJs comes from the
    ''' shared Func module rather than from HtmlHelper. If GetDeskSlimScrollBarJS fails, it adds an
    ''' empty string, so the bundle still builds without that part.
    ''' </summary>
    Public Shared Function GetJS() As String
        Return GetCommonJS() & vbCrLf &
            GetMainJS() & vbCrLf &
            GetOpenCannedJS() & vbCrLf &
            GetAttachmentJS() & vbCrLf &
            GetFollowersJS() & vbCrLf &
            GetSplitPanelJS() & vbCrLf &
            GetTagsJS() & vbCrLf &
            GetVisitorInfoJS() & vbCrLf &
            GetMergeTicketJS() & vbCrLf &
            GetAtOperatorJS() & vbCrLf &
            GetSearchTextJS() & vbCrLf &
            BELREDOR.Common.Func.GetMoveTabJs() & vbCrLf &
            GetDeskSlimScrollBarJS()
    End Function

    ''' <summary>
    ''' Returns the shared SlimScrollBarHtml script followed by a desk-specific SLIM_FINDER
    ''' function.
    ''' </summary>
    Private Shared Function GetDeskSlimScrollBarJS() As String
        Try
            Dim js As New XElement(XName.Get("string", ""))
            ' SLIM_FINDER returns a mixed array. It holds the ticket-chats element as a plain
            ' element when that element exists. It also holds an {el, narrow:true} object for the
            ' first div in the canned response popover whose class name contains
            ' "popover-content". It adds that object only while the popover has a non-zero
            ' offsetHeight, which is 0 when the popover is display:none. indexOf matches a
            ' substring, so a longer class name containing that text also matches.
            js.Add(New XCData("
SLIM_FINDER = function () {
  var out = [];
  var ele = document.getElementById('ticket-chats');
  if (ele) out.push(ele);
  var pop = document.getElementById('au_cannedresponse');
  if (pop && pop.offsetHeight > 0) {
    /* walked inside the popover only, a handful of nodes - this page's own
       two-argument getElementsByClassName is a regex over every element in the
       document and must never run on the 400ms tick */
    var divs = pop.getElementsByTagName('div');
    for (var i = 0; i < divs.length; i++) {
      if (divs[i].className.indexOf('popover-content') > -1) {
        out.push({ el: divs[i], narrow: true });
        break;
      }
    }
  }
  return out;
};
"))
            ' Value returns the CDATA content unchanged, as plain script text.
            Dim jr = js.Value
            Return BELREDOR.Common.SlimScrollBarHtml.GetJS & vbCrLf & jr
        Catch ex As Exception
            ' Any exception is logged under this method's name and an empty string is returned.
            ' Callers that join the result then get no scrollbar script instead of an error.
            Func.LogData("GetDeskSlimScrollBarJS", ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A smaller bundle for the canned response page: the common helpers followed only by the
    ''' canned response script.
    ''' </summary>
    Shared Function GetCannedResponseJS() As String
        Return GetCommonJS() & vbCrLf & GetCannedJS()
    End Function

    ''' <summary>
    ''' A smaller bundle for the search menu: the common helpers followed only by the search script.
    ''' </summary>
    Shared Function GetSearchMenuJS() As String
        Return GetCommonJS() & vbCrLf & GetSearchJS()
    End Function

End Class
