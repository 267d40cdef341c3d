Imports System.Xml.Linq
Imports System.Drawing
Imports BELREDOR.Common
Imports System.Text.RegularExpressions
Partial Public Class HtmlHelper

    Public Shared Function GetStyles() As String
        Return String.Concat(GetResetCSS(), vbCrLf, GetMainCSS(), vbCrLf, GetButtonCSS(), vbCrLf, GetFileCSS(), vbCrLf, GetVisitorInfoCSS(),
vbCrLf, GetThemeCSS(), vbCrLf, GetMergeTicketCSS(), vbCrLf, Common.Func.GetMoveTabCSS(), vbCrLf, GetDeskSlimScrollBarCSS(), vbCrLf,
BELREDOR.Common.HtmlHelper.GetNewButtonCSS(".ticket-button", True), vbCrLf,
BELREDOR.Common.HtmlHelper.GetNewButtonThemeCSS(".ticket-button"))
    End Function

    Public Shared Function GetDeskSlimScrollBarCSS() As String
        Dim SLIMBAR_WIDTH As Integer = 16
        Dim NATIVE_BAR_SIZE As Integer = 12
        Dim sbindex As String = Common.SlimScrollBarHtml.GetCSS(".ticket-chats, #au_cannedresponse .popover-content", ".ticket-chats:hover ~ .slim-rail.on, #au_cannedresponse .popover-content:hover ~ .slim-rail.on", False)
        Dim nl As String = vbCrLf
        Dim strCSS As XElement = <css>
.ticket-chats{{padding-right:{0}px;}}
/* box-sizing is border-box for everything on this page, so the drop down keeps the
   200px it is given inline and the rows lose the gutter instead. */
#au_cannedresponse .popover-content{{border-right:{1}px solid transparent;}}
</css>
        Return sbindex & nl & String.Format(strCSS.Value, SLIMBAR_WIDTH, NATIVE_BAR_SIZE)
    End Function
    Public Shared Function GetNewTicketSlimScrollBarCSS() As String
        Dim SLIMBAR_WIDTH As Integer = 16
        Dim NATIVE_BAR_SIZE As Integer = 12
        Dim sbindex As String = Common.SlimScrollBarHtml.GetCSS(".new-ticket-container, #reply-box, .popover-content", ".new-ticket-container:hover ~ .slim-rail.on, #reply-box:hover ~ .slim-rail.on, .popover-content:hover ~ .slim-rail.on", False)
        Dim nl As String = vbCrLf
        Dim strCSS As XElement = <css>
#reply-box{{padding-right:{0}px;}}
.popover-content{{border-right:{1}px solid transparent;}}
</css>
        Return sbindex & nl & String.Format(strCSS.Value, SLIMBAR_WIDTH, NATIVE_BAR_SIZE)
    End Function
    Public Shared Function GetNewTicketSlimScrollBarJS() As String
        Try
            Dim js As XElement = <string><![CDATA[
/* Every target is resolved by id or by the NATIVE getElementsByClassName - never
   this page's own two-argument getElementsByClassName helper, which is a regex
   over every element in the document and would run 2.5 times a second. */
(function () {
  window.SLIM_FINDER = function () {
    var out = [];
    var c = document.getElementById('new-ticket-container');
    if (c) out.push(c);
    var r = document.getElementById('reply-box');
    if (r) out.push(r);
    if (document.getElementsByClassName) {
      var pc = document.getElementsByClassName('popover-content');
      for (var i = 0; i < pc.length; i++) {
        if (pc[i].offsetHeight > 0) out.push({ el: pc[i], narrow: true });
      }
    }
    return out;
  };
  function slimbarnewticketstart() {
    if (document.body && document.getElementById('new-ticket-container')) {
      slimbarpoll();
      return;
    }
    setTimeout(slimbarnewticketstart, 50);
  }
  slimbarnewticketstart();
})();
]]></string>
            Dim fun As String = js.Value
            Return Common.SlimScrollBarHtml.GetJS() & vbCrLf & fun
        Catch ex As Exception
            Common.Func.LogData("GetNewTicketSlimScrollBarJS", ex)
            Return String.Empty
        End Try
    End Function
    Public Shared Function GetSearchTicketSlimScrollBarCSS() As String
        Dim BODY_WIDTH As Integer = 12
        Dim sbindex As String = Common.SlimScrollBarHtml.GetCSS("html, body", "body:hover ~ .slim-rail.on", False)
        Dim nl As String = vbCrLf
        Return sbindex & nl & String.Format("body{{padding-right:{0}px;}}", BODY_WIDTH)
    End Function
    Public Shared Function GetSearchTicketSlimScrollBarJS() As String
        Try
            Dim js As XElement = <string><![CDATA[
(function () {
  function slimbarsearchstart() {
    if (document.documentElement && document.body) {
      slimbarwatch(null, document.documentElement, true);
      slimbarpoll();
      return;
    }
    setTimeout(slimbarsearchstart, 50);
  }
  slimbarsearchstart();
})();
]]></string>
            Dim fun As String = js.Value
            Return Common.SlimScrollBarHtml.GetJS() & vbCrLf & fun
        Catch ex As Exception
            Common.Func.LogData("GetSearchTicketSlimScrollBarJS", ex)
            Return String.Empty
        End Try
    End Function
    Public Shared Function GetViewHtmlSlimScrollBarCSS() As String
        Dim BODY_WIDTH As Integer = 16
        Dim sbindex As String = Common.SlimScrollBarHtml.GetCSS("html, body", "body:hover ~ .slim-rail.on", True)
        Dim nl As String = vbCrLf
        Return sbindex & nl & String.Format("body{{padding-right:{0}px;}}", BODY_WIDTH)
    End Function
    Public Shared Function GetViewHtmlSlimScrollBarJS() As String
        Try
            Dim js As XElement = <string><![CDATA[
(function () {
  function slimbarviewhtmlstart() {
    if (document.documentElement && document.body) {
      slimbarwatchdocument(document.documentElement);
      slimbarpoll();
      return;
    }
    setTimeout(slimbarviewhtmlstart, 50);
  }
  slimbarviewhtmlstart();
})();
]]></string>
            Dim fun As String = js.Value
            Return Common.SlimScrollBarHtml.GetJS() & vbCrLf & fun
        Catch ex As Exception
            Common.Func.LogData("GetViewHtmlSlimScrollBarJS", ex)
            Return String.Empty
        End Try
    End Function
    Public Shared Function GetCannedResponseStyles() As String
        Return GetResetCSS() & vbCrLf & GetCannedResponseCSS() & vbCrLf & GetButtonCSS() & vbCrLf & GetFileCSS()
    End Function
    Public Shared Function GetNewTicketStyles() As String
        Return String.Concat(GetResetCSS(), vbCrLf, GetNewTicketCSS(), vbCrLf, GetContextPopupCSS(), vbCrLf, GetButtonCSS(), vbCrLf, Common.Func.GetMoveTabCSS())
    End Function
    Private Shared Function GetResetCSS() As String
        Dim strCSS As XElement = <css>
/* Reset */
html,body,div,span,applet,object,iframe,h1,h2,h3,h4,h5,h6,p,pre,a,abbr,acronym,address,big,cite,code,del,dfn,em,img,ins,kbd,q,s,samp,small,strike,strong,sub,sup,tt,var,b,u,i,center,dl,dt,dd,ul,li,fieldset,form,label,legend,table,caption,tbody,tfoot,thead,tr,th,td,article,aside,canvas,details,embed,figure,figcaption,footer,header,hgroup,menu,nav,output,ruby,section,summary,time,mark,audio,video{margin:0;padding:0;border:0;font-size:100%;font:inherit;vertical-align:baseline}article,aside,details,figcaption,figure,footer,header,hgroup,menu,nav,section{display:block}body{line-height:1}ul{list-style:none}q{quotes:none}q:before,q:after{content:'';content:none}table{border-collapse:collapse;border-spacing:0;width:100% !important;max-width:100%;}td{word-wrap:break-word;}ol{margin: 0px;}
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
</css>
        Return strCSS.Value
    End Function
    Private Shared Function GetFileCSS() As String
        Dim strCSS As XElement = <css>
/*** File Attachment ***/
.file-attachment{
list-style: none;
margin: 0;
padding: 0;
position: relative;
float:left;
padding-top:1px;
margin: 0px 0px 13px !important;
}
.thumb{
position: relative;
text-overflow: ellipsis;
overflow: hidden;
margin-right: 3px;
display: inline-block;
width: 64px;
height:75px;
text-align:center;
}
.thumb img{
max-width: 100%;
max-height: 100%;
cursor:pointer;
}
.thumb .fname {
white-space:nowrap;
text-overflow: ellipsis;
overflow: hidden;
width: 60px;
}
.download-files{
padding-left:40px;
margin-top:13px;
font-size:12px;
}
.download-files img{
vertical-align:text-bottom;
padding-right:5px;
cursor:pointer;
}
.download-files .download-link {
color:#47ABAB;
cursor:pointer;
}
.download-files .download-count{
color:#6A6A6A;
padding-left:10px;
}
/*** End File Attachment ***/
           </css>
        Return strCSS.Value
    End Function
    Private Shared Function GetButtonCSS() As String
        Dim strCSS As XElement = <css>
/* Button */
.btn {
display: inline-block;
font-weight: normal;
text-align: center;
white-space: nowrap;
vertical-align: middle;
-webkit-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
border: 1px solid transparent;
/*padding: 0.5rem 0.75rem;*/
padding:3px;
/*font-size: 1rem;*/
font-size: 12px;
line-height: 1.25;
border-radius: 0.25rem;
transition: all 0.15s ease-in-out;
cursor:pointer;
}
.btn:focus, .btn:hover {
text-decoration: none;
}
.btn:focus, .btn.focus {
outline: 0;
box-shadow: 0 0 0 3px rgba(0, 123, 255, 0.25);
}
.btn:active, .btn.active {
background-image: none;
}
.btn-success {
background-color: #28a745;
border-color: #28a745;
color: #fff;
user-select: none;
}
.btn-success:hover {
color: #fff;
background-color: #218838;
border-color: #218838;
}
.btn-success:focus, .btn-success.focus {
box-shadow: 0 0 0 0 rgba(40, 167, 69, 0.5);
}
.btn-success.disabled, .btn-success:disabled {
background-color: #28a745;
border-color: #28a745;
cursor:not-allowed;
}
.btn-success:active, .btn-success.active{
background-color: #218838;
background-image: none;
border-color: #1e7e34;
}
.btn-open, .btn-progress, .btn-pending, .btn-closed, .btn-trash, .btn-spam{
color:#fff;
}
.btn-open:focus,.btn-progress:focus,.btn-pending:focus,.btn-closed:focus,.btn-trash:focus,.btn-spam:focus,.btn-open.focus,.btn-progress.focus,.btn-pending.focus,.btn-closed.focus,.btn-trash.focus,.btn-spam.focus{
box-shadow: 0 0 0 0 rgba(40, 167, 69, 0.5);
}
.btn-open{
background-color: #28a745;
border-color: #28a745;
}
.btn-open:hover,.btn-open:focus,.btn-open.focus {
background-color: #218838;
border-color: #218838;
}
.btn-progress, .btn-progress:hover,.btn-progress:focus,.btn-progress.focus{
background-color:rgb(153, 51, 0);
border-color: rgb(153, 51, 0);
}
.btn-pending, .btn-pending:hover,.btn-pending:focus,.btn-pending.focus{
background-color: rgb(0, 204, 255);
border-color: rgb(0, 204, 255);
}
.btn-closed, .btn-closed:hover,.btn-closed:focus,.btn-closed.focus{
background-color: rgb(51, 51, 0);
border-color: rgb(51, 51, 0);
}
.btn-trash, .btn-trash:hover,.btn-trash:focus,.btn-trash.focus{
background-color: rgb(81, 45, 168);
border-color: rgb(81, 45, 168);
}
.btn-spam, .btn-spam:hover,.btn-spam:focus,.btn-spam.focus{
background-color: rgb(229, 57, 53);
border-color: rgb(229, 57, 53);
}
.btn-primary {
color: #fff;
background-color: #428bca;
border-color: #357ebd;
user-select: none;
}
.btn-primary:hover, .btn-primary:focus, .btn-primary:active, .btn-primary.active, .open > .dropdown-toggle.btn-primary {
color: #fff;
background-color: #3071a9;
border-color: #285e8e;
}
.btn-xs,
.btn-group-xs > .btn {
padding: 1px 5px;
font-size: 12px;
line-height: 1.5;
border-radius: 3px;
}
.btn-md{
padding: 5px 10px;
font-size: 13px;
}
.btn-group > .btn:first-child:not(:last-child){
border-top-right-radius: 0;
border-bottom-right-radius: 0;
border-right: 0px;
}
.btn-group > .btn:last-child:not(:first-child), .btn-group > .dropdown-toggle:not(:first-child) {
border-top-left-radius: 0;
border-bottom-left-radius: 0;
border-left: 0px;
}
.btn-group > .btn, .btn-group-vertical > .btn {
position: relative;
float: left;
}
.btn img {
vertical-align: middle;
}
.reply-send .btn-group{
float:left;
}

/* End Button */
           </css>
        Return strCSS.Value
    End Function

    Public Shared Function GetThemeCSS() As String
        Dim BODY_BACKGROUND As String = FromColor(Template.BACKGROUND_COLOR)
        Dim HEADER_DATE_BACKGROUND As String = FromColor(Template.DATE_HEADER_COLOR)
        Dim BACKGROUND_COLOR As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim TICKET_HEADER_BACKGROUND As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2))
        Dim TICKET_HEADER_BACKGROUND_30 As String = ToRGB(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2), "0.7")
        Dim HEADER_FORE_COLOR2 As String = FromColor(Template.RIGHT_HEADER_COLOR)
        Dim editimgsettings As String = EmbedImageToSourcePath(My.Resources.edit_dark, "edit1.png", True)
        Dim emailimg As String = EmbedImageToSourcePath(My.Resources.email_reply2, "email_reply2.png", True)
        Dim privateimg As String = EmbedImageToSourcePath(My.Resources.internal_notes2, "internal_notes2.png", True)
        Dim screentakingimg As String = EmbedImageToSourcePath(My.Resources.chatreply2, "chatreply2.png", True)
        Dim cannedresponseimg As String = EmbedImageToSourcePath(My.Resources.book_161, "book_162.png", True)
        Dim fileattachimg As String = EmbedImageToSourcePath(My.Resources.file_send_s, "file_send_s1.png", True)
        Dim composeimg As String = EmbedImageToSourcePath(My.Resources.mail2, "mail21.png", True)
        Dim strCSS As XElement = <css>
body.dark-theme{
background:<%= BACKGROUND_COLOR %>;
color: <%= FromColor(Template.FORE_COLOR) %>;
}
body.dark-theme td{
color: black;
}
body.dark-theme .ticket-header-fixed{
background:<%= TICKET_HEADER_BACKGROUND_30 %>;
}
body.dark-theme  .header-name{
color:<%= Modcommon.FromColor(Template.HEADER_FORE_COLOR2) %>;
}
body.dark-theme  .header-email{
color:<%= Modcommon.FromColor(Template.HEADER_FORE_COLOR2) %> !important;
}
body.dark-theme  .ticketcode{
color:<%= Modcommon.FromColor(Template.HEADER_FORE_COLOR2) %> !important;
}
body.dark-theme .department-name,body.dark-theme .product-name,body.dark-theme .sub-department-name{
color:<%= Modcommon.FromColor(Template.HEADER_FORE_COLOR2) %> !important;
}
body.dark-theme  .ticket-subject{
color:<%= Modcommon.FromColor(Template.HEADER_FORE_COLOR2) %> !important;
}
body.dark-theme  .ticket-status span{
color:<%= Modcommon.FromColor(Template.HEADER_FORE_COLOR3) %> !important;
}
body.dark-theme .reply-tabs li{
color:<%= Modcommon.FromColor(Template.SELECT_BLUE_COLOR) %> !important;
}
body.dark-theme .reply-tabs li.active{
border-top: 3px solid <%= Modcommon.FromColor(Template.SELECT_BLUE_COLOR) %> !important;
}
body.dark-theme .reply-notes{
background-color:#FFF6D9;
color:<%= Modcommon.FromColor(Color.Black) %> !important;
}
body.dark-theme  .screen_box{
background-color:<%= BACKGROUND_COLOR %>;
border: 1px solid grey;
box-shadow:0 1px 2px 0 rgba(71,71,71,.15);
-webkit-box-shadow:0 1px 2px 0 rgba(71,71,71,.15);
}
body.dark-theme  .ticket-info{
background-color:<%= BACKGROUND_COLOR %>;
border-left: 1px solid #474747;
}
body.dark-theme  .reply-bottom {
border-top: solid 1px #474747;
}
body.dark-theme  .splitter {
background-color:<%= BACKGROUND_COLOR %>;
}
body.dark-theme  .reply-toolbar {
border-bottom:solid 1px  #474747;
background-color:<%= BACKGROUND_COLOR %>;
}
body.dark-theme .ticket-info-header{
background:<%= TICKET_HEADER_BACKGROUND_30 %>;
}
body.dark-theme .ticket-date{
background-color: transparent;
color: <%= Modcommon.FromColor(Template.PERSONAL_MESSAGE_FORE_COLOR) %>;
}

body.dark-theme .add-tag-input{
background-color: transparent;
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
border-bottom: solid 1px grey;
}
body.dark-theme .recent-contact-tags .add-tag-input {
background-color: transparent;
border-bottom: solid 1px grey;
}
body.dark-theme ul.contact-tags li.noborder{
background-color: <%= BACKGROUND_COLOR %>;
}
body.dark-theme .recent-ticket-subject{
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
}
body.dark-theme .recent-ticket-code{
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
}
/*body.dark-theme .reply-toolbar-items li#signature-icon{
background: url('<%= editimgsettings %>') no-repeat;
}*/
body.dark-theme .reply-toolbar-items li.dropdown-toggle img{
background: url('<%= cannedresponseimg %>') no-repeat;
}
body.dark-theme .reply-toolbar-items li#fileattach img{
background: url('<%= fileattachimg %>') no-repeat;
}

body.dark-theme .reply-tabs li#reply-tab-E img{
background: url('<%= emailimg %>') no-repeat;
}
body.dark-theme .reply-tabs li#reply-tab-N img{
background: url('<%= privateimg %>') no-repeat;
}
/*body.dark-theme .reply-tabs li#reply-tab-C img{
background: url('<%= screentakingimg %>') no-repeat;
}*/
body.dark-theme .ticket-top{
background:<%= TICKET_HEADER_BACKGROUND_30 %>;
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
}
body.dark-theme  #merge-ticket-popup{
background-color:<%= BACKGROUND_COLOR %>;
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
}
body.dark-theme  .ticket-loading{
background-color:<%= BACKGROUND_COLOR %>;
}
body.dark-theme  .ticket-processing{
background-color:<%= BACKGROUND_COLOR %>;
}
body.dark-theme  .btn-closed, body.dark-theme .btn-closed:hover,body.dark-theme .btn-closed:focus,body.dark-theme .btn-closed.focus{
background-color: rgb(199,80,80);
border-color: rgb(199,80,80);
}

body.dark-theme .recent-ticket-list li:hover, .recent-pages li:hover{
background-color:<%= TICKET_HEADER_BACKGROUND_30 %>;
}
body.dark-theme #signature{
background-color:<%= TICKET_HEADER_BACKGROUND_30 %>;
}
body.dark-theme .fix-setting {
background: <%= BACKGROUND_COLOR %> none repeat scroll 0 0;
border: 1px solid <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
border-right: solid 1px <%= BACKGROUND_COLOR %>;
}
body.dark-theme .msg_alertstatus{
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
}
body.dark-theme .message-data-time {
color: <%= Modcommon.FromColor(Template.FORE_COLOR) %>;
}
body.dark-theme  div#au_followers  span#followername{
color: <%= Modcommon.FromColor(Color.Gray) %>;
}

</css>
        Return strCSS.Value & Common.Func.GetCommonThemeCSS()
    End Function

End Class
