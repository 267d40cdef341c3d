' Builds the complete stylesheet for the HTML conversation view as one string. GetMainCSS first
' turns seven image resources into source strings through EmbedImageToSourcePath. It then appends
' long literal CSS chunks to an XElement, splicing in those strings, the rules returned by
' GetContextPopupCSS and a color from Modcommon.FromColor between the chunks. The order of the Add
' calls fixes the order of the rules in the output, and that order decides which of two equally
' specific rules wins. The finished text is read back through the element's Value.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.Packet

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Takes no arguments and keeps nothing between calls, so each call rebuilds the whole
    ''' stylesheet from the resources. The result is plain CSS text, ready to be placed inside a
    ''' style block by the caller.
    ''' </summary>
    Private Shared Function GetMainCSS() As String
        ' Each image is converted once, before any CSS is written, so a value such as avatarImg
        ' can be spliced into several rules without converting it again. Every result lands
        ' between url(' and '), so it must be text a CSS url() accepts.
        Dim avatarImg = EmbedImageToSourcePath(My.Resources.avatar, "avatar.png", True)
        Dim eyeImg = EmbedImageToSourcePath(My.Resources.eye, "eye.png", True)
        Dim seenImg = EmbedImageToSourcePath(My.Resources.seen, "seen.png", True)
        Dim unseenImg = EmbedImageToSourcePath(My.Resources.unseen, "unseen.png", True)
        Dim emailImg = EmbedImageToSourcePath(My.Resources.email, "email.png", True)
        Dim unsentIcon = EmbedImageToSourcePath(My.Resources.undelivered, "undelivered.png", True)
        Dim plusImg = EmbedImageToSourcePath(My.Resources.plus, "plus.png", True)

        ' The XElement serves only as a text accumulator. Each Add of a string appends text
        ' content, and Value later returns all of that text joined in order. Because the element
        ' is never serialized, quotes and other characters in the CSS come back exactly as
        ' written.
        Dim css As New XElement("css")
        ' Inside these VB literals a doubled quote ("") produces one quote in the output, so
        ' content: "" ""; becomes content: " ";. Properties prefixed with * or suffixed with \9
        ' are the well-known hacks that only older Internet Explorer engines read; other browsers
        ' skip them.
        css.Add("
*{
font-family:'Segoe UI' !important;
}
body {
background: #ffffff;
FONT-FAMILY: Segoe UI;
font-size:10pt;
color: #434651;
padding: 0px;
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
.pull-left{
float:left;
}
.pull-right{
float:right;
}
.ticket-header-fixed{
position: fixed;
top: 0px;
left:0px;
right:0px;
padding: 10px 9px 10px 10px;
z-index: 5;
background: #f1f1f1;
}

/* Avatar begins */
.avatar {
background-image: url('")
        ' Each literal chunk ends with url(' and the next one begins with '). The embedded avatar
        ' string therefore sits between single quotes inside the .avatar rule.
        css.Add(avatarImg)
        ' The sprite classes use the same cell offset at two sizes. .avatar_28 picks -96px -48px
        ' on the 16px grid. .avatar30.avatar_28 scales that offset by 30/16 = 1.875, giving 96 ×
        ' 1.875 = 180 and 48 × 1.875 = 90, which matches its -180px -90px.
        css.Add("');
background-color: transparent;
width: 16px;
height: 16px;
display: inline-block;
margin: 0 4px 0 0;
padding: 0;
border: 0;
}
.avatar40 {
width: 40px;
height: 40px;
display: inline-block;
background-image: url(img/avatar40x40.png);
background-position: -0px -0px;
vertical-align: middle;
}
.avatar30 {
width: 30px;
height: 30px;
display: inline-block;
background-image: url(img/avatar30x30.png);
background-position: -0px -0px;
vertical-align: middle;
}
.avatar-lg {
background-image: url('")
        ' The same avatar string is reused here for the 64px block version. Only the box size and
        ' display mode differ from .avatar.
        css.Add(avatarImg)
        ' The layout relies on fixed numbers that must change together. The conversation list
        ' (.ticket-chats) is absolutely placed from 95px below the top to 142px above the bottom,
        ' leaving room for the fixed header and the fixed reply area. The subject is fixed at 60px
        ' and sized calc(100% - 55px), which keeps it clear of the 25px-wide edit button placed
        ' 25px from the right edge (25 + 25 = 50 < 55). Bubbles float right (.my-message) or left
        ' (.other-message), and each draws its arrow with a 10px border triangle.
        css.Add("');
background-color: transparent;
width: 64px;
height: 64px;
display: block;
margin: 0 4px 0 0;
padding: 0;
border: 0;
}
.avatar_28 {
background-position: -96px -48px;
vertical-align:middle;
}
.avatar30.avatar_28 {
background-position: -180px -90px;
}
.ustatus {
background-color: #999;
width: 10px;
height: 10px;
display: inline-block;
margin: 0;
border-radius: 50%;
margin-right: 3px;
}
.ustatus.online {
background-color: #32b40d !important;
}
.ticket-header-fixed .ustatus {
position: absolute;
top: 4px;
left: 11px;
border: 1px solid #fff;
}
.header-name{display: inline-block;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
vertical-align: top;
font-size: 13px;
line-height: 17px;
padding-left:5px;
}
.ticket-info-header {
padding:0px 0px 3px 3px;
}
.header-email{
font-size: 11px;
color: #797979;
margin:3px 0px 5px 4px;
display: inline-block;
}
.header-phone, .header-country, .header-localtime{
font-size: 11px;
display: block;
margin-bottom:5px;
}
.header-phone {
margin-bottom: 0px;
}
.ticket-header-status{
padding-top:5px;
}
.ticket-header-id{
padding-top:7px;
}
/* Avatar end */
.ticket-chats{
top: 95px;
left:0px;
bottom:142px;
right:0px;
padding: 0px 10px;
position:absolute;
overflow-y:auto;
}
.subject {
font-size: 19px;
/*word-wrap:break-word;*/
top: 60px;
left:5px;
position:fixed;
width: calc(100% - 55px);
white-space: nowrap; 
overflow: hidden;
text-overflow: ellipsis;
line-height: 24px;
}
.subject-border{
border-bottom:1px solid #2E7AC5;
}
.subject-edit {
top: 65px;
right:25px;
position:fixed;
width:25px;
line-height: 24px;
}
.dib {
display: inline-block;
}
.clear {
clear:both;
}
.message {
padding: 8px 20px;
border-radius: 7px;
color: black;
line-height: 20px;
clear: both;
margin-bottom: 3px;
position: relative;
max-width: 85%;
word-wrap:break-word;
}
.message::before {
border-width: 10px;
border-style: solid;
border-color: transparent transparent rgb(182, 222, 255);
border-image: none;
top: -19px;
width: 0px;
height: 0px;
right: 10px;
bottom: 100%;
position: absolute;
content: "" "";
pointer-events: none;
}
.message a{
color:#0066cc;
text-decoration:underline;
cursor:hand;
}
.my-message {
background: rgb(182, 222, 255);
float: right;
}
.other-message {
background: rgb(185, 249, 142);
float: left;
}
.other-message::before {
left: 10px;
border-bottom-color: rgb(185, 249, 142);
}
.my-message.email {
background: #f5fbff;
border:solid 1px rgb(181, 222, 255);
border-radius: 0px;
}
.other-message.email {
background: #f6fff0;
border:solid 1px rgb(33, 186, 69);
border-radius: 0px;
}
.other-message.email   span {
color:black;
}
.my-message.email::before, .other-message.email::before {
border-width: 0px;
}
.message img{
max-width:100%;
}
.message-data {
clear: both;
margin-top: 2px;
margin-bottom: 13px;
}
.message-data.email {
margin-bottom: 6px;
}
.message-data-time {
color: rgb(168, 170, 177);
padding-left: 6px;
font-size: 8pt;
}
.content-only {
white-space: pre-line !important;
}
.content-only img {
max-width: 100% !important;
height: auto;
display: block;
overflow: hidden;
}
.nopreline {
white-space:normal !important;
}
.message ul {
list-style-type: disc; 
margin: 1em 0; 
padding-left: 40px;
}
.align-right {
text-align: right;
}
")
        ' The context-popup rules are placed after the message rules and before the
        ' Bootstrap/tooltip section. Any equally specific selector repeated on either side is
        ' resolved by this position.
        css.Add(GetContextPopupCSS())
        ' Within one block, a later declaration replaces an earlier one. .tooltip sets
        ' display:block and then display:none, so tooltips are hidden until a more specific or
        ' inline style shows them. .internal-notes recolors both the bubble and its ::before arrow
        ' so the two stay the same yellow.
        css.Add("
/* Bootstrap */
.caret {
display: inline-block;
width: 0;
height: 0;
margin-left: 2px;
vertical-align: middle;
border-top: 4px dashed;
border-top: 4px solid \9;
border-right: 4px solid transparent;
border-left: 4px solid transparent;
}
.label {
display: inline;
padding: .2em .6em .3em;
font-size: 75%;
font-weight: bold;
line-height: 1;
color: #fff;
text-align: center;
white-space: nowrap;
vertical-align: baseline;
border-radius: .25em;
}
/* End Bootstrap */
.ticket-status {
display: inline-block;
margin-right:5px;
}
.ticket-status span{
padding: 5px 5px;
display: inline-block;
border-radius: 10px;
/*color:white;*/
color: rgba(0, 0, 0, .5);
}
/*.ticket-status span.open {
background-color:rgb(0, 128, 0);
}
.ticket-status span.progress {
background-color:rgb(153, 51, 0);
}
.ticket-status span.pending {
background-color:rgb(0, 204, 255);
}
.ticket-status span.closed {
background-color:rgb(51, 51, 0);
}
.ticket-status span.trash {
background-color:rgb(81, 45, 168);
}
.ticket-status span.spam {
background-color:rgb(229, 57, 53);
}*/
/** Tooltip **/
.tooltip {
position: absolute;
z-index: 1070;
display: block;
font-family: ""Helvetica Neue"", Helvetica, Arial, sans-serif;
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
/*max-width: 200px;*/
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
.tooltip-list li .name, .tooltip-list li .date{
color:#ffffff;
}
/** End Tooltip  **/
.internal-notes {
background-color:#fcff90;
}
.internal-notes::before {
left: 10px;
border-bottom-color: #fcff90;
}
.seenText{
position: absolute;
right:0px;
bottom:3px;
height: 8px;
}
.eyeIcon{
background: url('")
        ' The eye, unseen and seen icons are each 12×8px, matching the 8px height of .seenText.
        ' Because .message is position:relative, .seenText is anchored to the bottom-right corner
        ' of its own bubble rather than to the page.
        css.Add(eyeImg)
        ' The selector .unseenIconhi is used exactly as it stands; only elements carrying that
        ' class get the unseen image.
        css.Add("');
height: 8px;
width: 12px;
display: inline-block;
vertical-align: top;
}
.unseenIconhi
{
background: url('")
        ' Only the image differs from the eye icon rule; the size and alignment are repeated.
        css.Add(unseenImg)
        css.Add("');
height: 8px;
width: 12px;
display: inline-block;
vertical-align: top;
}
.seenIcon{
background: url('")
        ' The seen icon follows the same 12×8px box as the other read-state icons.
        css.Add(seenImg)
        ' .sentEmail and .unsentEmail sit 3px from the right and 5px from the bottom of the
        ' bubble, like .seenText. Their heights (11px and 14px) match the heights of the icons
        ' they hold.
        css.Add("');
height: 8px;
width: 12px;
display: inline-block;
vertical-align: top;
}

.viewCount{
font-size: 9px;
cursor: default;
/*padding:-4px 4px 0px 2px;*/
display: inline-block;
height: 8px;
vertical-align: top;
margin:-4px 4px 0px 2px;
}
.name_blue{
color:#428bca !important; 
}
.sentEmail {
position: absolute;
right: 3px;
bottom: 5px;
height: 11px;
}
.emailIcon {
background: url('")
        ' The email image fills a 14×11px box inside .sentEmail.
        css.Add(emailImg)
        ' The unsent state uses a separate container with a 14px height, so its 14×14px icon fits
        ' without clipping.
        css.Add("');
height: 11px;
width: 14px;
display: inline-block;
}
.unsentEmail {
position: absolute;
right: 3px;
bottom: 5px;
height: 14px;
}
.unsentIcon {
background: url('")
        ' The undelivered image is square (14×14px), unlike the 14×11px sent-email icon.
        css.Add(unsentIcon)
        ' The next block covers previous-message loading, assignee and settings popovers, alert
        ' boxes and followers. .top_load and .previous_message both sit at left:49% in the same
        ' top spot, and the loader starts with display:none. The settings dropdown content is also
        ' hidden until shown, and uses z-index 1 to appear over neighbouring header items.
        css.Add("');
height: 14px;
width: 14px;
display: inline-block;
}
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
position:absolute;
top:0px;
left: 49%;
padding:0px;
margin:0px;
overflow:hidden;
/*height:20px;*/
}
.previous_message span{
background-color:transparent;                
font-size:12px;
font-weight:bold;
cursor:pointer;
padding:0px 4px 1px 4px;
line-height:6px;
}
.previous_message_img{
top:2px;
}
.previous_message img{
display:none;
vertical-align:middle;
}
.previous_message .info{
cursor:pointer;
}
/*** End Previous Message Load ***/
/*** Assignee ***/
#au_assignee .popover-content{
width:170px;
}
.ticket_setting{
padding-top:2px;
padding-right:5px;
}
.ticket_setting img{
cursor:pointer;
width: 20px;
height: 20px;
}
.settingdropdown {
position: relative;
display: inline;
}

.settingdropdown-content {
display: none;
float:left;
position: absolute;
background-color: #f9f9f9;
min-width: 20px;
box-shadow: 0px 8px 16px 0px rgba(0,0,0,0.2);
padding:6px 6px;
z-index: 1;
}
.settingdropdown-content img{
cursor:pointer;
width: 16px;
height: 16px;
}
.moresettings{
padding: 1px 5px;
}
.moresettings img{
cursor:pointer;
}
#au_moresettings .popover-content{
width:35px;
}
#au_moresettings .popover-item img{
vertical-align:middle;
cursor:pointer;
}
.merge-ticket{
padding-right:0px;
}
.merge-ticket img{
cursor:pointer;
width: 15px;
height: 15px;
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
/*** End Assignee ***/
/*** ALERT BOX ***/
.msg_alertstatus_main{
width:100%;
float:left;
text-align:center;
padding:10px 0px;
}
.msg_screen_main{
width:100%;
float:left;
text-align:center;
padding:15px 0px;
}
.viewbutton {
    background-color: #f2711c;
    color: #fff;
    text-shadow: none;
    background-image: none;
}
.orange_button {
    background-color: #f2711c;
    color: #fff;
    text-shadow: none;
    border-radius: 5px !important;
    box-shadow:none;
    background-image: none;
    cursor:hand;
  border: none;
}
.screen_box{
 margin: 4px 10px;
padding: 5px 15px;
border-radius: 5px !important;
background: #F5F5F5;
border:1px solid rgba(34,36,38,.15);
box-shadow:0 1px 2px 0 rgba(34,36,38,.15);
-webkit-box-shadow:0 1px 2px 0 rgba(34,36,38,.15);
display: inline-block;
min-width: 250px;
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
/*** Followers ***/
#au_assignee .popover-content {
width: 170px;
}
#au_followers .popover-item{
position:relative;
border-bottom:1px solid #e6e8ea;
}
#au_followers .popover-item.no-hover{
border-bottom:0px;
}
.assignee {
padding-right: 5px;
}
.assignee-name {
border-radius: 50%;
background-color: #004b8b;
width: 20px;
height: 20px;
line-height: 18px;
color: #ffffff;
text-align: center;
cursor: pointer;
}
.assignee-popup {
float: left;
width: 16px;
height: 16px;
line-height: 14px;
margin-right: 5px;
text-align: center;
font-size: 10px;
}
#search-container {
height: 30px;
margin: 0 0px;
border: 1px solid #ccc;
position:relative;
}
#search-container .search-add {
position: absolute;
top: 10px;
right: 5px;
background-image: url(""")
        ' This rule opens url with a double quote: url(""") ends the literal as url(", and the
        ' next literal begins with "). The plus image is therefore wrapped in double quotes,
        ' unlike the single-quoted images above.
        css.Add(plusImg)
        ' The search box overlays two fields. .search-input has a transparent background and
        ' z-index 10, and sits over .search-suggestion, which is absolutely placed at 0,0 with
        ' z-index 0 and grey text. Suggestion text stays visible behind what is typed. The reply
        ' area is fixed to the bottom edge, across the full width.
        css.Add(""");
background-repeat: no-repeat;
width: 9px;
height: 9px;
cursor:pointer;
}
.search-input {
position: relative;
color: #000;
z-index: 10;
border: 1px solid #ccc;
background: transparent;
}
.search-input,.search-suggestion {
width: 90%;
border: none !important;
padding-right: 10px;
margin-right: 25px;
padding: 5px 10px;
background: transparent;
}
.search-suggestion {
position: absolute;
top: 0px;
left: 0px;
z-index: 0;
color: #ccc;
display:none\9;
}
#au_followers .popover-content{
width:250px;
}
.followers{
display:inline-block;
padding:0px 10px;
}
.followers-name {
padding: 0px;
font-size: 11px !important;
font-weight: bolder;
color: darkgreen;
vertical-align: middle;
text-align: left;
cursor:pointer;
padding-top: 2px;
}
.no-followers{
color:#797979;
}
.followers-delete{
float: right;
position: absolute;
right: 14px;
top: 9px;
display:none;
cursor:pointer;
}
/*** End Followers ***/
/*** Reply Box ***/
.reply-container {
border: solid 0px #E2E2E2;
position: fixed;
bottom: 0px;
left:0px;
right: 0px;
}
.reply-box {
min-height: 80px;
overflow-y: auto;
line-height:20px;
padding: 0px 3px;
white-space: pre-line !important;
}
.reply-notes {
background-color:#FFF6D9;
}
.reply-bottom {
height: 33px;
border-top: solid 1px #E2E2E2;
clear:both;
margin-top:3px;
}
.reply-tabs li {
float: left;
padding: 3px 10px;
color: #33475b;
border-top: 3px solid transparent;
cursor: pointer;
}

.reply-tabs li.active {
border-top: 3px solid ")
        ' Whatever text FromColor returns becomes the color token in border-top: 3px solid
        ' <color>;. It must be a valid CSS color, or the active tab loses its top border.
        css.Add(Modcommon.FromColor(Template.SELECT_BLUE_COLOR))
        ' Tag backgrounds cycle by position, with the last matching nth-child rule winning. The
        ' 6th tag matches 2n and 3n, so it gets #e74c3c. The 12th matches 2n, 3n and 4n, so it
        ' gets #34495e. The 10th matches 2n and 5n, so it gets #b7950b. The 1st and 7th keep the
        ' default green. Rules prefixed with body.dark-theme or body.single-view apply only while
        ' the body carries that class. #signature.hide adds !important so it outranks any later
        ' display setting.
        css.Add(";
}
.reply-tabs li.hidee {
display:none;
}
.reply-tabs li.showw {
display:block;
}

.reply-tabs li.disabled {
opacity: 0.4;
cursor: not-allowed;
}
.reply-send {
float: right;
padding: 5px;
}
.reply-toolbar{
height:27px;
background-color: #FFFFFF;
border-bottom:solid 1px #AACBE8;
width:100%;
padding:5px 10px;
}
.reply-toolbar-items{
float:right;
}
.reply-toolbar-items li{
float:left;
padding:0px 5px;
cursor:pointer;
}
#reply-typing-box{
clear: both;
float:left;
padding:2px;
font-size:11px;
color:#888888;
width: 90%;
overflow: hidden;
text-overflow: ellipsis;
white-space: nowrap;
}
.btn-reply{
display:none;
}
.reply-attachemnt-list{
width:100%;
padding:5px 0px;
display:none;
}
.reply-attachemnt-list li{
line-height:20px;
display:inline;
width:200px;
padding:0px 5px;
}
.reply-attachemnt-list li img{
cursor:pointer;
}
#reply-load{
display:none;
}
/*** Reply Box ***/
/*** Splitter Panel  ***/
.splitter{
height:5px;
min-height: 2px;
width:100%;
cursor: row-resize;
background-color:#FFFFFF;
}
.splitter.column {
width: 5px;
height: 100%;
cursor: col-resize;
min-width: 2px;
float:left;
margin-left:-5px;
}
/*** End Splitter Panel  ***/
/*** Custom Tags ***/
.custom-tags{
display:inline-block;
}
ul.tags, ul.add-tags, ul.contact-tags {
display:inline-block;
padding-left:2px;
/*flex-wrap: wrap;*/
}
ul.tags li, ul.contact-tags li{
display: inline-block;
color: #fff;
padding: 1px 3px;
font-size: 11px;
line-height: 15px;
/*white-space: nowrap;*/
margin-right:3px;
}
ul.tags > li{
background: #239b56;
}
ul.tags > li:nth-child(2n+0){
background: #8e44ad;
}
ul.tags > li:nth-child(3n+0){
background: #e74c3c;
}
ul.tags > li:nth-child(4n+0){
background: #34495e;
}
ul.tags > li:nth-child(5n+0){
background: #b7950b;
}
ul.tags > li > img{
padding-left:3px;
cursor:pointer;
}
ul.add-tags{
padding-left:5px;
}
ul.add-tags li{
display: inline;
}
ul.contact-tags li{
max-width: 60px;
text-overflow: ellipsis;
overflow: hidden;
white-space: nowrap;
color: #2185d0;
border: solid 1px #2185d0;
border-radius: .28571429rem;
}
ul.contact-tags > li > img {
vertical-align: text-top;
padding-right: 3px;
}
.recent-contact-tags ul.contact-tags li {
background-color: #2185d0;
border-color: #2185d0;
color: #fff;
border-radius: .28571429rem;
position: relative;
padding-left:5px;
padding-right:20px;
/* consistent horizontal + vertical gap so tags aren't crowded */
margin-right:8px;
margin-bottom:8px;
vertical-align:middle;
}
ul.contact-tags li.noborder{
border: 0px;
max-width: 100px;
background-color: #ffffff;
border-color: unset;
color: unset;
border-radius: unset;
position: relative;
padding-right:0px;
margin-bottom:0px;
/* extra gap between the ""Add Tag"" field and the first tag */
margin-right:18px;
}
ul.contact-tags > li > img {
vertical-align: text-top;
padding-right: 3px;
}
.recent-contact-tags ul.contact-tags > li > img {
cursor:pointer;
position:absolute;
right:1px;
top:6px;
display:none;
}
/* gap between the ""Contact Tags"" header and the tags row below it */
.recent-contact-tags-more{
margin-top:10px;
}
.add-tag-input{
border:0px;
border-bottom: solid 1px black;
background-color: transparent;
width: 70px;
font-size: 11px;
display:none;
}
.recent-contact-tags .add-tag-input {
border:0px;
}
.add-tag-input::placeholder{
color:blue;
opacity: 1;
}
.add-tag-input:-ms-input-placeholder {
color:blue;
}
.add-tag-img{
cursor:pointer;
padding-top:3px;
padding-right:4px;
}
/*** End Custom Tags ***/
.radius-box {
background: rgba(255,255,255,0.75);
color: #201F1F;
border: 0px !important;
padding: 5px 10px;
border-radius: 25px;
}  
.radius-box.alert{
background-color:#f2dede;
color: #a94442;
}
.radius-box.waiting{
color: #8a6d3b;
background-color: #fcf8e3;
}
.radius-box.success{
color: #3c763d;
background-color: #dff0d8;
}
.server-status{
position: fixed;
top: 60px;
left: 40%;
z-index: 1000;
}
.show{
display:inline;
}
.hide{
display:none;
}
.ticket-loading{
position:absolute;
top:0px;
left:0px;
padding:5px;
background-color:white;
display:none;
}
.ticket-processing{
position:absolute;
top:0px;
left:0px;
padding:5px;
background-color:white;
display:none;

}
.ticket-processing img {
margin-top: 0px;
margin-left: 5px;
width: 13px;
height: 13px;
vertical-align: middle;

}
.ticket-stop {
display: inline-block;
width: 12px;
height: 12px;
margin-left: 8px;
vertical-align: middle;
border-radius: 3px;
background-color: #D32F2F;
cursor: pointer;
}
.ticket-stop:hover {
background-color: #B71C1C;
}
body.dark-theme .ticket-stop {
background-color: #FF6B6B;
}
body.dark-theme .ticket-stop:hover {
background-color: #FF5252;
}
.my-deartment-name,.my-product-name,.mysub-department-name{
cursor:pointer;
padding:0px 3px;
}
.sub-department-name{
padding-left: 3px;
padding-right: 4px;
bottom: 2px;
position: relative;
}
.department-name,.product-name{
padding-left: 3px;
padding-right: 4px;
}

.my-product .img-product{
vertical-align:bottom;
}
.sub-department .img-department{
vertical-align:bottom;
}
#signature{
margin: 0px;
padding: 10px;
background: #fbfbfb;
display:none;
line-height:17px;
}
#signature.hide {
display: none !important;
}
#au_at .popover-item{
color: rgb(67, 70, 81);
}
#au_at .popover-item.active{
background-color:#DCDCDC;
}
.to-email{
color:rgb(168, 170, 177);
padding-left:40px;
font-size: 12px;
}
/*** Search Text ***/
#search-box{
position:absolute;
right:0px;
top:2px;
background-color:#f2f2f2;
padding:3px 0px 3px 5px;
display:none;
}
#search-box ul{
list-style: none;
}
#search-box ul li{
display:inline-block;
vertical-align:top;
position:relative;
}
#search-box ul li.s-min-width{
width:18px;
}

#search-box img{
vertical-align:middle;
}
#search-box input[type='text']{
border:0px;
background-color:#f2f2f2;
outline:0px;
}
body.dark-theme #search-box, body.dark-theme #search-box input[type='text'] {
background-color:#ddd;
}
#search-box .s-arrow{
padding-left:0px;
}
#search-box .img-abs{
position:absolute;
top:6px;
padding-right:5px;
}
#search-box .img-abs-search{
top:3px;
}
#search-box .img-abs-prev{
top:7px;
}
#search-box .img-cur{
cursor:pointer;
}
.find_selected{
background-color:#7646FE;
color:#ffffff !important;
}
.highlight{
background-color:#FF6700;
color:#ffffff !important;
}
#search-no-match{
background-color:grey;
color:white;
border-radius:25px;
padding:5px 10px;
position:absolute;
top:-27px;
right:0px;
display:none;
}
img.disabled{
cursor:not-allowed !important;
}
/*** End Search Text ***/
.viewhtml-box {
position: absolute;
right: 3px;
z-index: 1000;
}
.viewhtml-box .v-arrow{
cursor:pointer;
}
.viewhtml-box ul{
margin:0px;
padding:0px;
list-style:none;
}
body.single-view .ticket-header-fixed .ustatus{
left:22px;
}
.header-image{
padding-left:29px;
display:none;
}
body.single-view .header-image {
display:block;
}
.ticket-header-name{
position:relative;
}
body.single-view .ticket-header-name {
padding-left:11px;
}
.header-icons {
padding: 5px 0px;
cursor: pointer;
}
.header-icons ul{
list-style:none;
}
.header-icons ul li{
display:inline-block;
padding:3px 3px 3px 10px;
}
.header-icons li.bg-danger-hover:hover {
background-color: #dc3545;
}
")

        ' Value returns every text piece added above, joined in call order. The returned
        ' stylesheet follows exactly the sequence of the Add calls.
        Return css.Value
    End Function


End Class
