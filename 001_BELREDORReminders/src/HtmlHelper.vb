' Generates the stylesheet text that the application's HTML views embed, built from fixed rule
' blocks and from colours read out of the shared Template settings. Each builder collects its CSS
' by adding string fragments to a throwaway XElement and then reading back its Value, which
' returns those fragments joined in order. GetDetailStyles and GetCalendarStyles join the
' light-mode blocks. The theme functions emit rules scoped under body.dark-theme, so those rules
' apply only when the body carries that class, and they finish by appending shared dark blocks
' such as the date-picker and common theme CSS. Colours pass through FromColor, so each result
' reflects the Template values at the moment of the call.
Imports BELREDOR.Common


Partial Public Class HtmlHelper
#Region "icon paths"
    ''' <summary>
    ''' Each constant is a set of SVG shape elements with no enclosing svg element, drawn in
    ''' coordinates that lie roughly between 0 and 20 on both axes. All of them except ICON_HALF_FMT
    ''' set no fill or stroke, so whatever wraps them has to supply the viewBox and the stroke
    ''' styling.
    ''' </summary>
    Private Const ICON_CAL As String = "<rect x='2.5' y='4' width='15' height='13' rx='2'/><path d='M2.5 8h15M6.5 2.5v3M13.5 2.5v3'/>"
    Private Const ICON_TITLE As String = "<path d='M4 5h12M10 5v11M7.5 16h5'/>"
    Private Const ICON_CLOCK As String = "<circle cx='10' cy='10' r='8'/><path d='M10 5.5V10l3 2'/>"
    Private Const ICON_REPEAT As String = "<path d='M3.8 8.6A6.3 6.3 0 0115.6 7M16.2 11.4A6.3 6.3 0 014.4 13'/><path d='M15.8 3.4V7h-3.6M4.2 16.6V13h3.6'/>"
    Private Const ICON_USER As String = "<circle cx='10' cy='7' r='3.2'/><path d='M4 16.5c0-3.2 2.7-5 6-5s6 1.8 6 5'/>"
    Private Const ICON_USERS As String = "<circle cx='7.5' cy='7' r='2.9'/><path d='M2 16.5c0-3 2.5-4.7 5.5-4.7s5.5 1.7 5.5 4.7'/><path d='M13.6 4.6a2.9 2.9 0 010 5.3M15 12.4c2 .7 3.2 2.2 3.2 4.1'/>"
    Private Const ICON_LIST As String = "<path d='M3.5 5h13M3.5 9h13M3.5 13h9'/>"
    Private Const ICON_CLIP As String = "<path d='M14 6.5l-6 6a2.1 2.1 0 003 3l6-6a3.6 3.6 0 00-5-5l-6.2 6.2a5 5 0 007 7l5.4-5.4'/>"
    Private Const ICON_APP As String = "<rect x='2.5' y='3.5' width='15' height='13' rx='2'/><path d='M2.5 7.5h15'/>"
    Private Const ICON_PCT As String = "<path d='M5.5 14.5l9-9'/><circle cx='6.6' cy='6.6' r='2'/><circle cx='13.4' cy='13.4' r='2'/>"
    Private Const ICON_ALARM As String = "<circle cx='10' cy='11' r='6.4'/><path d='M10 7.6V11l2.5 1.6M3.4 5.2l2.6-2.2M16.6 5.2L14 3'/>"
    Private Const ICON_TAG As String = "<path d='M3.2 3.2h6.3l7.3 7.3-6.3 6.3-7.3-7.3V3.2z'/><path d='M6.6 6.6h.01'/>"
    ''' <summary>
    ''' This is a String.Format template: {0} receives the fill colour of the left half-disc, an arc
    ''' from the top point (10,2.5) to the bottom point (10,17.5) with sweep flag 0, closed along
    ''' the vertical diameter. stroke='none' stops that half from redrawing the circle's outline.
    ''' Because the text goes through String.Format, any literal brace added here would have to be
    ''' doubled.
    ''' </summary>
    Private Const ICON_HALF_FMT As String = "<circle cx='10' cy='10' r='7.5'/><path d='M10 2.5a7.5 7.5 0 000 15z' fill='{0}' stroke='none'/>"
    Private Const ICON_INFO As String = "<circle cx='10' cy='10' r='8'/><path d='M10 9.2v4.6M10 6.3v.5'/>"
    Private Const ICON_POWER As String = "<path d='M10 3v7'/><path d='M5.6 5.8a7 7 0 108.8 0'/>"
    Private Const ICON_BELL As String = "<path d='M4 15h12M6 15V9a4 4 0 018 0v6M8.4 17.2a1.8 1.8 0 003.2 0'/>"
    Private Const ICON_FLAG As String = "<path d='M5 17V3M5 3.8h9.5l-2.2 3.2 2.2 3.2H5'/>"
    Private Const ICON_TICK As String = "<path d='M4 10.6l4.2 4.2L16 5.6'/>"
    Private Const ICON_CROSS As String = "<path d='M5.4 5.4l9.2 9.2M14.6 5.4l-9.2 9.2'/>"
    Private Const ICON_BAN As String = "<circle cx='10' cy='10' r='7.2'/><path d='M4.9 15.1L15.1 4.9'/>"
#End Region
    ''' <summary>
    ''' Joins the detail-view blocks with line breaks. Order matters for the cascade: the reset
    ''' comes first so that later rules of equal specificity override it, and GetNewEventCSS comes
    ''' last so its rules win ties against everything before it.
    ''' </summary>
    Public Shared Function GetDetailStyles() As String
        Return GetResetCSS() & vbCrLf & GetDetailCSS() & vbCrLf & GetButtonStyles() & vbCrLf & GetRomeCss() & vbCrLf & GetContextMenuCSS() & vbCrLf & Common.Func.GetMoveTabCSS() & vbCrLf & GetActivityCSS() & vbCrLf & GetDetailSlimScrollBarCSS() & vbCrLf & GetNewEventCSS()
    End Function
    ''' <summary>
    ''' Calendar-view stylesheet, in order: the calendar layout, then the date-picker rules, then
    ''' the scrollbar styling for the week's event list.
    ''' </summary>
    Public Shared Function GetCalendarStyles() As String
        Return GetCalendarCSS() & vbCrLf & GetRomeCss() & vbCrLf & GetWeekSlimScrollBarCSS()
    End Function

    Public Shared Function GetWeekSlimScrollBarCSS() As String
        ' Styles the slim scrollbar for the #event-holder container. The second selector uses the
        ' general-sibling combinator, so it matches a .slim-rail.on element only when that element
        ' is a later sibling of #event-holder and the holder is hovered.
        Return SlimScrollBarHtml.GetCSS("#event-holder", "#event-holder:hover ~ .slim-rail.on", False)
    End Function

    ''' <summary>
    ''' Returns a fixed reset block that zeroes margin, padding and border on common elements,
    ''' switches every element and pseudo-element to border-box sizing, and hides the clear button
    ''' that Internet Explorer and legacy Edge draw inside text inputs. It also carries two
    ''' non-reset rules, for .ticket-chats paragraphs and for bolder b/strong, which anything loaded
    ''' after it can override.
    ''' </summary>
    Private Shared Function GetResetCSS() As String
        Dim x As XElement = New XElement("css")
        ' Value returns the text unescaped, so the empty quotes in content:'' reach the output as
        ' written.
        x.Add(vbLf & "/* Reset */" & vbLf & "html,body,div,span,applet,object,iframe,h1,h2,h3,h4,h5,h6,p,pre,a,abbr,acronym,address,big,cite,code,del,dfn,em,img,ins,kbd,q,s,samp,small,strike,strong,sub,sup,tt,var,b,u,i,center,dl,dt,dd,ul,li,fieldset,form,label,legend,article,aside,canvas,details,embed,figure,figcaption,footer,header,hgroup,menu,nav,output,ruby,section,summary,time,mark,audio,video{margin:0;padding:0;border:0;font-size:100%;vertical-align:baseline}article,aside,details,figcaption,figure,footer,header,hgroup,menu,nav,section{display:block}body{line-height:1}ul{list-style:none}q{quotes:none}q:before,q:after{content:'';content:none}ol{margin: 0px;}" & vbLf & "*, *:before, *:after {" & vbLf & "box-sizing: border-box;" & vbLf & "}" & vbLf & ".ticket-chats p{" & vbLf & "min-height:20px;" & vbLf & "}" & vbLf & "b, strong {" & vbLf & "font-weight: bolder;" & vbLf & "}" & vbLf & "::-ms-clear { display: none; } /* hide clear icon in input text*/" & vbLf & "    /* End Reset */" & vbLf)
        Return x.Value
    End Function

    ''' <summary>
    ''' Dark-theme rules for the list and menu views. Prefixing every selector with body.dark-theme
    ''' both limits the rules to dark mode and raises their specificity above the plain selectors
    ''' they mirror. Colours are added as separate Add calls between literal fragments: each
    ''' fragment ends with a property name and the next one starts with the semicolon, so an
    ''' inserted colour must be a bare CSS value.
    ''' </summary>
    Public Shared Function GetThemeCss() As String
        ' Column 0 of the TEMPLATE_COLORS row chosen by TEMPLATE_COLOR_INDEX serves as the main
        ' dark background. GetDetailThemeCss also reads column 2 of the same row.
        Dim dark_theme_color As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim header_foreclr As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim headerfore_clr3 As String = FromColor(Template.HEADER_FORE_COLOR3)
        Dim style_control_leftbgclr As String = FromColor(Template.STYLE_CONTROL_LEFT_BG_COLOR)
        Dim disabled_color As String = FromColor(Template.DISABLED_COLOR)
        Dim left_menu As String = FromColor(Template.LEFT_MENU_COLOR)
        ' The XElement is used only as a text buffer. Each string passed to Add is appended as
        ' text, and Value returns the joined text, so the element name never appears in the
        ' output.
        Dim xe As XElement = New XElement("style")
        xe.Add(vbLf & "body.dark-theme {" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list li{" & vbLf & "background: ")
        xe.Add(left_menu)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list{" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .taskName {" & vbLf & "color: ")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .project-name{" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "color: ")
        xe.Add(header_foreclr)
        ' The hover colour #1A88CE is a literal and does not follow the Template settings.
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme ul.task-menu li:hover {" & vbLf & "color:#1A88CE;" & vbLf & "}" & vbLf & "body.dark-theme .circles-integer{" & vbLf & "color: ")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .login-container .tasktitle{" & vbLf & "color: ")
        xe.Add(headerfore_clr3)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .login-container input[type=text], body.dark-theme .login-container input[type=password]{" & vbLf & "background: ")
        xe.Add(left_menu)
        xe.Add(";" & vbLf & "color: ")
        xe.Add(headerfore_clr3)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme ul.task-menu li {" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_menus .popover {" & vbLf & "border: 1px solid red;" & vbLf & "}" & vbLf & "body.dark-theme .popover-container {" & vbLf & "border: none;" & vbLf & "}" & vbLf & "body.dark-theme .popover-content {" & vbLf & "border: none;" & vbLf & "}" & vbLf & "body.dark-theme #task-search{" & vbLf & "background: ")
        xe.Add(left_menu)
        xe.Add(";" & vbLf & "border: 1px solid #474747;" & vbLf & "}" & vbLf & "body.dark-theme #task-search.active {" & vbLf & "border: 1px solid #428BCA;" & vbLf & "}" & vbLf & vbLf & "body.dark-theme #task-search input{" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_menus ul.popover-list{" & vbLf & "background: ")
        xe.Add(left_menu)
        xe.Add(";" & vbLf & "border:solid 0px;" & vbLf & "}" & vbLf & "body.dark-theme #au_menus .popover-item:hover {" & vbLf & "background: ")
        xe.Add(FromColor(Template.ROW_SEL_BG_COLOR))
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_menus .popover-item {" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_menus .popover-item a{" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_menus .popover-item.no-hover:hover {" & vbLf & "background: ")
        xe.Add(left_menu)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_menus .popover-item.active {" & vbLf & "background-color: #428BCA;" & vbLf & "color:white;" & vbLf & "}" & vbLf & "body.dark-theme .ot-name, body.dark-theme .refresh-container .refresh-name{" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_settingsmenu .popover {" & vbLf & "border: 1px solid red !important;" & vbLf & "}" & vbLf & "body.dark-theme .ot-account {" & vbLf & "background: ")
        xe.Add(disabled_color)
        xe.Add(";" & vbLf & "}" & vbLf & "/*body.dark-theme .signout-container {" & vbLf & "background: ")
        xe.Add(disabled_color)
        xe.Add(";" & vbLf & "}*/" & vbLf & "body.dark-theme #au_menus.popover{" & vbLf & "border: 1px solid #428BCA !important;" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_settingsmenu.popover{" & vbLf & "border: 1px solid #428BCA !important;" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .bottom-sep{" & vbLf & "border-bottom-color:")
        xe.Add(FromColor(Template.LINE_SEP_COLOR))
        ' The .hidescrolltask strip is fixed, 17px wide along the right edge, starting 35px from
        ' the top. Opacity 0 makes it invisible, but its z-index of 1000 still places it above
        ' lower-stacked content in that strip, so it receives the pointer events there.
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .hidescrolltask{" & vbLf & "position: fixed;" & vbLf & "right: 0;" & vbLf & "top: 35px;" & vbLf & "bottom: 0;" & vbLf & "width: 17px;" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "opacity: 0.0;" & vbLf & "z-index: 1000;" & vbLf & "}  " & vbLf & "body.dark-theme ul.task-list li:hover {" & vbLf & "background-color:rgb(66, 66, 66);" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list li.task-closed{" & vbLf & "background-color:#222;" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list li.active {" & vbLf & "background-color:#828181;" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list li.active .max-lines{" & vbLf & "color:#ffffff;" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list li.active .due{" & vbLf & "color:#32db32;" & vbLf & "}" & vbLf & "body.dark-theme ul.task-list li.active .overdue {" & vbLf & "color: #9F0000;" & vbLf & "}" & vbLf & "body.dark-theme .highlight{" & vbLf & "border:dashed 1px white;" & vbLf & "}" & vbLf)

        ' The shared theme CSS is appended with no separator; none is needed because the last
        ' fragment above ends with a line feed.
        Return xe.Value & Common.Func.GetCommonThemeCSS()
    End Function

    ''' <summary>
    ''' Dark-theme rules for the weekly calendar: the week header, the day strip with today's
    ''' highlight and event dots, the event list with its finished and active states, and project
    ''' badges. Most shades are literal hex values; only the background, the header foreground and
    ''' the selection blue are taken from Template.
    ''' </summary>
    Public Shared Function GetWeeklyDarkThemeCss() As String
        Dim dark_theme_color As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim header_foreclr As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim header_bg As String = FromColor(Template.BACKGROUND_COLOR)
        Dim headerfore_clr3 As String = FromColor(Template.HEADER_FORE_COLOR3)
        Dim left_menu As String = FromColor(Template.LEFT_MENU_COLOR)
        Dim row_select_clr As String = FromColor(Template.ROW_SEL_BG_COLOR)
        Dim select_blue_clr As String = FromColor(Template.SELECT_BLUE_COLOR)
        Dim panel_split_clr As String = FromColor(Template.PANEL_SPLIT_COLOR)
        Dim disabled_color As String = FromColor(Template.DISABLED_COLOR)
        Dim xe As XElement = New XElement("style")
        xe.Add(vbLf & "body.dark-theme .calendar {" & vbLf & "background:")
        xe.Add(header_bg)
        xe.Add(";" & vbLf & "border-top:0px;" & vbLf & "border-bottom:1px solid #2C2C2C;" & vbLf & "}" & vbLf & "body.dark-theme .week-header {" & vbLf & "color:")
        xe.Add(select_blue_clr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .week-day li{" & vbLf & "color:#8A8F96;" & vbLf & "text-decoration:none;" & vbLf & "}" & vbLf & "body.dark-theme .week-day li:hover{" & vbLf & "background:#2A2A2B;" & vbLf & "color:#3794FF !important;" & vbLf & "}" & vbLf & "body.dark-theme .week-day li.today{" & vbLf & "background:")
        xe.Add(select_blue_clr)
        ' .today:hover repeats the .today colours so the general day-hover rule does not recolour
        ' today's cell. Both rules mark color as !important, and among !important declarations the
        ' more specific .today:hover selector wins.
        xe.Add(";" & vbLf & "color:#ffffff !important;" & vbLf & "}" & vbLf & "body.dark-theme .week-day li.today:hover{" & vbLf & "background:")
        xe.Add(select_blue_clr)
        xe.Add(";" & vbLf & "color:#ffffff !important;" & vbLf & "}" & vbLf & "body.dark-theme .week-day li .dot{" & vbLf & "background:#5A5F66;" & vbLf & "}" & vbLf & "body.dark-theme .week-day li.today .dot{" & vbLf & "background:#ffffff;" & vbLf & "}" & vbLf & "body.dark-theme .week-day li.empty .dot{" & vbLf & "background:transparent;" & vbLf & "}" & vbLf & "body.dark-theme #event-holder {" & vbLf & "background:")
        xe.Add(header_bg)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .event-header {" & vbLf & "background:#1B3040;" & vbLf & "color:#9DBDD4;" & vbLf & "border-top:0px;" & vbLf & "border-bottom:0px;" & vbLf & "}" & vbLf & "body.dark-theme .event-header .dchip {" & vbLf & "background:#2B6D94;" & vbLf & "color:#ffffff;" & vbLf & "}" & vbLf & "body.dark-theme .event-header.istoday .dchip {" & vbLf & "background:#29B6F6;" & vbLf & "color:#06293B;" & vbLf & "}" & vbLf & "body.dark-theme .event {" & vbLf & "background:#252526;" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "border-bottom:0px;" & vbLf & "}" & vbLf & "body.dark-theme .event:hover{" & vbLf & "background-color:#2D2D2F;" & vbLf & "}" & vbLf & "body.dark-theme .event.active, body.dark-theme .event-group.finished .event.active, body.dark-theme .event.finished.active, body.dark-theme .event-group.finished .event.active:hover, body.dark-theme .event.finished.active:hover{" & vbLf & "background-color:#2B3A4A;" & vbLf & "border-bottom:0px;" & vbLf & "box-shadow: inset 0px 0px 0px 1px #3A5C7D;" & vbLf & "}" & vbLf & "body.dark-theme .event-group.finished .event, body.dark-theme .event.finished, body.dark-theme .event-group.finished .event:hover, body.dark-theme .event.finished:hover{" & vbLf & "background: #212122;" & vbLf & "}" & vbLf & "body.dark-theme .event .event-name{" & vbLf & "color:#DCDCDC;" & vbLf & "}" & vbLf & "body.dark-theme .event-group.finished .event .event-name, body.dark-theme .event.finished .event-name{" & vbLf & "color:#6F747C;" & vbLf & "}" & vbLf & "body.dark-theme .event .time .t1{" & vbLf & "color:#DCDCDC;" & vbLf & "}" & vbLf & "body.dark-theme .event .time .t2{" & vbLf & "color:#DCDCDC;" & vbLf & "}" & vbLf & "body.dark-theme .event-group.finished .event .t1, body.dark-theme .event.finished .t1, body.dark-theme .event-group.finished .event .t2, body.dark-theme .event.finished .t2{" & vbLf & "color:#6F747C;" & vbLf & "}" & vbLf & "body.dark-theme .description{" & vbLf & "color:#84898F;" & vbLf & "}" & vbLf & "body.dark-theme .previous_message span{" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .calendar .prev,body.dark-theme .calendar .next {" & vbLf & "color: #8A8A8A;" & vbLf & "}" & vbLf & "body.dark-theme .calendar .prev:hover, body.dark-theme .calendar .next:hover{" & vbLf & "background-color:#404036 !important;" & vbLf & "}" & vbLf & "body.dark-theme .project-name{" & vbLf & "background-color: #3A2B44;" & vbLf & "color:#C98FE0;" & vbLf & "}" & vbLf & "body.dark-theme .project-name.remote-server{" & vbLf & "background-color: #22314E;" & vbLf & "color:#7FA9F5;" & vbLf & "}" & vbLf & "body.dark-theme .leave-badge-num{" & vbLf & "border:1px solid #fff;" & vbLf & "box-shadow: 1px 1px 5px rgba(255,255,255, .2);" & vbLf & "}" & vbLf & "body.dark-theme .calendar-view{" & vbLf & "background: ")
        xe.Add(header_bg)
        xe.Add(";" & vbLf & "}" & vbLf)

        ' The date-picker dark rules come after a CRLF, so they sit later in the cascade and win
        ' ties with the rules above.
        Return xe.Value & vbCrLf & GetRomeDarkThemeCss()
    End Function


    ''' <summary>
    ''' Colours the seven date-picker day cells in a row. Each token in st from "1" to "7" turns the
    ''' cell at that position, counted from the end of the row, blue (#3498DB); every other cell
    ''' keeps the default colour. For example, st = "1,7" marks the last cell and the seventh cell
    ''' from the end, which in a seven-cell row is the first; "1,1" has the same effect as "1".
    ''' </summary>
    Public Shared Function GetNonWorkingDaysCss(st As Object) As String
        Dim ss As String
        Try
            ' st is typed Object, so Split is bound at run time. A value that has no split method,
            ' or Nothing, throws here, and the Catch below handles it.
            Dim v As String() = st.split(",")

            ' Unmarked days are a fixed grey in light mode; in dark mode they take the header
            ' foreground colour instead, so they follow the theme's text colour.
            Dim thm_clr As String = "#7D7D7D"
            If Template.IS_DARK_THEME Then
                thm_clr = FromColor(Template.HEADER_FORE_COLOR)
            End If

            Dim d1 As String = thm_clr
            Dim d2 As String = thm_clr
            Dim d3 As String = thm_clr
            Dim d4 As String = thm_clr
            Dim d5 As String = thm_clr
            Dim d6 As String = thm_clr
            Dim d7 As String = thm_clr
            ' Tokens are compared exactly. " 2" with a leading space, "0", "8", or the empty token
            ' produced by ",," falls through the Select Case and changes nothing. An empty st
            ' splits into one empty token, so all seven cells keep the default colour.
            For Each r In v
                Select Case r
                    Case "1"
                        d1 = "#3498DB"
                    Case "2"
                        d2 = "#3498DB"
                    Case "3"
                        d3 = "#3498DB"
                    Case "4"
                        d4 = "#3498DB"
                    Case "5"
                        d5 = "#3498DB"
                    Case "6"
                        d6 = "#3498DB"
                    Case "7"
                        d7 = "#3498DB"
                End Select
            Next

            Dim xe As XElement = New XElement("style")
            ' nth-last-child(N) counts from the end of .rd-days-row, so d1 styles the last cell
            ' and d7 the seventh cell from the end. Which weekday that is depends on how the
            ' picker orders its columns.
            xe.Add(vbLf & "        .rd-days-row .rd-day-body:nth-last-child(1){" & vbLf & "        color:")
            xe.Add(d1)
            xe.Add(";" & vbLf & "        }" & vbLf & "       .rd-days-row .rd-day-body:nth-last-child(2){" & vbLf & "        color:")
            xe.Add(d2)
            xe.Add(";" & vbLf & "        }" & vbLf & "        .rd-days-row .rd-day-body:nth-last-child(3){" & vbLf & "        color:")
            xe.Add(d3)
            xe.Add(";" & vbLf & "        }" & vbLf & "        .rd-days-row .rd-day-body:nth-last-child(4){" & vbLf & "        color:")
            xe.Add(d4)
            xe.Add(";" & vbLf & "        }" & vbLf & "        .rd-days-row .rd-day-body:nth-last-child(5){" & vbLf & "        color:")
            xe.Add(d5)
            xe.Add(";" & vbLf & "        }" & vbLf & "        .rd-days-row .rd-day-body:nth-last-child(6){" & vbLf & "        color:")
            xe.Add(d6)
            xe.Add(";" & vbLf & "        }" & vbLf & "      .rd-days-row .rd-day-body:nth-last-child(7){" & vbLf & "        color:")
            xe.Add(d7)
            xe.Add(";" & vbLf & "        }" & vbLf & " " & vbLf & "           ")
            ss = xe.Value
        Catch ex As Exception
            ' On any failure the error is logged and ss is never assigned, so the function returns
            ' Nothing. VB's & operator treats Nothing as an empty string.
            LogData(ex)
        End Try
        Return ss
    End Function
    ''' <summary>
    ''' Dark-theme rules for the detail view: form controls, status and priority dropdowns, reminder
    ''' boxes, half-day toggles, popovers, the comment box and the calendar table. The result joins
    ''' four parts separated by CRLF: these rules, the date-picker dark CSS, the common theme CSS
    ''' and the new-event theme CSS.
    ''' </summary>
    Public Shared Function GetDetailThemeCss() As String
        ' Runs on every call, before any CSS is built, passing the resource image and the file
        ' name timeimgg2.png to EmbedImageToSourcePath. Its outcome does not feed into the
        ' returned string.
        EmbedImageToSourcePath(My.Resources.historyy, "timeimgg2.png", True)
        Dim dark_theme_color As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        ' Column 2 of the active TEMPLATE_COLORS row supplies the .content-header background,
        ' while column 0 is the general dark background.
        Dim cmt_bg_clr As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2))
        Dim header_foreclr As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim cpfcl As String = FromColor(Template.PERSONAL_MESSAGE_FORE_COLOR)
        Dim psplclr As String = FromColor(Template.PANEL_SPLIT_COLOR)
        Dim disabled_color As String = FromColor(Template.DISABLED_COLOR)
        Dim cntrl_sep_clr As String = FromColor(Template.CONTROL_SEP_COLOR)
        Dim header_clr As String = FromColor(Template.HEADER_COLOR)
        ' Dim s(6) creates seven slots, indices 0 to 6, and exactly seven parts are stored below
        ' through k. Adding another part needs a larger bound; otherwise the extra assignment
        ' raises IndexOutOfRangeException.
        Dim s(6) As String
        Dim k As Integer = 0
        Dim xe As XElement = New XElement("style")
        xe.Add(vbLf & "body.dark-theme {" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .project-name{" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "color: ")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .caption, body.dark-theme .absolute-caption{" & vbLf & "color:")
        xe.Add(cpfcl)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .form-control {" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .control-box{" & vbLf & "/*border-bottom: 1px solid #404040;*/" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "border-bottom: 1px solid #303030;" & vbLf & "}" & vbLf & "body.dark-theme .control-box.active {" & vbLf & "border-bottom: 1px solid ")
        xe.Add(header_clr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .text-input {" & vbLf & "/*background:")
        xe.Add(dark_theme_color)
        xe.Add(";*/" & vbLf & "background-color:transparent;" & vbLf & "color: ")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .reminder-box .text-input{" & vbLf & "background-color:transparent;" & vbLf & "}" & vbLf & "body.dark-theme ul.search-user  li.noborder {" & vbLf & "background:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .lstatus, body.dark-theme .lpercentage, body.dark-theme .lpriority, body.dark-theme .dropdown{" & vbLf & "outline: 0px;" & vbLf & "border: 1px solid ")
        xe.Add(psplclr)
        xe.Add(";" & vbLf & "border-image: none;" & vbLf & "box-shadow: none;" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "/*background-color:")
        xe.Add(disabled_color)
        xe.Add(";*/" & vbLf & "background-color: #333333;" & vbLf & "}" & vbLf & "body.dark-theme .assignee-name{" & vbLf & "color: ")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .created-by, body.dark-theme .created-time{" & vbLf & "color:")
        xe.Add(cpfcl)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .reminder-round-box{" & vbLf & "background-color:")
        xe.Add(cntrl_sep_clr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme #au_remindertime.popover{" & vbLf & "background-color:")
        xe.Add(cntrl_sep_clr)
        xe.Add(";" & vbLf & "border: solid 1px #474747;" & vbLf & "}" & vbLf & "body.dark-theme .popover-item{" & vbLf & "color: ")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .choose-file {" & vbLf & "background-color:#919294;" & vbLf & "}" & vbLf & "body.dark-theme .half-day{" & vbLf & "background-color: #373737;" & vbLf & "border:solid 1px #4A4A4A;" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .half-day:hover {" & vbLf & "background-color: #404040;" & vbLf & "}" & vbLf & "body.dark-theme .half-day.active {" & vbLf & "background-color: #318CE7;" & vbLf & "border:solid 1px #5AACFF;" & vbLf & "color: #ffffff;" & vbLf & "}" & vbLf & "body.dark-theme .half-day.disabled {" & vbLf & "color: #777;" & vbLf & "}" & vbLf & "body.dark-theme .half-day.disabled:hover {" & vbLf & "background-color: #373737;" & vbLf & "}" & vbLf & "body.dark-theme .input-row{" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .content-header{" & vbLf & "background-color:")
        xe.Add(cmt_bg_clr)
        xe.Add(";" & vbLf & "color:")
        xe.Add(FromColor(Template.CHAT_NAME_HEADER))
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .popover-item{" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .popover-content, body.dark-theme #approver-search-list, body.dark-theme #follower-search-list, body.dark-theme  #assignee-search-list{" & vbLf & "background:#222;" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "border-color:#3c3c3c;" & vbLf & "}" & vbLf & "body.dark-theme #calendar-display-view table {" & vbLf & "background-color:#171717;" & vbLf & "}" & vbLf & "body.dark-theme #calendar-display-view table td{" & vbLf & "border-bottom: solid 1px #0f0f0f;" & vbLf & "}" & vbLf & "body.dark-theme #calendar-display-view table td.d-caption-bold{" & vbLf & "border-bottom: solid 1px #151515;" & vbLf & "}" & vbLf & "body.dark-theme .d-caption {" & vbLf & "background-color:#171717;" & vbLf & "color:")
        xe.Add(header_foreclr)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .d-caption-bold, body.dark-theme .d-caption-bold .d-caption {" & vbLf & "background-color:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "color:#ffffff;" & vbLf & "}" & vbLf & "body.dark-theme .d-combine, body.dark-theme .d-combine .d-caption {" & vbLf & "background-color:")
        xe.Add(dark_theme_color)
        xe.Add(";" & vbLf & "}" & vbLf & "/*** Popover ***/" & vbLf & "body.dark-theme .popover{" & vbLf & "border-color: #404040;" & vbLf & "box-shadow: 0px 5px 10px #404040; " & vbLf & "background:#252526;" & vbLf & "}" & vbLf & "body.dark-theme .popover-item a{" & vbLf & "color: #ffffff;" & vbLf & "}" & vbLf & "body.dark-theme .popover-item.active{" & vbLf & "color:#ffffff;" & vbLf & "}" & vbLf & "body.dark-theme .popover-item:hover{" & vbLf & "background:#383838;" & vbLf & "}" & vbLf & "/*** End Popover ***/" & vbLf & "body.dark-theme #txtcomments{" & vbLf & "background-color:#333333;" & vbLf & "}" & vbLf & "body.dark-theme #trarrowcomments td{" & vbLf & "color:#4BA5FF;" & vbLf & "}" & vbLf & "body.dark-theme #reminder-info{" & vbLf & "color: ")
        xe.Add(cpfcl)
        xe.Add(";" & vbLf & "}" & vbLf & "body.dark-theme .task-wf img{left: -13px;}" & vbLf)
        ' k advances after each store, so the parts fill slots 0 to 6 in the order written: this
        ' block, CRLF, the date-picker dark CSS, CRLF, the common theme CSS, CRLF, and the
        ' new-event theme CSS.
        s(k) = xe.Value
        k = k + 1
        s(k) = vbCrLf
        k = k + 1
        s(k) = GetRomeDarkThemeCss()
        k = k + 1
        s(k) = vbCrLf
        k = k + 1
        s(k) = Common.Func.GetCommonThemeCSS()
        k = k + 1
        s(k) = vbCrLf
        k = k + 1
        s(k) = GetNewEventThemeCSS()
        ' String.Concat joins the slots in index order and treats a Nothing element as empty, so a
        ' part that returns Nothing adds nothing to the result.
        Return String.Concat(s)

    End Function

End Class
