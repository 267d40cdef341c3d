' Builds the stylesheet text for three views (the desk, canned responses and new tickets) by
' joining fixed CSS blocks into one string per view. Each private builder adds CSS text to an
' empty XElement and returns its Value. The public entry points concatenate those blocks with CRLF
' in a fixed order. Order matters because, at equal specificity, later rules win. The theme block
' is the only one built from runtime values: it reads global color settings and image resources
' each time it is called, and then appends Func.GetCommonThemeCSS.
Imports BELREDOR.Common
Imports BELREDOR.Common.Template
Imports BELREDOR.User
Imports BELREDOR.Plugin
Imports Newtonsoft.Json

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Get Styles of Desk
    ''' </summary>
    Public Shared Function GetStyles() As String
        ' Reset comes first so every later block can override its zeroed margins, fonts and
        ' borders. Theme CSS comes after the main, button, file and visitor blocks. Its
        ' body.dark-theme selectors already outrank the plain class selectors, so the order mostly
        ' matters for rules of equal weight. Merge-ticket and move-tab rules come last and can
        ' override anything before them.
        Return GetResetCSS() & vbCrLf & GetMainCSS() & vbCrLf & GetButtonCSS() & vbCrLf & GetFileCSS() & vbCrLf & GetVisitorInfoCSS() & vbCrLf & GetThemeCSS() & vbCrLf & GetMergeTicketCSS() & vbCrLf & Func.GetMoveTabCSS()
    End Function

    ''' <summary>
    ''' Get Styles of Canned Response
    ''' </summary>
    Public Shared Function GetCannedResponseStyles() As String
        ' The canned response view reuses the reset, button and file attachment blocks with its
        ' own layout block. It gets no theme or visitor rules, so dark-theme classes have no
        ' styling there.
        Return GetResetCSS() & vbCrLf & GetCannedResponseCSS() & vbCrLf & GetButtonCSS() & vbCrLf & GetFileCSS()
    End Function

    ''' <summary>
    ''' Get Styles of New Ticket
    ''' </summary>
    Public Shared Function GetNewTicketStyles() As String
        ' The new ticket view gets no file attachment block. Func.GetMoveTabCSS is called without
        ' parentheses, which Visual Basic allows for a method with no parameters.
        Return GetResetCSS() & vbCrLf & GetNewTicketCSS() & vbCrLf & GetContextPopupCSS() & vbCrLf & GetButtonCSS() & vbCrLf & Func.GetMoveTabCSS
    End Function

    ''' <summary>
    ''' Adding a string to an XElement stores it as a text node, and Value returns the raw text.
    ''' Characters such as &gt; in selectors therefore come back unescaped rather than as entities.
    ''' </summary>
    Private Shared Function GetResetCSS() As String
        Dim css As XElement = <css></css>
        ' The universal box-sizing: border-box rule makes every declared width include padding and
        ' border. For example, the 64px .thumb width in the file block is the full outer width.
        css.Add("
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
")
        Return css.Value
    End Function

    ''' <summary>
    ''' File attachment thumbnails are fixed 64x75 boxes. Images inside are capped at 100% of the
    ''' box in both directions, so large images shrink to fit.
    ''' </summary>
    Private Shared Function GetFileCSS() As String
        Dim css As XElement = <css></css>
        ' The file name truncates with an ellipsis at 60px only because nowrap, overflow hidden
        ' and text-overflow are all set together. Removing any one of them lets long names wrap or
        ' spill out.
        css.Add("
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
           ")
        Return css.Value
    End Function
    ''' <summary>
    ''' Each ticket status (open, progress, pending, closed, trash, spam) gets a button color class.
    ''' Open and success darken on hover. The other four repeat the same color for hover and focus,
    ''' so they show no hover change.
    ''' </summary>
    Private Shared Function GetButtonCSS() As String
        Dim css As XElement = <css></css>
        ' The btn-group rules strip the inner corner radii and the shared border between adjacent
        ' buttons, so a group renders as one joined control. They rely on :first-child and
        ' :last-child, so a group with a single button keeps all its corners.
        css.Add("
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
           ")
        Return css.Value
    End Function


    ''' <summary>
    ''' Every rule here is scoped under body.dark-theme, so it takes effect only while the body
    ''' element carries that class. That prefix also gives each rule higher specificity than the
    ''' matching unscoped rules in the other blocks.
    ''' </summary>
    Public Shared Function GetThemeCSS() As String
        Dim dark As String = Modcommon.FromColor(BACKGROUND_COLOR)
        Dim darkLighten As String = Modcommon.FromColor(DATE_HEADER_COLOR)
        ' The template colors come from row TEMPLATE_COLOR_INDEX of TEMPLATE_COLORS. Column 0
        ' gives the main panel background, and column 2 gives the header-style background.
        Dim partnerColor As String = Modcommon.FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        Dim partnerBackground As String = Modcommon.FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 2))
        ' This is the same template color as partnerBackground, passed through ToRGB with "0.7".
        ' It is used for the header, top bar, info header, hover and signature backgrounds.
        Dim partnerBackgroundRGB As String = Modcommon.ToRGB(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 2), "0.7")
        Dim partnerColorRight As String = Modcommon.FromColor(RIGHT_HEADER_COLOR)

        ' Each resource image becomes a path string placed inside url('...') further down. A
        ' single quote in that string would end the url value early.
        Dim editPath As String = EmbedImageToSourcePath(My.Resources.edit_dark, "edit1.png", True)
        Dim emailPath As String = EmbedImageToSourcePath(My.Resources.email_reply2, "email_reply2.png", True)
        Dim notesPath As String = EmbedImageToSourcePath(My.Resources.internal_notes2, "internal_notes2.png", True)
        Dim chatPath As String = EmbedImageToSourcePath(My.Resources.chatreply2, "chatreply2.png", True)
        Dim templatePath As String = EmbedImageToSourcePath(My.Resources.book_161, "book_162.png", True)
        Dim attachmentPath As String = EmbedImageToSourcePath(My.Resources.file_send_s, "file_send_s1.png", True)
        Dim bccPath As String = EmbedImageToSourcePath(My.Resources.mail2, "mail21.png", True)
        ' The CSS is built by alternating literal fragments with computed color strings. Each
        ' literal ends with a property name and colon, and the next literal starts with the
        ' semicolon. For example, "body.dark-theme{ background:" + partnerColor + "; color: " +
        ' FromColor(FORE_COLOR) gives a complete rule. Value joins the text nodes in the order
        ' they were added, so moving an Add call breaks the declarations.
        Dim css As XElement = <css></css>
        css.Add("
body.dark-theme{
background:")
        css.Add(partnerColor)
        css.Add(";
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
body.dark-theme td{
color: black;
}
body.dark-theme .ticket-header-fixed{
background:")
        css.Add(partnerBackgroundRGB)
        css.Add(";
}
body.dark-theme  .header-name{
color:")
        css.Add(Modcommon.FromColor(HEADER_FORE_COLOR2))
        css.Add(";
}
body.dark-theme  .header-email{
color:")
        css.Add(Modcommon.FromColor(HEADER_FORE_COLOR2))
        ' !important lets these header colors beat conflicting normal declarations from other
        ' blocks, whatever their specificity.
        css.Add(" !important;
}
body.dark-theme  .ticketcode{
color:")
        css.Add(Modcommon.FromColor(HEADER_FORE_COLOR2))
        css.Add(" !important;
}
body.dark-theme .department-name,body.dark-theme .product-name,body.dark-theme .sub-department-name{
color:")
        css.Add(Modcommon.FromColor(HEADER_FORE_COLOR2))
        css.Add(" !important;
}
body.dark-theme  .ticket-subject{
color:")
        css.Add(Modcommon.FromColor(HEADER_FORE_COLOR2))
        css.Add(" !important;
}
body.dark-theme  .ticket-status span{
color:")
        css.Add(Modcommon.FromColor(HEADER_FORE_COLOR3))
        css.Add(" !important;
}
body.dark-theme .reply-tabs li{
color:")
        css.Add(Modcommon.FromColor(SELECT_BLUE_COLOR))
        css.Add(" !important;
}
body.dark-theme .reply-tabs li.active{
border-top: 3px solid ")
        css.Add(Modcommon.FromColor(SELECT_BLUE_COLOR))
        css.Add(" !important;
}
body.dark-theme .reply-notes{
background-color:#FFF6D9;
color:")
        ' The notes tab keeps a fixed pale background with black text, so it stays readable
        ' whatever the template colors are.
        css.Add(Modcommon.FromColor(Color.Black))
        css.Add(" !important;
}
body.dark-theme  .screen_box{
background-color:")
        css.Add(partnerColor)
        css.Add(";
border: 1px solid grey;
box-shadow:0 1px 2px 0 rgba(71,71,71,.15);
-webkit-box-shadow:0 1px 2px 0 rgba(71,71,71,.15);
}
body.dark-theme  .ticket-info{
background-color:")
        css.Add(partnerColor)
        css.Add(";
border-left: 1px solid #474747;
}
body.dark-theme  .reply-bottom {
border-top: solid 1px #474747;
}
body.dark-theme  .splitter {
background-color:")
        css.Add(partnerColor)
        css.Add(";
}
body.dark-theme  .reply-toolbar {
border-bottom:solid 1px  #474747;
background-color:")
        css.Add(partnerColor)
        css.Add(";
}
body.dark-theme .ticket-info-header{
background:")
        css.Add(partnerBackgroundRGB)
        css.Add(";
}
body.dark-theme .ticket-date{
background-color: transparent;
color: ")
        css.Add(Modcommon.FromColor(PERSONAL_MESSAGE_FORE_COLOR))
        css.Add(";
}

body.dark-theme .add-tag-input{
background-color: transparent;
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
border-bottom: solid 1px grey;
}
body.dark-theme .recent-contact-tags .add-tag-input {
background-color: transparent;
border-bottom: solid 1px grey;
}
body.dark-theme ul.contact-tags li.noborder{
background-color: ")
        css.Add(partnerColor)
        css.Add(";
}
body.dark-theme .recent-ticket-subject{
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
body.dark-theme .recent-ticket-code{
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
/*body.dark-theme .reply-toolbar-items li#signature-icon{
background: url('")
        css.Add(editPath)
        css.Add("') no-repeat;
}*/
body.dark-theme .reply-toolbar-items li.dropdown-toggle img{
background: url('")
        css.Add(templatePath)
        ' The template, attachment, email and notes icons are swapped through background images on
        ' the img elements. This is how the theme changes their appearance without touching the
        ' markup.
        css.Add("') no-repeat;
}
body.dark-theme .reply-toolbar-items li#fileattach img{
background: url('")
        css.Add(attachmentPath)
        css.Add("') no-repeat;
}

body.dark-theme .reply-tabs li#reply-tab-E img{
background: url('")
        css.Add(emailPath)
        css.Add("') no-repeat;
}
body.dark-theme .reply-tabs li#reply-tab-N img{
background: url('")
        css.Add(notesPath)
        css.Add("') no-repeat;
}
/*body.dark-theme .reply-tabs li#reply-tab-C img{
background: url('")
        css.Add(chatPath)
        css.Add("') no-repeat;
}*/
body.dark-theme .ticket-top{
background:")
        css.Add(partnerBackgroundRGB)
        css.Add(";
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
body.dark-theme  #merge-ticket-popup{
background-color:")
        css.Add(partnerColor)
        css.Add(";
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
body.dark-theme  .ticket-loading{
background-color:")
        css.Add(partnerColor)
        css.Add(";
}
body.dark-theme  .ticket-processing{
background-color:")
        css.Add(partnerColor)
        ' The literal that follows also recolors the closed-status button under dark theme. Its
        ' body.dark-theme prefix outranks the .btn-closed rules from GetButtonCSS, so this red
        ' replaces the default closed color.
        css.Add(";
}
body.dark-theme  .btn-closed, body.dark-theme .btn-closed:hover,body.dark-theme .btn-closed:focus,body.dark-theme .btn-closed.focus{
background-color: rgb(199,80,80);
border-color: rgb(199,80,80);
}

body.dark-theme .recent-ticket-list li:hover, .recent-pages li:hover{
background-color:")
        css.Add(partnerBackgroundRGB)
        css.Add(";
}
body.dark-theme #signature{
background-color:")
        css.Add(partnerBackgroundRGB)
        css.Add(";
}
body.dark-theme .fix-setting {
background: ")
        ' The full border is set first in the foreground color. The later border-right then
        ' repaints only the right edge in the background color, so that edge blends into the
        ' panel. Swapping the two declarations would lose that edge.
        css.Add(partnerColor)
        css.Add(" none repeat scroll 0 0;
border: 1px solid ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
border-right: solid 1px ")
        css.Add(partnerColor)
        css.Add(";
}
body.dark-theme .msg_alertstatus{
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
body.dark-theme .message-data-time {
color: ")
        css.Add(Modcommon.FromColor(FORE_COLOR))
        css.Add(";
}
body.dark-theme  div#au_followers  span#followername{
color: ")
        css.Add(Modcommon.FromColor(Color.Gray))
        css.Add(";
}

")
        ' No separator is added before the common theme CSS. The last literal already ends with
        ' line breaks, so the two blocks do not run together on one line.
        Return css.Value & Func.GetCommonThemeCSS()
    End Function

End Class
