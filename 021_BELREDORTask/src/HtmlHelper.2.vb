' Builds CSS text for the task views at run time. GetDetailThemeCss turns shared template colors
' into CSS color strings through FromColor and splices them into a dark-theme style block written
' as a VB XML literal. It then appends three more style sheets produced elsewhere. GetTaskListCSS
' returns a fixed light-layout sheet the same way. Both take the literal's Value, so only the
' element's text content reaches the caller, not its tags. Colors are read from shared fields on
' each call, so the text reflects whatever template index and color fields are set at that moment.
Imports Newtonsoft.Json.Linq
Imports BELREDOR.Common.HtmlHelper
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.Template

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Returns one string with four parts joined by CRLF: the dark-theme block below, then
    ''' GetRomeDarkThemeCss output, GetFilterMenuThemeCSS output, and the common button CSS scoped
    ''' to "#row7". Later rules of equal specificity win in CSS, so the appended sheets can override
    ''' rules built here. Moving a rule from one part to another can therefore change which color
    ''' applies.
    ''' </summary>
    Public Shared Function GetDetailThemeCss() As String
        ' The image call runs on every invocation, before any color is read, and its return value
        ' is discarded. The style block built below names no image file, so this call is kept only
        ' for whatever it does with the resource and the "timeimgg2.png" name.
        EmbedImageToSourcePath(My.Resources.historyy, "timeimgg2.png")
        ' TEMPLATE_COLORS is indexed in two dimensions: TEMPLATE_COLOR_INDEX picks the row and
        ' column 0 supplies the background. That background is used for the page, project name,
        ' form controls, control boxes and search-user items. The index is read here and not
        ' stored, so changing it later has no effect on CSS already returned, and the method must
        ' be called again.
        Dim color_BACKGROUND As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        ' Each color is converted once into a local so the literal can reuse it. The header
        ' foreground, for example, feeds four selectors: project name, text input, the status
        ' fields and assignee name. Whatever FromColor returns is inserted verbatim, so it must
        ' already be valid CSS color syntax.
        Dim color_HEADER_FORE As String = FromColor(HEADER_FORE_COLOR)
        Dim color_PERSONAL_MESSAGE_FORE As String = FromColor(PERSONAL_MESSAGE_FORE_COLOR)
        ' The panel split color is used only as the 1px border of the status, percentage and
        ' priority fields.
        Dim color_PANEL_SPLIT_COLOR As String = FromColor(PANEL_SPLIT_COLOR)
        ' The disabled color fills the background of those same status, percentage and priority
        ' fields.
        Dim color_disabled As String = FromColor(DISABLED_COLOR)
        ' The control separator color backs both the reminder round box and the reminder-time
        ' popover.
        Dim color_CONTROL_SEP_COLOR As String = FromColor(CONTROL_SEP_COLOR)
        ' The header color appears only on the bottom border of an active control box, replacing
        ' the fixed #303030 border of inactive boxes.
        Dim color_HEADER_COLOR As String = FromColor(HEADER_COLOR)

        Return <style>
body.dark-theme {
background:<%= color_BACKGROUND %>;
}
body.dark-theme .project-name{
background:<%= color_BACKGROUND %>;
color: <%= color_HEADER_FORE %>;
}
body.dark-theme .caption, body.dark-theme .absolute-caption{
color:<%= color_PERSONAL_MESSAGE_FORE %>;
}
body.dark-theme .form-control {
background:<%= color_BACKGROUND %>;
}
body.dark-theme .control-box{
/*border-bottom: 1px solid #404040;*/
background:<%= color_BACKGROUND %>;
border-bottom: 1px solid #303030;
}
body.dark-theme .control-box.active {
border-bottom: 1px solid <%= color_HEADER_COLOR %>;
}
body.dark-theme .text-input {
/*background:<%= color_BACKGROUND %>;*/
background-color:transparent;
color: <%= color_HEADER_FORE %>;
}
body.dark-theme .reminder-box .text-input{
background-color:transparent;
}
body.dark-theme ul.search-user  li.noborder {
background:<%= color_BACKGROUND %>;
}
body.dark-theme .lstatus , body.dark-theme .lpercentage, body.dark-theme .lpriority{
outline: 0px;
border: 1px solid <%= color_PANEL_SPLIT_COLOR %>;
border-image: none;
box-shadow: none;
color:<%= color_HEADER_FORE %>;
background-color:<%= color_disabled %>;
}
body.dark-theme .assignee-name{
color: <%= color_HEADER_FORE %>;
}
body.dark-theme .created-by, body.dark-theme .created-time{
color:<%= color_PERSONAL_MESSAGE_FORE %>;
}
body.dark-theme .reminder-round-box{
background-color:<%= color_CONTROL_SEP_COLOR %>;
}
body.dark-theme #au_remindertime.popover{
background-color:<%= color_CONTROL_SEP_COLOR %>;
border: solid 1px #474747;
}
</style>.Value + vbCrLf +
               GetRomeDarkThemeCss() + vbCrLf +
               GetFilterMenuThemeCSS() + vbCrLf +
               BELREDOR.Common.HtmlHelper.GetNewButtonThemeCSS("#row7")


    End Function

    ''' <summary>
    ''' Returns the light layout sheet for the task panel, list rows, search box, status checkboxes
    ''' and approval buttons. No computed value is spliced into the literal, so the text is
    ''' identical on every call. With no As clause the result is typed as Object, and callers get
    ''' the string through that type.
    ''' </summary>
    Private Shared Function GetTaskListCSS()
        Dim color_ROW_DISABLED_BG As String = FromColor(ROW_DISABLED_BG_COLOR)
        ' Worked values in this sheet: .max-lines pairs max-height 2.7em with line-height 1.35em,
        ' so exactly two lines show before overflow is hidden (about 35px at the 13px font). The
        ' add-task table uses calc(89vh - 120px) against calc(89vh - 3px) for the plain list,
        ' making it 117px shorter; on an 800px viewport that gives 592px versus 709px. The
        ' checked-state rule uses the ~ sibling selector, so the checkbox input must precede
        ' .checkmark inside .container in the markup or the green fill never appears.
        Return <css>
/* Theme */
.dark-bg {
background: #1E1E1E;
color: white;
}

.light-bg {
background: #fafafa;
}
#task-panel .task-bg {
background: #f9f8f8;
}
/* End Theme */
.ot-login {
padding-top: 50px;
}
.btnActive {
border: 1px solid green;
background-color: rgb(61, 155, 64);
}
.btnInactive {
border: 1px solid lightgray;
background-color: rgb(70, 167, 73);
}
.input-icon {
position: relative;
}
.input-icon input {
padding-left: 33px !important;
}
.input-icon i {
color: #ccc;
display: block;
position: absolute;
margin: 8px 2px 4px 8px;
width: 16px;
height: 16px;
font-size: 16px;
text-align: center;
}
.remove-list-style {
list-style: none;
margin: 0px;
padding: 0px;
}
/*.task-closed {
margin-left: 5px;
margin-top: 5px;
}*/
.task-closed-div {
height: 57px;
position: absolute;
padding: 3px 0px 0px 5px;
}
.task-project {
line-height: 1;
padding-top: 3px;
padding-bottom: 5px;
}
.task-listing {
list-style: none;
margin: 0 0 8px 0;
padding: 0px;
}
.task-radius {
border-radius: 8px;
}
.sub-task-list {
list-style: none;
margin: 0px;
padding: 5px 5px 5px 15px;
}
.input-icon.right input {
padding-left: 12px !important;
padding-right: 33px !important;
}
.input-icon.right i {
right: 8px;
float: right;
}
.alltabs {
float: left;
}
.alltabs span.default {
color: #333;
text-decoration: none;
}
.alltabs span.select {
color: blue;
}
.show-login{
display:block !important;
}
.login {
margin-top: 100px;
}
.vltext {
width:250px;
font-size:12px;
left:20px;
padding: 6px 2px;
display: inline-block;
border: 1px solid #ccc;
border-radius: 4px;
box-sizing: border-box;
margin-top: 5px;
}
.editTask {
font-size:14px;
color:black;
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
white-space: nowrap;
}
.vitem{
text-decoration:none;
margin:0px;
padding:0px;
}
.logLink {
text-decoration: none !important;
}
.udropdown-content {
top: 42px;
right:25px;
display: block;
position:absolute;
background-color: white;
/*width:245px;*/
height:100px;
min-width: 245px;
min-height:40px;
overflow: auto;
z-index: 1;
border: 1px solid #DDDDDD;
}
.forward-dropdown {
left: 7px;
top: 70px;
}
.udropdown-content div:hover {
background-color: #CFE4F2;
}
.vuser-list{
color: #000000;
display: block;
height: 30px;
padding: 5px 5px 0 5px;
position: relative;
}
.vphoto{
height:50px;
}
.add-task-wrap{
text-align:center;
}
.add-task-icon {
margin:6px 0px 2px 0px;
display: inline-block;
padding:4px 10px;
text-align:center;
border:1px dashed #c2cbdb;
border-radius:8px;
background:#ffffff;
cursor: pointer;
font-size:11px;
font-weight:600;
color:#6b7484;
line-height:20px;
white-space:nowrap;
}
.add-task-icon:hover{
border-color:#7aa7f5;
background:#f6f9ff;
color:#3d86f0;
}
.add-task-plus{
display:inline-block;
font-size:13px;
font-weight:700;
line-height:18px;
margin-right:4px;
vertical-align:middle;
margin-top:-2px;
}
.add-task-label{
display:inline-block;
line-height:20px;
vertical-align:middle;
}
.add-task-icon img{
cursor: pointer;
vertical-align: middle;
}
.task-number {
font-size:9px;
float: right;
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
color: #BABABC;
}
.task-row {
height: 40px;
}
.max-lines {
text-overflow: ellipsis;
word-wrap: break-word;
overflow: hidden;
max-height: 2.7em;
line-height: 1.35em;
font-size:13px;
font-weight:600;
color:#26303f;
margin: 0px 64px 0px 0px;
}
.max-lines pre{
font-weight:600;
font-size:13px;
}
#task-panel {
border-color: #dfdfdf;
box-shadow: none;
/*padding: 10px 10px 17px;*/
display: inline-block;
height: 100vh;
/*padding-left: 17px;*/
}
.dib {
display: inline-block !important;
}
.ac,h4 {
text-align: center !important;
}
.ar {
text-align: right !important;
}
.due{
display: inline-block;
color: forestgreen;
font-size: 11px;
padding-top: 0px;
padding-bottom: 5px;
margin-right: 10px;
}
.overdue {
color: #FF0000;
}
.future{
color:#0087ff;
}
.close-due{
color: grey;
text-decoration:line-through;
}
.hold-due{
color: orange;
}
.task-status{
margin-left: 4px;
padding: 5px;
border-radius: 3px;
border:solid 1px #E0E0E0;
}
ul.task-list li:hover .task-status{
border: solid 1px #DCE0E6;
}
ul.task-list li.active .task-status{
border: solid 1px #AAC3EB !important;
}
.priority{
padding-right:2px;
}
.meeting{
vertical-align:bottom;
padding-right:6px;
box-sizing:content-box;
width:16px;
height:16px;
}
.taskName {
color: #363636;
font-size: 13px;
font-family: "Arial", "Open Sans" ,Segoe UI,Calibri,Candara, sans-serif;
position:relative;
padding-left:0px;
word-wrap:break-word;
width:auto;
}
.m-t-8{margin-top:8px;}
#task-panel .listing .projName{color: gray;font-size: 11px;font-family: "Arial", "Open Sans" ,Segoe UI,Calibri,Candara, sans-serif;}
#task-panel .listing .header{margin: 5px 0;display: inline-block;width: 100%;/*height: 14px;*/}
#task-panel .listing h4{padding: 0px;margin: 0;}
#task-panel .listing{display: inline-block;/*height: 100%;*/padding: 5px;width: 100%;}
#task-panel .listing table.task-list-table{display: inline-block;margin-bottom: 0px;overflow-y: scroll;margin-top: 5px;}
#task-panel .listing table.task-list-height{height: calc(89vh - 3px)}
#task-panel .listing table.task-list-add-task{height: calc(89vh - 120px)}
#task-panel .listing table.task-list-table > tbody > tr > td{vertical-align: middle;}
#task-panel .listing table.task-list-table > tbody > tr > td:first-child{vertical-align: top;}
#task-panel .listing table.task-list-table > tbody > tr.selected td {
background: none repeat scroll 0 0 #FFCF8B;
}
.dropdown-submenu {position: relative;}
.dropdown-submenu .dropdown-menu {top: 25px;left: -15%;margin-top: -1px;display: inline-block;}
.dropdown i{background: #ccc;color: #333;padding: 0 5px;}
.form-group {margin-bottom: 5px;}
.width-50{width:48% !important;float: left;}
.width-full{width:100% !important;float: left;}
.form-control{height: 30px;padding: 3px 6px;font-size:12px;}
.chosen-container-single .chosen-single{height: 30px;line-height: 30px;font-size:12px;}
.header{
display:inline-block;
padding: 0px 0px 10px 0px;
width:100%;
}
.btn-group button {
color: white;
cursor: pointer;
float: left;
padding-left: 10px;
font-size:14px;
height:23px;
padding:1px 10px;
transition: 0.15s ease-in-out;
}
button.active {
border: 1px solid green;
background-color: rgb(61, 155, 64);
}
button.inactive {
border: 1px solid lightgray;
background-color: rgb(70, 167, 73);
}

ul.task-menu{
list-style: none;
margin: 0px;
padding: 0px;
display:inline;
}
ul.search-task{
list-style: none;
margin: 0px;
padding: 0px;
display:inline;
}
ul.task-menu li {
cursor: pointer;
display:inline-block;
/*color:#808080;*/
color:black;
font-family:Segoe UI;
font-size:13px;
margin:0px 7px;
padding:2px 2px 3px 2px;
position: relative;
}
ul.task-menu li.active{
/*color: #0332CC;
border-bottom:solid 2px #1A88CE;*/
}
ul.task-menu li:hover {
/*color:#0332CC;*/
}
ul.task-menu img{
vertical-align:middle;
}
.search-close-icon {
position:absolute;
right:10px;
cursor:pointer;
/*display:none;*/
top:8px;
}
.searchtask  {
cursor: pointer;
display: inline-block;
font-family:Segoe UI;
width:18px;
height:20px;
padding-top:5px;
}
.taskboard  {
cursor: pointer;
display: inline-block;
font-family:Segoe UI;
width:18px;
height:18px;
padding-top:5px;
left:-3px;
}
.task-left{
width:100%;
float:left;
padding: 5px 10px;
height:0px;
}
 #task-search-list{
/*border: 1px solid #E9F3FD;*/
border: 1px solid rgba(0, 0, 0, 0.2);
background-color: #FFFFFF;
cursor: text;
height: auto;
max-height: 100px;
overflow-y: auto;
margin: 0;
position: absolute;
z-index: 2;
border-radius: 0px;
width: 100%;
left:-1px;
top:26px;
display:none;
}
#task-search{
border: 1px solid #D3D3D3;
background-color: #FFFFFF;
cursor: text;
margin: 0;
padding: 3px 10px;
position: relative;
/*z-index: 1;*/
}
#task-search.active {
border: 1px solid #428BCA;
}
#task-search input {
background: none repeat scroll 0 0 rgba(0, 0, 0, 0) !important;
border: 0 none !important;
box-shadow: none;
color: #555555;
height: 20px;
margin: 0;
outline: 0 none;
padding: 2px 25px 4px 4px;
width: 100%;
}
.user-list{
cursor:default;
padding:3px 0px;
}
.user-list:hover, .user-list.active {
background-color: #0078D7;
color: #ffffff;
}
.user-name{
position: absolute;
vertical-align: middle;
padding-top:6px;
padding-left:10px;
font-size:13px;
}
img.circle-photo {
margin-top:5px;
border-radius: 50%;
width: 16px;
height: 16px;
display:inline;
cursor:default;
margin-left:5px;
}
.task-list img.circle-photo {
width: 28px;
height: 28px;
margin-top: 0px;
margin-left: 0px;
vertical-align: middle;
border: 2px solid #ffffff;
-webkit-box-shadow: 0 0 0 1px #e2e7ef;
box-shadow: 0 0 0 1px #e2e7ef;
}
#task-search-list img.circle-photo{
width: 25px;
height: 25px;
margin-top: 0px;
}
.taskName input[type="checkbox"] {
position: absolute;
left: -2px;
}
.nopadding{
padding:0px !important;
margin:0px !important;
}
.right-nopadding {
margin-right:0px !important;
padding-right:0px !important;
}
.task-menu-selected{
background-color:#007ACC;
color:white !important;
padding:5px !important;
margin-top:3px !important;
display:inline;
}
.task-menu-selected img{
padding-left:5px;
}
.task-status-chkbox{
position: absolute;
left: 12px;
top: 11px;
bottom: auto;
padding: 0px;
width: 18px;
height: 18px;
z-index:1;
}
.task-status-chkbox .container{
padding: 0px;
margin: 0px;
font-size: 0px;
width: 18px;
height: 18px;
}
.task-status-chkbox .checkmark{
width: 18px;
height: 18px;
border-radius: 5px;
border: 2px solid #c4cad6;
background:#ffffff;
}
.task-status-chkbox:hover .checkmark{
border-color:#7aa7f5;
}
.task-status-chkbox .container input:checked ~ .checkmark{
background:#2faa55;
border-color:#2faa55;
}
.task-status-chkbox .container .checkmark:after{
left: 5px;
top: 2px;
width: 4px;
height: 8px;
border: solid white;
border-width: 0 2px 2px 0;
}
.task-status-P .status-icon{
margin-right:0px;
}
/* Approval buttons container */
.approval-actions {
padding-top: 9px;
padding-left: 0px;
}
.icon-approve,
.icon-reject {
display: inline-block;
width: 24px;
height: 24px;
line-height: 24px;
text-align: center;
font-size: 15px;
font-weight: bold;
border-radius: 50%;
cursor: pointer;
margin-right: 8px;
color: #fff;
}
.icon-approve {
color: #2f9e44;
background-color: #e4f5ea;
}
.icon-approve:hover {
background-color: #37b24d;
color: #fff;
}
.icon-reject {
color: #e03131;
background-color: #fbe7e6;
}
.icon-reject:hover {
background-color: #e03131;
color: #fff;
}
/* End Approval buttons container */
/* list gui fix */
/* Task list gutter: .task-container runs to right:0, so the card's right margin
   is the whole strip the slim scrollbar sits in. 12px = RIGHT_GAP*2 +
   THUMB_WIDTH_NARROW, which centres the 4px thumb with 4px clear of the card and
   4px clear of the panel edge - the same strip the Drive list leaves. */
ul.task-list li{
margin-right: 12px;
}
/* list gui fix */
</css>.Value
    End Function
End Class
