' Builds the stylesheet for the leave administration pages as one plain CSS string. It covers the
' shared layout, the editable type and holiday tables, the colour-picker dropdown, the approval
' cards, the custom select boxes, the date popovers, and the leave-report user search with its
' chips and suggestion list. The text is kept in a VB XML literal inside an XElement and read back
' through Value. The element therefore only holds the text, and the result carries no XML markup.
' Nothing is cached or shared between calls.
Imports BELREDOR.User
Imports BELREDOR.Packet
Imports System.Security.Cryptography

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Shared and stateless. It takes no input and builds a new XElement on each call, so every
    ''' call returns identical text. Callers can request it at any point without setup or call-order
    ''' concerns. Changing the look means editing the literal below; the markup that uses these
    ''' class names and IDs is generated elsewhere and must stay in step with them.
    ''' </summary>
    Public Shared Function GetMainCSS() As String
        ' The element name "css" never reaches the output, because only Value is read at the end.
        ' Any name would give the same string.
        Dim xsAllCSS As New XElement("css")

        xsAllCSS.Add(
            <![CDATA[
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
padding: 20px;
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
.caption-bold {
font-weight:600;
width:auto;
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
.p-left-0{
padding-left: 0px;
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
.event-table{
width:100%;
font-size: 10pt;
}
.event-table thead{
font-weight:700;
}
.event-table td{
border-bottom:solid 1px #ddd;
vertical-align:top;
}
.event-table tbody tr:hover{
cursor:pointer;
background-color:#f7f7f7;
}
.leave-summary tbody tr:hover{
cursor:default;
}
#approver-list{
position:relative;
}
.approver-add{
position:absolute;
top:30px;
right:11px;
cursor:pointer;
}
.report-box{
position:relative;
}
.report-zoom, .export-report{
top: -28px;
right: 15px;
position: absolute;
cursor: pointer;
}
.export-report{
right: 45px;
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
.col-3, .event-table, #holidays-display-table, #holidays-table,  #holidays-table input[type='text'], #leave-type-table, #leave-type-table input[type='text']{
background-color:#F7F7F7;
}
.col-3, .dlt-box, .name-box, .approve-buttons{
border-color:#B0B0B0;
}
.event-table tbody tr:hover{
background-color: #ececec;
}
.border-radius-0{
border-radius:0px;
}
.approver-dname{
padding-right:10px;
}
.wait-load{
position:fixed;
top:48%;
left:48%;
display:none;
}
.advanced-search{
padding-bottom:20px;
display:inline-block;
}
.advanced-search input, .advanced-search ul{
display: inline;
}
.advanced-search input[type=text] {
border: 0px !important;
padding: 5px 10px;
}
.select-wrap {
display: inline-block;
position: relative;
vertical-align: middle;
min-width: 110px;
height: 26px;
padding: 2px 22px 2px 8px;
background: #ffffff;
border: 1px solid #cfd4d9;
border-radius: 5px;
cursor: pointer;
box-sizing: border-box;
color: #222;
font-size: 12px;
overflow: hidden;
white-space: nowrap;
}
.select-label {
display: inline-block;
line-height: 20px;
vertical-align: middle;
overflow: hidden;
text-overflow: ellipsis;
white-space: nowrap;
max-width: 100%;
}
.select-chev {
position: absolute;
right: 9px;
top: 50%;
width: 6px;
height: 6px;
margin-top: -5px;
border-right: 1.5px solid #808890;
border-bottom: 1.5px solid #808890;
-ms-transform: rotate(45deg);
-webkit-transform: rotate(45deg);
transform: rotate(45deg);
pointer-events: none;
}
.hidden-select {
display: none !important;
}
.select-drop {
display: none;
position: absolute;
min-width: 110px;
background: #ffffff;
border: 1px solid #cfd4d9;
border-radius: 5px;
box-shadow: 0 2px 8px rgba(0,0,0,0.12);
z-index: 99999;
max-height: 240px;
overflow-y: auto;
padding: 2px 0;
}
.select-drop.open { display: block; }
.select-option {
padding: 3px 10px;
font-size: 12px;
line-height: 16px;
color: #222;
cursor: pointer;
white-space: nowrap;
}
.select-option:hover, .select-option.active {
background: #e8f0fe;
color: #2f80ed;
}
.lstatus{
display: none !important;
}
.lstatus, .advanced-search input[type=text] {
outline: 0px;
border: 1px solid #cfd4d9;
border-image: none;
border-radius: 5px;
color: #000000;
box-shadow: none;
background-color: #ffffff;
}
.advanced-search input[type=text] {
height: 26px;
padding: 2px 8px;
line-height: 22px;
box-sizing: border-box;
}
.lstatus:focus, .advanced-search input[type=text]:focus {
border-color: #2f80ed;
box-shadow: 0 0 0 2px rgba(47,128,237,0.15);
}
.lstatus::-ms-expand {
display: none;
}
#leave_report ul.search-user{
background-color: #ffffff;
border: 1px solid #cfd4d9;
border-radius: 5px;
margin: 6px 0 0 0 !important;
padding: 3px 6px !important;
min-height: 32px;
width: auto;
min-width: 260px;
max-width: 100%;
box-sizing: border-box;
display: inline-block;
vertical-align: middle;
list-style: none;
position: relative;
white-space: normal;
overflow: visible;
}
/* Hide the IE/legacy WebBrowser clear-button ("X") that auto-renders inside
   single-line text inputs once the user types something. The chip-level
   close icon (.close-followers) on each user pill is a separate class and
   stays — only the OS-rendered X is hidden. IE pseudo-elements are in their
   own rule so an unrecognised WebKit selector can't invalidate them. */
input::-ms-clear {
display: none !important;
width: 0 !important;
height: 0 !important;
visibility: hidden !important;
}
input::-ms-reveal {
display: none !important;
width: 0 !important;
height: 0 !important;
visibility: hidden !important;
}
input::-webkit-search-cancel-button {
display: none !important;
-webkit-appearance: none !important;
}
#leave_report .next-row-search {
display: block !important;
padding-top: 28px;
padding-left: 4px;
margin-left: 0;
text-align: left;
line-height: 32px;
}
/* Vertically centre the "Users/Departments" label with the textbox and
   pull the textbox closer to the label (less whitespace before the cursor). */
#leave_report .next-row-search > ul.search-user {
vertical-align: middle !important;
margin-left: 4px !important;
padding-left: 4px !important;
padding-right: 4px !important;
}
#leave_report .next-row-search input[type=text].search-input,
#leave_report .next-row-search input[type=text].search-suggestion {
padding-left: 0 !important;
margin-left: 0 !important;
}
/* Chips and the input slot flow flush-left inside the textbox container,
   so the cursor sits at the textbox's left edge when empty and chips line
   up from the left as they're added (same as the original working layout). */
#leave_report ul.search-user {
text-align: left;
}
/* But the suggestion-popup items must be left-aligned regardless of the
   parent container's centering — so [avatar][name] appears flush-left
   inside the popup. */
#leave_report .follower-search-list,
#leave_report .follower-search-list .user-list {
text-align: left !important;
}
/* The text the user types into the search input is left-aligned even
   though chips above it are centered. */
#leave_report input[type=text].search-input,
#leave_report input[type=text].search-suggestion {
text-align: left !important;
}
#leave_report #btnsearch {
display: inline-block !important;
float: none !important;
margin-top: 8px !important;
margin-left: 8px !important;
vertical-align: middle;
}
#leave_report .follower-search-list {
position: absolute;
top: 28px;
left: 0;
width: 260px;
height: auto !important;
min-height: 0 !important;
max-height: 200px !important;
overflow-y: auto;
border: 1px solid #cfd4d9;
border-radius: 5px;
background-color: #ffffff;
box-shadow: 0 2px 8px rgba(0,0,0,0.12);
z-index: 1001;
padding: 0;
box-sizing: border-box;
}
#leave_report .follower-search-list .user-list {
display: block;
text-align: left !important;
height: 28px;
line-height: 22px;
padding: 3px 8px;
box-sizing: border-box;
white-space: nowrap;
overflow: hidden;
}
#leave_report ul.search-user li {
list-style: none;
display: inline-block;
vertical-align: middle;
margin: 2px 10px 2px 0;
line-height: normal;
}
/* Chip pill (avatar + name + close-X) — vertically centred inside the
   32-px-tall textbox without clipping the leftmost avatar. */
#leave_report ul.search-user li.approver-margin-right > div {
display: inline-flex;
align-items: center;
vertical-align: middle;
height: 24px;
line-height: 24px;
}
#leave_report ul.search-user li.noborder {
margin: 0 !important;
padding: 0 !important;
display: inline-block;
vertical-align: middle;
position: relative;
background: transparent;
min-width: 40px;
}
#leave_report input[type=text].search-input,
#leave_report input[type=text].search-suggestion {
background-color: transparent !important;
border: 0 !important;
border-image: none !important;
border-radius: 0 !important;
height: 22px !important;
padding: 0 4px !important;
margin: 0 !important;
width: 100% !important;
box-sizing: border-box !important;
outline: none !important;
box-shadow: none !important;
}
#leave_report input[type=text].search-input:focus,
#leave_report input[type=text].search-suggestion:focus {
border: 0 !important;
outline: none !important;
box-shadow: none !important;
}
#leave_report input[type=text].search-input {
position: relative;
z-index: 2;
}
#leave_report input[type=text].search-suggestion {
position: absolute;
top: 0;
left: 0;
z-index: 1;
color: #c0c0c0;
}
.next-row-search{
display:inline-block !important;
padding: 5px 0px 0px 10px;
position:relative;
}
.ad-caption{
padding-left:10px;
}
#leave_report .start-date, #leave_report .end-date{
width:120px;
}
#status {
color: red;
font-size: 12px;
padding-left:10px;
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
.align-right{
text-align:right;
}
#au_leadvancedate.popover{
max-width:355px;
border-radius: 5px;
/* No drop shadow: the Custom row opens its calendar right below this panel, and
   the dark theme's solid #404040 shadow reads as a grey haze across the gap.
   The 1px border is the panel's edge. The ID beats body.dark-theme .popover. */
box-shadow: none;
}
#au_leadvancedate .popover-content{
width:355px;
}
#au_leadvancedate li{
float: left !important;
width:173px;
}
#au_leadvancedate .btn{
padding: 5px;
vertical-align: top;
display: inline;
}
#au_leadvancedate .popover-item{
padding: 0px !important;
}
#au_leadvancedate .popover-item a, #au_leadvancedate .popover-item.custom{
padding: 5px 10px !important;
}
#au_leadvancedate .popover-item.custom{
width:100%;
}
#au_leadvancedate .popover-item.custom:hover {
background-color:transparent;
}
.leadvancedate{
border: solid 1px #cfd4d9;
display: inline-block;
position: relative;
padding: 0 22px 0 10px;
border-radius: 5px;
background-color: #ffffff;
vertical-align: middle;
height: 26px;
line-height: 24px;
box-sizing: border-box;
cursor: pointer;
}
.leadvancedate .select-chev {
position: absolute;
right: 9px;
top: 50%;
width: 6px;
height: 6px;
margin-top: -5px;
border-right: 1.5px solid #808890;
border-bottom: 1.5px solid #808890;
-ms-transform: rotate(45deg);
-webkit-transform: rotate(45deg);
transform: rotate(45deg);
pointer-events: none;
}
.ledisplayaddate{
display: inline-block;
padding: 0 28px 0 10px;
position: relative;
border: 1px solid #cfd4d9;
border-radius: 5px;
background-color: #ffffff;
height: 26px;
line-height: 24px;
box-sizing: border-box;
vertical-align: middle;
margin-left: 4px;
}
.dt-up, .dt-down {
right: 8px;
position: absolute;
cursor: pointer;
width: 8px;
height: 5px;
display: inline-block;
}
.dt-up {
top: 5px;
border-left: 4px solid transparent;
border-right: 4px solid transparent;
border-bottom: 5px solid #808890;
}
.dt-up:hover {
border-bottom-color: #2f80ed;
}
.dt-down {
bottom: 5px;
border-left: 4px solid transparent;
border-right: 4px solid transparent;
border-top: 5px solid #808890;
}
.dt-down:hover {
border-top-color: #2f80ed;
}
.reason-box span{
display:inline-block;
}
.approver-comments{
margin: 5px 0px;
padding: 6px 12px;
border-radius: 4px;
background-color:#E5E5E5;
border:0px;
min-height: 50px;
cursor:initial;
line-height: 18px;
}
[contenteditable] {
outline: transparent solid 0px;
}
.approver-comments pre,.approver-comments p{
margin: 0px;
padding: 0px;
border: 0px;
border-image: none;
font-size: 100%;
vertical-align: baseline;
}
.comments-arrow{
color:#006AD5;
cursor:pointer;
padding-top:5px;
}
.comments-arrow:hover {
text-decoration:underline;
}
.comments-arrow img{
vertical-align:bottom;
}
.approver-comments-box{
display:none;
padding-top: 10px;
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
border: solid 1px #ffffff;
border-bottom:0px !important;
}
.tab-container ul li:hover {
border: solid 1px #2F7FCF;
}
.tab-container ul li.active {
background-color:#2F7FCF;
color:white;
font-weight: 600;
}
.tab-container ul li.active:hover {
border: solid 1px #ffffff;
}
body.manager .back-form{
top:30px;
}
body.manager .content-header{
padding-left:0px;
padding-top:15px;
}
.no-approval{
/*position:absolute;
top:0px;
left: 300px;
top:18px;*/
padding-bottom:15px;
display:none;
}
.cover-approver{
position:absolute;
background-color:rgba(234, 234, 234, 0.5);
width:100%;
height:100%;
display:none;
}
.add-leave{
font-size:12px;
padding-left:20px;
}
#leave_report_container{
overflow-y: auto;
/*position:relative;*/
}
/*.event-table thead{
position: absolute;
top: 0px;
}
.event-table{
margin-top: 38px;
}*/
.caption-sticky{
position:sticky;
top: 39px;
border-bottom:0px;
}
    /*
table.event-table tbody {
display: block;
overflow: auto;
}
    
table.event-table thead, table.event-table tbody tr {
display: table;
width: 100%;
table-layout: fixed;
}*/
.nowrap{
white-space: nowrap;
}
]]>)

        ' Value concatenates the text of the element's content, here the single CDATA node, and
        ' returns it unescaped. The result is the bare stylesheet, including the leading and
        ' trailing line breaks from the literal. It is ready to be placed inside a style element.
        Return xsAllCSS.Value
    End Function

End Class
