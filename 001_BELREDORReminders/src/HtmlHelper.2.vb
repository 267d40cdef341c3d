' Builds stylesheet text for an HTML detail view, covering its task, event, leave and reminder
' rows, attachments, header icons and popovers. GetDetailCSS returns one large fixed sheet with
' two values spliced in: an embedded arrow image and a colour derived from Template.HEADER_COLOR.
' GetNewEventRailCSS returns a second, smaller sheet that puts a drawn icon behind each form row
' and each saved-event detail row. It produces every icon through RailIcon, which turns an svg
' fragment and a colour into a CSS data URI. Both builders put their text into an XElement and
' read it back through Value, so each returns plain CSS as a String.
Imports System.Xml.Linq
Imports BELREDOR.Common


Partial Public Class HtmlHelper
    ''' <summary>
    ''' With no As clause the declared return type is Object, and the value it carries is the String
    ''' read back from the element. The sheet is rebuilt on every call; nothing is cached between
    ''' calls.
    ''' </summary>
    Private Shared Function GetDetailCSS()
        ' Whatever EmbedImageToSourcePath returns for the arrow_g resource is written unchanged
        ' inside url("...") in the select rule below. It must therefore be a string a browser
        ' accepts as a URL and must not contain a double quote. The lookup runs once per call,
        ' before the text is assembled.
        Dim arrow_g = EmbedImageToSourcePath(My.Resources.arrow_g, "arrow_g.png", True)
        ' The element only holds text. Its name never reaches the result, because only Value is
        ' read back at the end.
        Dim sCSS As New XElement(XName.Get("css", ""))

        ' In this multi-line VB literal each doubled quote yields one quote, so url(""" & arrow_g
        ' & """) becomes url("…") around the embedded path. The popover-item hover colour is the
        ' other spliced value. Rule order matters: for blocks with equal specificity, the later
        ' one wins. The first ul.task-list block sets padding-top:5px, and the second block's
        ' padding:0px resets it to 0. img.circle-photo ends up 20x20 rather than 16x16. The
        ' min-width:1000px query is placed last, so at a 1200px width .end-date becomes 30% and
        ' .end-time sits at left:30%, in place of the earlier 50%.
        sCSS.Add("
*{
font-family:'Segoe UI' !important;
}
body {
background: #ffffff;
font-family: Segoe UI;
font-size:13px;
overflow-y: auto;
overflow-x: hidden;
margin: 0px 0px;
padding:0px;
}
pre {
font-family: Segoe UI\9;
margin: 0px;
padding: 0px;
/*font-size: 10pt;*/
white-space: pre-wrap;
word-wrap: break-word;
*display:inline;
}
[contenteditable] {
outline: 0px solid transparent;
}
select::-ms-expand{
display: none;
}  
select {
display: none;
background-image:url(""" & arrow_g & """) !important;
background-repeat:no-repeat !important;
background-position:97% center !important;
background-size:10px 10px;
}  
select.form-control {
appearance: none;
}
.pull-left{
float:left;
}
.pull-right{
float:right;

}
h1.task-title{
padding: 0px 10px;
font-size: 15px;
float:right;
color:#639FD5;
}
ul.task-list {
list-style: none;
margin: 0px;
padding: 0px;
padding-top: 5px;
}
ul.task-list li {
margin: 0px;
padding: 10px;
}
.user-list{
cursor:default;
padding:3px 0px;
height:26px;
}
.user-list:hover, .user-list.active {
background-color: #0078D7;
color: #ffffff;
}
.user-name{
position: absolute;
vertical-align: middle;
padding-top:2px;
padding-left:10px;
/*font-size:13px;*/
}
img.circle-photo {
margin-top:0px;
border-radius: 50%;
width: 16px;
height: 16px;
display:inline;
cursor:default;
margin-left:5px;
}
 #assignee-search-list{
border: 1px solid rgb(195, 225, 255);
background-color: #FFFFFF;
cursor: text;
height: auto;
max-height: 100px;
overflow-y: auto;
margin: 0;
position: absolute;
z-index: 1000;
border-radius: 0px;
width: 45%;
left:10px;
display:none;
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
width: 45%;
left:10px;
display:none;
}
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
ul.task-list {
list-style: none;
margin: 0px;
padding: 0px;
}
ul.task-list li {
margin: 0px;
padding: 10px;
}
ul.search-user{
/*padding:5px;*/
padding-top: 5px;
display:inline-block;
}
ul.search-user li {
/*border-color: rgb(33, 133, 208);
border-radius: 10px;
padding: 5px 10px;
background-color: #E5F1FE;*/

margin: 2px 2px 2px 0px;
position: relative;
display:inline-block;
vertical-align:middle;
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
ul.search-user > li > img {
cursor: pointer;
padding-right:5px;
}
ul.search-user li.assignee-margin-right{
margin-right:5px;
}
.search-input {
background: none !important;
border: 1px solid rgb(204, 204, 204);
border-image: none;
color: rgb(0, 0, 0);
position: relative;
z-index: 10;
}
.search-input {
background: none;
padding: 5px 10px;
border: currentColor !important;
border-image: none !important;
width: 90%;
margin-right: 25px;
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
.caption, .absolute-caption{
/*margin-bottom:3px;
position:absolute;
top:10px;
left:5px;*/
color:#808080;
/*font-size:14px;*/
}
.absolute-caption {
margin-bottom:3px;
position:absolute;
top:10px;
left:1px;
}
.form-control {
display: inline-block;
width: 100%;
padding: 6px 12px;
/*font-size: 14px;*/
color: #000000;
background-color: #fff;
background-image: none;
border: 1px solid #ccc;
border-radius: 4px;
/*box-shadow: inset 0 1px 1px rgba(0, 0, 0, 0.075);
transition: border-color ease-in-out .15s, -webkit-box-shadow ease-in-out .15s;
transition: border-color ease-in-out .15s, box-shadow ease-in-out .15s;
transition: border-color ease-in-out .15s, box-shadow ease-in-out .15s, -webkit-box-shadow ease-in-out .15s;*/
margin: 5px 0px;
}
.text-input {
border: none;
box-shadow: none !important;
}
.text-area{
overflow:auto;
line-height:18px;
}
.text-area-description{
word-wrap:break-word;
min-height:55px;
}
.text-area-name {
word-wrap:break-word;
min-height:20px;
max-height:55px;
/*font-size:14px;*/
}
.control-box{
/*border-bottom: 1px solid #E2EFFA; 
height:35px;*/
width: 100%;
display: inline-block; 
background-color: #FFFFFF;
position:relative;
padding-top:4px;
padding-bottom:3px;
border-bottom: 1px solid #E7E6E9;
}
.control-box-60, .control-box-40{
float:left;
}
.control-box-60{
width: 60%;
}
.control-box-40{
width: 40%;
}
.control-box.noborder{
border-bottom-width: 0px !important;
}
.control-box .form-control{
padding:0px;
}
.search-user .text-input{
/*padding:0px;
margin:0px;*/
margin-top:3px;
margin-bottom:3px;
}
.followers .text-input{
padding-left:0px;
}
.assignee .text-input {
/*margin-top:4px;*/
}
.ltask-name{
/*margin-left:77px !important;*/
}
.start-date, .end-date{
/*margin-left:77px !important;
margin-top:2px;*/
}
.start-date,.start-time,.end-date,.end-time,.reminder-date,.reminder-time {
width:50%;
float:left;
}
#imgstarttime, #imgendtime, #imgremindertime{
top: 35px;
left:50%;
position: absolute;
z-index: 0
}
.start-time, .end-time, .reminder-time{
/*margin-top:2px;*/
margin-left:3px;
padding-left:17px !important;
position:absolute;
left:50%;
z-index:1;
background-color:transparent;
}
.lassignee{
/*margin-left:72px !important;*/
}
.lfollowers{
/*margin-left:72px !important;*/
}
.lstatus, .lpercentage, .lpriority{
/*margin-left:77px !important;*/
width:100px !important;
margin-top: 7px !important;
}
.lstatus{
width:200px !important;
}
.lpercentage{
/*margin-left:152px !important;*/
}
.lpriority{
/*margin-left:77px !important;*/
}

.add-load{
padding: 2px 5px 0px 0px;
display:none;
}
#more-fields{
display:none;
/*padding-top:15px;*/
}
.more-field-img{
/*margin-top:-10px;*/
cursor:pointer;
opacity: 0.5;
}
img.circle-photo {
border-radius: 50%;
width: 20px;
height: 20px;
vertical-align: middle;
}
#assignee img.circle-photo {
width: 25px;
height: 25px;
}
.assignee-name{
vertical-align:middle;
padding-left:5px;
}
.assignee-close{
vertical-align:text-bottom;
padding-left:5px;
cursor:pointer;
}
.assignee-margin-right.am-manager div{
background-color: #0084FF;
padding: 2px 5px 2px 0px;
border-radius: 10px;
}
.assignee-margin-right.am-manager div .assignee-name{
color: white !important;
}
.close-followers{
position:absolute;
z-index: 1000;
right: -1px;
top: 1px;
/*opacity: 0.5;*/
display:none;
cursor:pointer;
}
.followers li{
padding-right:8px;
}
.followers li:hover .close-followers{
display:inline;
}
.clear{
clear:both;
}
.column {
width: 50%;
float: left;
padding: 0px 10px;
}
.column-remaining{
width: calc(100% - 320px);
min-width:220px;
}
.column-100{
width: 100% !important;
}
.column-30{
width: 33.33333%;
}
.clear-padding-left{
padding-left:0px;
}
.clear-margin-left{
margin-left:0px !important;
}
#more-fields{
float:left;
width:100%;
}
.padding-top{
padding-top:15px;
}
.row2{
padding-top:20px;
}
.padding-top-20{
padding-top:25px;
}
.project-header{
position:absolute;
right:10px;
z-index:1000;
display:none;
z-index: 1;
}
.project-header img{
width:25px;
height:25px;
vertical-align:top;
float:left;
border-radius:50%;
}
/* The saved event view used to print the project here too, as a .project-header
   strip above the card. It is .ev-proj inside the hero now - see GetNewEventCSS -
   so the rules that right-aligned this one are gone. #project-header, the EDIT
   form's copy, lives in #main and is untouched by any of that. */
#row-action, #row-action .control-box {
background-color: transparent;
}
#row-action{
padding-bottom:10px;
}
.project-name{
color:gray;
font-size:15px;
/*font-weight:bold;*/
padding-left:5px;
padding-top:5px;
float:left;
}
.control-box.active {
border-bottom: 1px solid #1A88CE;
}
.status-control-box{
padding-top: 14px;
}
.created-by{
position:absolute;
left:10px;
bottom:20px;
color:#8A8A8A;
font-size: 11px;
}
.created-by-relative{
position:relative;
left: auto;
bottom: auto;
}
.created-time{
font-style:italic;
padding-left:5px;
color:#AEAEAE;
}
.margin-left-5{
margin-left:5px;
}

#status {
color: rgb(105, 105, 105);
font-size: 12px;
}
#status.alert {
color: red;
}
.reminder-box {
position:relative;
height:45px;
}
.reminder-box #imgreminder{
position:absolute;
top:7px;
z-index:0;
}
.reminder-box .text-input{
padding-left:25px;
width:80%;
position:absolute;
z-index:1;
background-color:transparent;
}
#bottom-container {
position: relative;
}
#bottom-container.fixed{
height: 20px;
position: relative;
padding: 0px;
margin:5px 0px;
margin-top:10px;
}
#bottom-container.fixed .created-by{
bottom:0px;
}
.reminder-round-box{
background-color:#eee;
height:27px;
border-radius:0.25rem;
padding:0px 10px;
width:200px;
position:relative;
}
#imgreminderarrow{
top: 1px;
left: 172px;
position: absolute;
z-index: 3;
cursor:pointer;
padding: 10px;
}
#au_remindertime.popover {
left:200px;
}
#au_remindertime .popover-content{
width: 150px
}
#au_startday .popover-content, #au_finishday .popover-content{
width: 160px;
}
#au_remindertime .popover-item{
cursor:pointer;
}
.popover-item:hover{
background-color:" & Modcommon.FromColor(Template.HEADER_COLOR) & " !important;
color:white !important;
}
/*** Calendar Actions ***/
.action-label {
font-weight: bold;
}
.action-select {
width: 200px !important;
margin-left: 10px;
margin-right: 5px;
}
.imgactions {
vertical-align: middle;
display:none;
}
.column-100.row-start-date .start-date {
width: 25%;
}
.column-100.row-start-date #imgstarttime, .column-100.row-start-date .start-time {
left: 25%;
}
#row-otheraction .padding-top {
padding-bottom: 10px;
}
#row-repeat{
user-select: none;
position:relative;
}
#row-repeat .control-box{
/*padding-left:18px;*/
}
#row-repeat .checkrepeat{
padding: 0px;
margin:0px;
position: absolute;
left: 1px;
top: 1px;
}
.choose-file{
position:absolute;
right:0px;
/*width:20px;*/
height:8px;
background-color: #e6e6e6;
border: 1px solid #8c8c8c;
display:inline-block;
text-align:center;
padding-bottom:16px;
}
#row-otheraction .caption{
line-height:20px;
}
/*** End Calendar Actions ***/
/*** File Attachment ***/
#file-attach{
display:none;
}
#file-attach .control-box {
padding:8px 0px;
}
#file-attach:hover .download-all-toggle{
visibility:visible;
}
.download-all{
padding:7px 7px 7px 7px;
display:inline-block;
color:#1A88CE;
text-decoration:underline;
cursor:pointer;
visibility:hidden;
}
.attachemnt-list {
padding: 0px;
margin:0px;
display:inline;
}
.attachemnt-list li {
padding: 2px 25px 5px 10px;
display: inline-block;
position:relative;
border-radius:25px;
margin:2px;
background-color:#4a4a4a;
background-color:blueviolet;
color:#ffffff;
line-height:20px;
}
.attachemnt-list li.nofile {
background-color:#605c5c;
}
.attachemnt-list li.border-progress{
border-bottom:solid 1px blueviolet;
}
.attachemnt-list li span {
cursor:pointer;
display:inline-block;
}
.attachemnt-list li img {
cursor: pointer;
position:absolute;
top: 12px;
right: 9px;
}
.attachemnt-list .file-progress{
border-radius:25px;
position:absolute;
width:0%;
left:0px;
top:0px;
height:100%;
background-color:#ffbf00;
opacity:0.5;
}
.file-attachment {
display:inline;
}
.file-attachment img {
cursor:pointer;
}
#file-attach .file-attachment{
margin-right: 5px;
display:inline-block;
width:18px;
height:18px;
position:relative;
}
#file-attach .file-attachment img{
position:absolute;
top:3px;
}
/*** End File Attachment ***/
.allday{
display:inline;
position:relative;
padding-left:19px;
}
.allday .checkallday{
margin: 0px;
padding: 0px;
left: 1px;
top: 0px;
position: absolute;
}
.col-repeat{
display:inline;
position:relative;
margin-left:30px;
padding-left:19px;
}
.margin-lclear{
margin-left:0px;
}
.reminder-control-box{
position:relative;
}
.nopadding{
padding:0px !important;
}

.half-day{
padding:10px;
display:inline-block;
background-color:#ffffff;
color:#000000;
margin-top:4px;
margin-right:1px;
cursor:pointer;
border:solid 1px rgb(231, 230, 233);
position:relative;
}
.half-day:hover {
background-color: rgb(247, 247, 247);
}
.half-day.active {
background-color: #318CE7;
color:#ffffff;
}
.half-day.disabled {
cursor:not-allowed;
color:#92a2b1;
}
.half-day.disabled:hover {
background-color:#ffffff;
}
.half-day-box{
display:inline-block;
margin-right:10px;
display:none;
}
#fullday{
width:100%;
text-align:center;
}
.s-caption{
font-size:11px;
}
.row-date-height{
height:59px;
}
.houronly #imgstarttime,.houronly .start-time,.houronly #imgendtime,.houronly .end-time{
left:0px;
}
.houronly .end-time{
width: 90%;
}
#main, #event_display{
/*margin-top:10px;
width:100%;
float:left;*/
position:absolute;
top: 67px;
left:0px;
right:0px;
bottom: 0px;
overflow-y: auto;
}
/*#event_display{
margin-left:0px;
display:block;
position:relative;
}*/
.input-row {
clear: left;
margin-bottom: 18px;
float: left;
}
.content-header{
font-size: 17px;
font-weight: bold;
padding: 19px 10px;
display: block;
background-color:#F3F3F3;
margin-bottom:10px;
position:fixed;
left:0px;
right:0px;
z-index:1000;
}
body.single-view .content-header{
padding-left:85px;
}
.d-caption {
background-color:#F7F7F7;
position:relative;
}
.d-caption-img{
padding-left: 28px;
}
.d-caption .u-photo{
position:absolute;
left:-7px;
top:-3px;
width: 25px;
height: 25px;
}
.d-caption-bold {
font-weight: 600;
background-color:#ffffff;
}
.d-caption-bold .d-caption, .d-combine, .d-combine .d-caption{
background-color:#ffffff;
}
.leave-color {
border-radius: 25px;
width: 15px;
height: 15px;
padding-bottom: 0px;
vertical-align: bottom;
display: inline-block;
background-color: aquamarine;
float:left;
margin-right:5px;
}
.row-sep{
border-bottom:solid 1px rgb(225, 225, 225);
width:100%;
}
.btn img{
padding-right:5px;
vertical-align:text-bottom;
}
.button-row{
padding:10px 5px 0px 10px;
}
.hday-img{
vertical-align:-1px;
}
img.approved{
width:18px;
height:18px;
vertical-align:text-bottom;
margin-left:5px;
}
.approved-thumbs{
vertical-align:bottom;
}
.button-row button{
margin-right: 5px;
}
.small{
font-size:11px;
}
.hour-img{
width:12px;
height:12px;
vertical-align:-1px;
margin-right:5px;
}
#col-noofdays{
display:none;
}
.caret{
width: 0px;
height: 0px;
margin-left: 5px;
vertical-align: middle;
border-right-color: transparent;
border-left-color: transparent;
border-top-width: 4px;
border-right-width: 4px;
border-left-width: 4px;
border-top-style: dashed;
border-right-style: solid;
border-left-style: solid;
display: inline-block;
}
.range-sep{
padding-left:10px;
}
.p-right-30{
padding-right:30px;
} 
.caret-box{
display:inline-block;
width:20px;
position:absolute;
right:0px;
top:0px;
height:33px;
padding-top:16px;
padding-left:2px;
}
.caret-box:hover {
background-color:#2586E8;
}
.extra-line-height{
line-height:18px;
}
.extra-line-height2{
line-height:21px;
}
#calendar-display-view{
margin-top:10px;
}
#main-inner, #calendar-display-view{
float:left;
width:100%;
}
#calendar-display-view table{
background-color:#F7F7F7;
font-size:13px;
width:100%;
}
#calendar-display-view table td{
border-bottom: solid 1px #ffffff;
}
#calendar-display-view table td.d-caption-bold{
border-bottom: solid 1px #F7F7F7;
}
td.noborder{
border-bottom:0px !important;
padding-bottom:0px;
}
.edit-icon, .header-icons{
position:absolute;
top:17px;
right:4px;
cursor:pointer;
padding:5px;
}
.header-icons {
top: 10px;
}
#event_display .attachemnt-list li{
padding: 1px 10px 4px 10px;
}
.padding-left-5{
padding-left:5px;
}
#txtcomments{
background-color:#F4F4F4;
border:0px;
}
#trarrowcomments{
cursor:pointer;
}
#trarrowcomments td{
color:#006AD5;
font-weight:normal;
}
#trarrowcomments td:hover{
text-decoration:underline;
}
#trarrowcomments td img{
vertical-align:bottom;
}
#loading{
position:absolute;
top:40%;
left:45%;
display:none;
}
.discussion{
padding:5px 10px 0px 0px;
cursor:pointer;
display: inline;
}
#start-date-alert{
color: #721c24;
background-color: #f8d7da;
border-color: #f5c6cb;
position:absolute;
left:0px;
bottom:-19px;
z-index:1;
padding:4px;
font-size:11px;
display:none;
}
.header-image{
position:absolute;
top:10px;
left:11px;
display:none;
}
body.single-view .header-image{
left:39px;
display:block;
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
/* Normalize all header icons to 18x18 so edit/discuss/close render at the same size. */
.header-icons ul li img{
width:18px;
height:18px;
vertical-align:middle;
}
#row-date{
position:relative;
}
#reminder-info{
position:absolute;
bottom:-12px;
left:11px;
z-index:10;
font-size:11px;
color:#808080;
display:none;
}
.white-space-pre{
white-space:pre;
}
.task-wf {
position: relative;
display:none;
top: 1px;
left: 10px;
width: 12px;
height: 12px;
overflow: hidden;
}
.task-wf img {
position: absolute;
}
@media all and (max-width:500px) {
  /*.column {
  width: 180px;
  }
  .column-100 {
  width: 370px !important;
  }*/
}
@media all and (min-width:1000px) {
.column-only-30, .end-date{
width:30%;
}
.column-70{
width:70%;
}
.end-time {
width: 70%;
}
.end-time, #imgendtime{
left:30%;
}
}
")
        ' Adding a string to the element stores it as a text node, and Value returns that text
        ' without escaping. The result is therefore exactly the assembled literal, including the
        ' characters <, > and &.
        Return sCSS.Value
    End Function

    ' One of the drawn icons as an svg data URI: 20x20 outlines with no fill,
    ' so a glyph colours by its stroke alone.
    Private Shared Function RailIcon(inner As String, color As String) As String
        ' The 16px size against the 20-unit viewBox scales the drawing by 16/20 = 0.8, so the 1.5
        ' stroke renders about 1.2px wide. Fill and stroke are set on the root and inherited by
        ' the inner shapes unless those shapes set their own. The inner markup and the colour go
        ' in as given, and the colour lands inside single quotes.
        Dim svg = "<svg xmlns='http://www.w3.org/2000/svg' width='16' height='16' viewBox='0 0 20 20' fill='none' stroke='" & color & "' stroke-width='1.5' stroke-linecap='round' stroke-linejoin='round'>" & inner & "</svg>"
        ' Percent-encoding < and > keeps the markup intact inside a URL. # must become %23, or the
        ' rest of the URI would be read as a fragment, which cuts the image off at a colour such
        ' as #2f9e4f. Every double quote becomes a single quote because the result is wrapped in
        ' url("…") next. A remaining " would end that CSS string early. The encoding runs after
        ' the colour and inner markup are merged, so both are covered.
        svg = svg.Replace("<", "%3C").Replace(">", "%3E").Replace("#", "%23").Replace("""", "'")
        ' This returns a complete CSS value rather than a bare URI, so callers drop it straight
        ' after background-image:. For example, colour #fff with inner <path d='M1 1'/> yields
        ' url("data:image/svg+xml;charset=utf-8,%3Csvg … stroke='%23fff' …%3E%3Cpath d='M1
        ' 1'/%3E%3C/svg%3E").
        Return "url(""data:image/svg+xml;charset=utf-8," & svg & """)"
    End Function

    ''' <summary>
    ''' iconColor is passed to RailIcon for every rule except the verdict marks, so one call themes
    ''' all the other icons. A #-prefixed hex value works because RailIcon encodes the #. The sheet
    ''' makes 28 RailIcon calls per invocation: 16 for #main rows, 9 for themed .ev-row classes and
    ''' 3 for verdicts.
    ''' </summary>
    Private Shared Function GetNewEventRailCSS(iconColor As String) As String
        ' The same text-holder element is used as in GetDetailCSS; only its Value is returned.
        Dim sCSS As New XElement(XName.Get("css", ""))

        ' Each rule sets only background-image. The background-color from .control-box is a
        ' separate longhand, so both apply, but a later background shorthand on these boxes would
        ' clear the icon. The form rules are scoped under #main, while the .ev-row rules apply
        ' anywhere. ICON_LIST serves description, submission comment and .ic-list alike. For the
        ' half-day row, String.Format first fills ICON_HALF_FMT's placeholders with iconColor, so
        ' the inner markup carries the colour too, and RailIcon then encodes its #. Unbalanced
        ' braces in that constant would make String.Format throw FormatException.
        sCSS.Add("
#main #row-action .control-box{ background-image:" & RailIcon(ICON_CAL, iconColor) & "; }
#main #row-title .control-box{ background-image:" & RailIcon(ICON_TITLE, iconColor) & "; }
#main #row-date .control-box{ background-image:" & RailIcon(ICON_CLOCK, iconColor) & "; }
#main #row-repeat .control-box{ background-image:" & RailIcon(ICON_REPEAT, iconColor) & "; }
#main #row-organizer .control-box{ background-image:" & RailIcon(ICON_USER, iconColor) & "; }
#main #row-attendees .control-box{ background-image:" & RailIcon(ICON_USERS, iconColor) & "; }
#main #row-description .control-box{ background-image:" & RailIcon(ICON_LIST, iconColor) & "; }
#main #row-submissioncomment .control-box{ background-image:" & RailIcon(ICON_LIST, iconColor) & "; }
#main #row-notifymsg .control-box{ background-image:" & RailIcon(ICON_INFO, iconColor) & "; }
#main #row-leavetype .control-box{ background-image:" & RailIcon(ICON_TAG, iconColor) & "; }
#main #row-halfday .control-box{ background-image:" & RailIcon(String.Format(ICON_HALF_FMT, iconColor), iconColor) & "; }
#main #row-percentage .control-box{ background-image:" & RailIcon(ICON_PCT, iconColor) & "; }
#main #row-remindme .control-box{ background-image:" & RailIcon(ICON_ALARM, iconColor) & "; }
#main #row-runapplication .control-box{ background-image:" & RailIcon(ICON_APP, iconColor) & "; }
#main #row-otheraction .control-box{ background-image:" & RailIcon(ICON_POWER, iconColor) & "; }
#main #file-attach .control-box{ background-image:" & RailIcon(ICON_CLIP, iconColor) & "; }
/* the saved-event detail rows use the same drawn icons, picked by class */
.ev-row.ic-rep{ background-image:" & RailIcon(ICON_REPEAT, iconColor) & "; }
.ev-row.ic-user{ background-image:" & RailIcon(ICON_USER, iconColor) & "; }
.ev-row.ic-users{ background-image:" & RailIcon(ICON_USERS, iconColor) & "; }
.ev-row.ic-bell{ background-image:" & RailIcon(ICON_BELL, iconColor) & "; }
.ev-row.ic-pct{ background-image:" & RailIcon(ICON_PCT, iconColor) & "; }
.ev-row.ic-flag{ background-image:" & RailIcon(ICON_FLAG, iconColor) & "; }
.ev-row.ic-list{ background-image:" & RailIcon(ICON_LIST, iconColor) & "; }
.ev-row.ic-info{ background-image:" & RailIcon(ICON_INFO, iconColor) & "; }
.ev-row.ic-clip{ background-image:" & RailIcon(ICON_CLIP, iconColor) & "; }
/* The leave verdict row. Hard coded rather than themed, and identical in both
   sheets: these are the .ev-badge verdict colours, which are already the same
   green / red / amber on light and dark, so the mark and the badge above it
   agree. A tick only ever means approved - declined gets a cross and a cancelled
   request the slashed circle, so the icon can be read without the caption. */
.ev-row.ic-ok{ background-image:" & RailIcon(ICON_TICK, "#2f9e4f") & "; }
.ev-row.ic-no{ background-image:" & RailIcon(ICON_CROSS, "#c0504d") & "; }
.ev-row.ic-canc{ background-image:" & RailIcon(ICON_BAN, "#c98a3f") & "; }
")

        ' The text comes back unescaped, exactly as assembled, with every data URI already
        ' percent-encoded by RailIcon.
        Return sCSS.Value
    End Function
End Class
