' Builds the CSS text for the detail, calendar and dark-theme views by joining fixed style sheets
' with colors read from the Template settings. Each getter fills the embedded expressions of a
' Visual Basic XML literal with FromColor results and returns the element's Value, so only the CSS
' text is kept and the wrapping tag is dropped. The combined getters join their pieces in a fixed
' order, mostly with CRLF between them. Later sheets therefore win over earlier ones when
' selectors are equally specific. The dark rules written here are all scoped under
' body.dark-theme, so they take effect only while that class is on the body element.
Imports BELREDOR.Common

Partial Public Class HtmlHelper

    ''' <summary>
    ''' The reset sheet is placed first so that every sheet after it can override its zeroed
    ''' margins, padding and font sizes when selectors are equally specific. The pieces are
    ''' separated by CRLF, and the move-tab rules come from the shared Common.Func helper rather
    ''' than from this class.
    ''' </summary>
    Public Shared Function GetDetailStyles() As String
        Return GetResetCSS() & vbCrLf & GetDetailCSS() & vbCrLf & GetButtonStyles() & vbCrLf & GetRomeCss() & vbCrLf & GetContextMenuCSS() & vbCrLf & Common.Func.GetMoveTabCSS() & vbCrLf & GetActivityCSS()
    End Function
    ''' <summary>
    ''' Unlike GetDetailStyles, this pairs only the calendar sheet with the Rome sheet and includes
    ''' no reset sheet.
    ''' </summary>
    Public Shared Function GetCalendarStyles() As String
        Return GetCalendarCSS() & vbCrLf & GetRomeCss()
    End Function
    ''' <summary>
    ''' The reset sheet zeroes spacing and borders on the listed elements and sets border-box sizing
    ''' on every element and pseudo-element, so declared widths include padding and border. It keeps
    ''' a 20px minimum height for paragraphs in .ticket-chats and hides the ::-ms-clear button in
    ''' text inputs. The literal has no embedded expressions, so it returns the same text on every
    ''' call.
    ''' </summary>
    Private Shared Function GetResetCSS() As String
        Dim style = <css>
/* Reset */
html,body,div,span,applet,object,iframe,h1,h2,h3,h4,h5,h6,p,pre,a,abbr,acronym,address,big,cite,code,del,dfn,em,img,ins,kbd,q,s,samp,small,strike,strong,sub,sup,tt,var,b,u,i,center,dl,dt,dd,ul,li,fieldset,form,label,legend,article,aside,canvas,details,embed,figure,figcaption,footer,header,hgroup,menu,nav,output,ruby,section,summary,time,mark,audio,video{margin:0;padding:0;border:0;font-size:100%;vertical-align:baseline}article,aside,details,figcaption,figure,footer,header,hgroup,menu,nav,section{display:block}body{line-height:1}ul{list-style:none}q{quotes:none}q:before,q:after{content:'';content:none}ol{margin: 0px;}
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

        ' Value returns the literal's inner text without the css tags.
        Return style.Value
    End Function
    ''' <summary>
    ''' The palette values are read once into locals and reused across many selectors. Several hover
    ''' and active colors are hard-coded hex and do not follow the template.
    ''' </summary>
    Public Shared Function GetThemeCss() As String
        ' bg comes from column 0 of the TEMPLATE_COLORS row selected by TEMPLATE_COLOR_INDEX. The
        ' other theme getters use the same lookup, so body backgrounds match across views.
        Dim bg = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim headerColor = FromColor(Template.HEADER_FORE_COLOR)
        Dim whiteColor = FromColor(Template.HEADER_FORE_COLOR3)
        Dim leftBG = FromColor(Template.STYLE_CONTROL_LEFT_BG_COLOR)
        Dim disabledColor = FromColor(Template.DISABLED_COLOR)
        Dim leftMenu = FromColor(Template.LEFT_MENU_COLOR)
        ' The commented-out .signout-container rule still holds an embedded expression. Visual
        ' Basic evaluates it and writes the color inside the CSS comment, where the browser
        ' ignores it.
        Dim style = <style>
body.dark-theme {
background:<%= bg %>;
}
body.dark-theme ul.task-list li{
background: <%= leftMenu %>;
}
body.dark-theme ul.task-list{
background:<%= bg %>;
}
body.dark-theme .taskName {
color: <%= headerColor %>;
}
body.dark-theme .project-name{
background:<%= bg %>;
color: <%= headerColor %>;
}
body.dark-theme ul.task-menu li:hover {
color:#1A88CE;
}
body.dark-theme .circles-integer{
color: <%= headerColor %>;
}
body.dark-theme .login-container .tasktitle{
color: <%= whiteColor %>;
}
body.dark-theme .login-container input[type=text], body.dark-theme .login-container input[type=password]{
background: <%= leftMenu %>;
color: <%= whiteColor %>;
}
body.dark-theme ul.task-menu li {
color:<%= headerColor %>;
}
body.dark-theme #au_menus .popover {
border: 1px solid red;
}
body.dark-theme .popover-container {
border: none;
}
body.dark-theme .popover-content {
border: none;
}
body.dark-theme #task-search{
background: <%= leftMenu %>;
border: 1px solid #474747;
}
body.dark-theme #task-search.active {
border: 1px solid #428BCA;
}

body.dark-theme #task-search input{
color:<%= headerColor %>;
}
body.dark-theme #au_menus ul.popover-list{
background: <%= leftMenu %>;
border:solid 0px;
}
body.dark-theme #au_menus .popover-item:hover {
background: <%= FromColor(Template.ROW_SEL_BG_COLOR) %>;
}
body.dark-theme #au_menus .popover-item {
color:<%= headerColor %>;
}
body.dark-theme #au_menus .popover-item a{
color:<%= headerColor %>;
}
body.dark-theme #au_menus .popover-item.no-hover:hover {
background: <%= leftMenu %>;
}
body.dark-theme #au_menus .popover-item.active {
background-color: #428BCA;
color:white;
}
body.dark-theme .ot-name, body.dark-theme .refresh-container .refresh-name{
color:<%= headerColor %>;
}
body.dark-theme #au_settingsmenu .popover {
border: 1px solid red !important;
}
body.dark-theme .ot-account {
background: <%= disabledColor %>;
}
/*body.dark-theme .signout-container {
background: <%= disabledColor %>;
}*/
body.dark-theme #au_menus.popover{
border: 1px solid #428BCA !important;
background:<%= bg %>;
}
body.dark-theme #au_settingsmenu.popover{
border: 1px solid #428BCA !important;
background:<%= bg %>;
}
body.dark-theme .bottom-sep{
border-bottom-color:<%= FromColor(Template.LINE_SEP_COLOR) %>;
}
body.dark-theme .hidescrolltask{
position: fixed;
right: 0;
top: 35px;
bottom: 0;
width: 17px;
background:<%= bg %>;
opacity: 0.0;
z-index: 1000;
}  
body.dark-theme ul.task-list li:hover {
background-color:rgb(66, 66, 66);
}
body.dark-theme ul.task-list li.task-closed{
background-color:#222;
}
body.dark-theme ul.task-list li.active {
background-color:#828181;
}
body.dark-theme ul.task-list li.active .max-lines{
color:#ffffff;
}
body.dark-theme ul.task-list li.active .due{
color:#32db32;
}
body.dark-theme ul.task-list li.active .overdue {
color: #9F0000;
}
body.dark-theme .highlight{
border:dashed 1px white;
}
</style>
        ' The shared theme sheet is appended after these rules with no separator, so its rules win
        ' any ties with equally specific selectors here.
        Return style.Value & Common.Func.GetCommonThemeCSS
    End Function
    ''' <summary>
    ''' Dark rules for the weekly calendar. Content areas use BACKGROUND_COLOR rather than the
    ''' template row color, and SELECT_BLUE_COLOR drives the week header and the today highlight.
    ''' </summary>
    Public Shared Function GetWeeklyDarkThemeCss() As String
        Dim bg = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim headerColor = FromColor(Template.HEADER_FORE_COLOR)
        Dim contentBg = FromColor(Template.BACKGROUND_COLOR)
        Dim whiteColor = FromColor(Template.HEADER_FORE_COLOR3)
        Dim leftMenu = FromColor(Template.LEFT_MENU_COLOR)
        Dim selectBg = FromColor(Template.ROW_SEL_BG_COLOR)
        Dim settingBlue = FromColor(Template.SELECT_BLUE_COLOR)
        Dim splitLine = FromColor(Template.PANEL_SPLIT_COLOR)
        Dim disabledColor = FromColor(Template.DISABLED_COLOR)

        ' The !important colors on .week-day hover and today let those states override any other
        ' color set on the same list items. Finished events and groups get darker backgrounds and
        ' greyed text and times, while active events keep an inset outline even when finished.
        Dim style = <style>
body.dark-theme .calendar {
background:<%= contentBg %>;
border-top:0px;
border-bottom:1px solid #2C2C2C;
}
body.dark-theme .week-header {
color:<%= settingBlue %>;
}
body.dark-theme .week-day li{
color:#8A8F96;
text-decoration:none;
}
body.dark-theme .week-day li:hover{
background:#2A2A2B;
color:#3794FF !important;
}
body.dark-theme .week-day li.today{
background:<%= settingBlue %>;
color:#ffffff !important;
}
body.dark-theme .week-day li.today:hover{
background:<%= settingBlue %>;
color:#ffffff !important;
}
body.dark-theme .week-day li .dot{
background:#5A5F66;
}
body.dark-theme .week-day li.today .dot{
background:#ffffff;
}
body.dark-theme .week-day li.empty .dot{
background:transparent;
}
body.dark-theme #event-holder {
background:<%= contentBg %>;
}
body.dark-theme .event-header {
background:#1B3040;
color:#9DBDD4;
border-top:0px;
border-bottom:0px;
}
body.dark-theme .event-header .dchip {
background:#2B6D94;
color:#ffffff;
}
body.dark-theme .event-header.istoday .dchip {
background:#29B6F6;
color:#06293B;
}
body.dark-theme .event {
background:#252526;
color:<%= headerColor %>;
border-bottom:0px;
}
body.dark-theme .event:hover{
background-color:#2D2D2F;
}
body.dark-theme .event.active, body.dark-theme .event-group.finished .event.active, body.dark-theme .event.finished.active, body.dark-theme .event-group.finished .event.active:hover, body.dark-theme .event.finished.active:hover{
background-color:#2B3A4A;
border-bottom:0px;
box-shadow: inset 0px 0px 0px 1px #3A5C7D;
}
body.dark-theme .event-group.finished .event, body.dark-theme .event.finished, body.dark-theme .event-group.finished .event:hover, body.dark-theme .event.finished:hover{
background: #212122;
}
body.dark-theme .event .event-name{
color:#DCDCDC;
}
body.dark-theme .event-group.finished .event .event-name, body.dark-theme .event.finished .event-name{
color:#6F747C;
}
body.dark-theme .event .time .t1{
color:#DCDCDC;
}
body.dark-theme .event .time .t2{
color:#DCDCDC;
}
body.dark-theme .event-group.finished .event .t1, body.dark-theme .event.finished .t1, body.dark-theme .event-group.finished .event .t2, body.dark-theme .event.finished .t2{
color:#6F747C;
}
body.dark-theme .description{
color:#84898F;
}
body.dark-theme .previous_message span{
color:<%= headerColor %>;
}
body.dark-theme .calendar .prev,body.dark-theme .calendar .next {
color: #8A8A8A;
}
body.dark-theme .calendar .prev:hover, body.dark-theme .calendar .next:hover{
background-color:#404036 !important;
}
body.dark-theme .project-name{
background-color: #3A2B44;
color:#C98FE0;
}
body.dark-theme .project-name.remote-server{
background-color: #22314E;
color:#7FA9F5;
}
body.dark-theme .leave-badge-num{
border:1px solid #fff;
box-shadow: 1px 1px 5px rgba(255,255,255, .2);
}
body.dark-theme .calendar-view{
background: <%= contentBg %>;
}
</style>
        ' The Rome dark sheet is appended after a CRLF, so it follows and can override these
        ' calendar rules.
        Return style.Value & vbCrLf & GetRomeDarkThemeCss()
    End Function
    ''' <summary>
    ''' st is untyped, so st.split is bound at run time. Entries must be exactly "1" to "7"; a
    ''' padded entry such as " 2", or any unknown entry, is ignored, and a repeated entry simply
    ''' sets the same color again. Example: "6,7" colors sat and sun #3498DB and leaves the other
    ''' five grey, or the header color in the dark theme. If anything throws, for example when st is
    ''' Nothing, the error is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetNonWorkingDaysCss(st) As String
        Try
            Dim arrs As String() = st.split(",")
            ' All seven day colors start at the same default grey. Each variable is a String
            ' inferred from its initializer.
            Dim mon = "#7D7D7D", tue = mon, wed = mon, thu = mon, fri = mon, sat = mon, sun = mon
            ' In the dark theme the default grey is replaced by the header fore color, so unmarked
            ' days stay readable on dark backgrounds.
            If Template.IS_DARK_THEME Then
                Dim iCon = FromColor(Template.HEADER_FORE_COLOR)
                mon = iCon : tue = iCon : wed = iCon : thu = iCon : fri = iCon : sat = iCon : sun = iCon
            End If
            For Each arr In arrs
                ' Select Case compares whole strings, so only the exact single-digit entries
                ' change a color.
                Select Case arr
                    Case "1"
                        mon = "#3498DB"
                    Case "2"
                        tue = "#3498DB"
                    Case "3"
                        wed = "#3498DB"
                    Case "4"
                        thu = "#3498DB"
                    Case "5"
                        fri = "#3498DB"
                    Case "6"
                        sat = "#3498DB"
                    Case "7"
                        sun = "#3498DB"
                End Select
            Next

            ' nth-last-child counts from the end of each .rd-days-row. mon colors the last cell
            ' and sun colors the seventh from last; in a seven-cell row, "1" colors the rightmost
            ' cell and "7" colors the leftmost.
            Dim style = <style>
        .rd-days-row .rd-day-body:nth-last-child(1){
        color:<%= mon %>;
        }
       .rd-days-row .rd-day-body:nth-last-child(2){
        color:<%= tue %>;
        }
        .rd-days-row .rd-day-body:nth-last-child(3){
        color:<%= wed %>;
        }
        .rd-days-row .rd-day-body:nth-last-child(4){
        color:<%= thu %>;
        }
        .rd-days-row .rd-day-body:nth-last-child(5){
        color:<%= fri %>;
        }
        .rd-days-row .rd-day-body:nth-last-child(6){
        color:<%= sat %>;
        }
      .rd-days-row .rd-day-body:nth-last-child(7){
        color:<%= sun %>;
        }
 
           </style>
            ' Assigning to the function name sets the return value. The Catch path never assigns
            ' it, so a failure returns Nothing instead of an empty string.
            GetNonWorkingDaysCss = style.Value
        Catch ex As Exception
            ' The exception is logged and swallowed, so callers receive Nothing and must handle
            ' it.
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' The image embedding runs before any CSS is built, so it happens again on every call.
    ''' bgheader uses column 2 of the same template row, and .content-header is its only user.
    ''' </summary>
    Public Shared Function GetDetailThemeCss() As String
        EmbedImageToSourcePath(My.Resources.historyy, "timeimgg2.png", True)
        Dim bg = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim bgheader = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2))
        Dim headerColor = FromColor(Template.HEADER_FORE_COLOR)
        Dim messForeColor = FromColor(Template.PERSONAL_MESSAGE_FORE_COLOR)
        Dim panelSplitColor = FromColor(Template.PANEL_SPLIT_COLOR)
        Dim disabledColor = FromColor(Template.DISABLED_COLOR)
        Dim messagePanelBg = FromColor(Template.CONTROL_SEP_COLOR)
        Dim selectedHeaderColor = FromColor(Template.HEADER_COLOR)

        Dim darkR As String()
        ' ReDim darkR(4) creates five slots, indices 0 to 4, because Visual Basic array bounds
        ' give the upper index.
        ReDim darkR(4)
        ' .popover-item receives headerColor twice in this sheet and the two declarations match.
        ' Its anchors, active items and hover state are overridden later in the popover block,
        ' which comes after them.
        Dim style = <style>
body.dark-theme {
background:<%= bg %>;
}
body.dark-theme .project-name{
background:<%= bg %>;
color: <%= headerColor %>;
}
body.dark-theme #event_display .project-name{
background-color:transparent !important;
}
body.dark-theme .caption, body.dark-theme .absolute-caption{
color:<%= messForeColor %>;
}
body.dark-theme .form-control {
background:<%= bg %>;
}
body.dark-theme .control-box{
/*border-bottom: 1px solid #404040;*/
background:<%= bg %>;
border-bottom: 1px solid #303030;
}
body.dark-theme .control-box.active {
border-bottom: 1px solid <%= selectedHeaderColor %>;
}
body.dark-theme .text-input {
/*background:<%= bg %>;*/
background-color:transparent;
color: <%= headerColor %>;
}
body.dark-theme .reminder-box .text-input{
background-color:transparent;
}
body.dark-theme ul.search-user  li.noborder {
background:<%= bg %>;
}
body.dark-theme .lstatus, body.dark-theme .lpercentage, body.dark-theme .lpriority, body.dark-theme .dropdown{
outline: 0px;
border: 1px solid <%= panelSplitColor %>;
border-image: none;
box-shadow: none;
color:<%= headerColor %>;
/*background-color:<%= disabledColor %>;*/
background-color: #333333;
}
body.dark-theme .assignee-name{
color: <%= headerColor %>;
}
body.dark-theme .created-by, body.dark-theme .created-time{
color:<%= messForeColor %>;
}
body.dark-theme .reminder-round-box{
background-color:<%= messagePanelBg %>;
}
body.dark-theme #au_remindertime.popover{
background-color:<%= messagePanelBg %>;
border: solid 1px #474747;
}
body.dark-theme .popover-item{
color: <%= headerColor %>;
}
body.dark-theme .choose-file {
background-color:#919294;
}
body.dark-theme .half-day{
background-color: #373737;
border:solid 1px #4A4A4A;
color:<%= headerColor %>;
}
body.dark-theme .half-day:hover {
background-color: #404040;
}
body.dark-theme .half-day.active {
background-color: #318CE7;
border:solid 1px #5AACFF;
color: #ffffff;
}
body.dark-theme .half-day.disabled {
color: #777;
}
body.dark-theme .half-day.disabled:hover {
background-color: #373737;
}
body.dark-theme .input-row{
color:<%= headerColor %>;
}
body.dark-theme .content-header{
background-color:<%= bgheader %>;
color:<%= FromColor(Template.CHAT_NAME_HEADER) %>;
}
body.dark-theme .popover-item{
color:<%= headerColor %>;
}
body.dark-theme .popover-content, body.dark-theme #approver-search-list, body.dark-theme #follower-search-list, body.dark-theme  #assignee-search-list{
background:#222;
color:<%= headerColor %>;
border-color:#3c3c3c;
}
body.dark-theme #calendar-display-view table {
background-color:#171717;
}
body.dark-theme #calendar-display-view table td{
border-bottom: solid 1px #0f0f0f;
}
body.dark-theme #calendar-display-view table td.d-caption-bold{
border-bottom: solid 1px #151515;
}
body.dark-theme .d-caption {
background-color:#171717;
color:<%= headerColor %>;
}
body.dark-theme .d-caption-bold, body.dark-theme .d-caption-bold .d-caption {
background-color:<%= bg %>;
color:#ffffff;
}
body.dark-theme .d-combine, body.dark-theme .d-combine .d-caption {
background-color:<%= bg %>;
}
/*** Popover ***/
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
/*** End Popover ***/
body.dark-theme #txtcomments{
background-color:#333333;
}
body.dark-theme #trarrowcomments td{
color:#4BA5FF;
}
body.dark-theme #reminder-info{
color: <%= messForeColor %>;
}
body.dark-theme .task-wf img{left: -13px;}
</style>
        ' The slots hold, in order: this sheet, CRLF, the Rome dark sheet, CRLF and the shared
        ' theme sheet. Each sheet therefore follows the one it may override.
        darkR(0) = style.Value
        darkR(1) = vbCrLf
        darkR(2) = GetRomeDarkThemeCss()
        darkR(3) = vbCrLf
        darkR(4) = Common.Func.GetCommonThemeCSS
        ' String.Concat joins the five slots in index order into the returned CSS.
        GetDetailThemeCss = String.Concat(darkR)
    End Function
End Class
