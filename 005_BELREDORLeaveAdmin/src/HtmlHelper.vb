' Builds the CSS text for the leave admin pages as plain strings. GetStyles joins the base
' stylesheet fragments into one block, GetSlimScrollBarCSS supplies the custom scrollbar rules
' with their padding and stacking overrides, and GetLeaveDarkThemeCss supplies colour overrides
' that take effect only under body.dark-theme. Every member is Shared and keeps no state; the
' Template colour fields are read anew on each call. Two stylesheets are built with XML literals,
' and their .Value supplies the finished CSS text.
Imports BELREDOR.Common
Imports BELREDOR.Common.Modcommon
Imports System.Xml.Linq
Imports BELREDOR.Common.Template

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Fragments are joined in a fixed order, and later rules win ties of equal specificity. Moving
    ''' a fragment can change which rule applies. The vbCrLf between pieces keeps each fragment
    ''' starting on its own line.
    ''' </summary>
    Public Shared Function GetStyles() As String
        Return GetMainCSS() & vbCrLf &
            GetButtonCSS() & vbCrLf &
            GetApproverCSS() & vbCrLf &
            GetRomeCss() & vbCrLf &
            GetContextPopupCSS() & vbCrLf &
            GetSlimScrollBarCSS() & vbCrLf &
            GetNewManagementCSS() & vbCrLf &
            Common.HtmlHelper.GetNewButtonCSS(".buttons", True) & vbCrLf &
            GetSuggestListCSS()
    End Function

    ''' <summary>
    ''' Returns the generic rail CSS for the listed scroll panes, followed by page-specific
    ''' overrides that reserve the gutter and lift rails above dropdowns.
    ''' </summary>
    Public Shared Function GetSlimScrollBarCSS() As String
        Dim barW As Integer = 16
        ' The two selector lists pair up by position: each pane in the first list, except html,
        ' has a matching "pane:hover ~ .slim-rail.on" entry in the second. Keep the lists in step
        ' when adding or removing a scrolling pane.
        Dim reserveGutter As String = SlimScrollBarHtml.GetCSS("html, body, #leave_report_container, .popover-content, .select-drop, .follower-search-list", "body:hover ~ .slim-rail.on, #leave_report_container:hover ~ .slim-rail.on, .popover-content:hover ~ .slim-rail.on, .select-drop:hover ~ .slim-rail.on, .follower-search-list:hover ~ .slim-rail.on", False)
        ' Starts with a line break so the formatted overrides never run onto the last line of the
        ' generic rail CSS.
        Dim css As String = vbCrLf
        ' The braces are doubled because the text goes through String.Format, where {{ and }}
        ' become literal braces and {0} takes barW. For example,
        ' #leave_report_container{{padding-right:{0}px;}} becomes
        ' #leave_report_container{padding-right:16px;}. A single brace here would make
        ' String.Format throw a FormatException.
        Dim cssTemplate As XElement = <css>
/*16px against the 17px the native bar used to take out of the same pane, so the
  report rows keep the width they have today. Every element on this page is
  box-sizing:border-box, so the height setreporttableheight writes still lands.*/
#leave_report_container{{padding-right:{0}px;}}
/*The suggestion lists sit at z-index 1001 and the Type / Duration drop downs at
  99999, and their rails are plain siblings, so without this the list paints
  straight over the bar. .popover-content needs nothing: .popover is itself a
  z-index 1060 stacking context, so the rail inside it is already on top.*/
.follower-search-list ~ .slim-rail{{z-index:1002;}}
.select-drop ~ .slim-rail{{z-index:100000;}}
</css>
        ' The overrides come after the generic rail CSS, so the added z-index rules win any tie
        ' with it.
        Return reserveGutter & css & String.Format(cssTemplate.Value, barW)
    End Function

    ''' <summary>
    ''' Every selector is prefixed with body.dark-theme, so none of these rules applies until that
    ''' class is on the body element. The colours come from the Template settings through FromColor,
    ''' so the theme follows whatever those fields hold when this runs.
    ''' </summary>
    Public Shared Function GetLeaveDarkThemeCss() As String
        ' Takes column 0 of the TEMPLATE_COLORS row chosen by TEMPLATE_COLOR_INDEX.
        Dim template_color As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        Dim header_fore_color As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim disabled_color As String = FromColor(Template.DISABLED_COLOR)
        Dim panel_split As String = FromColor(Template.PANEL_SPLIT_COLOR)
        Dim header_color As String = FromColor(Template.HEADER_COLOR)
        Dim edit_bg_color As String = FromColor(Template.EDIT_BG_COLOR)
        Dim edit_border_color As String = FromColor(Template.EDIT_BORDER_COLOR)
        Dim background_color As String = FromColor(Template.BACKGROUND_COLOR)

        ' VB arrays are sized by upper bound, so this gives five slots, 0 to 4, one for each piece
        ' joined at the end.
        Dim result(4) As String

        ' Each <%= %> expression drops the string into the element as text. Reading .Value later
        ' returns it as written, so characters in the colour strings or the button theme CSS need
        ' no escaping here. Where two rules have the same selector and specificity, the later one
        ' wins.
        Dim csscontent As XElement =
        <style>
body.dark-theme {
background:<%= template_color %>;
color: <%= header_fore_color %>;
}
body.dark-theme .content-container {
background:<%= template_color %>;
}
body.dark-theme .content-header {
color:#ffffff;
}
body.dark-theme .event-table td{
color:<%= header_fore_color %>;
}
body.dark-theme .popover-item{
color:<%= header_fore_color %>;
}
body.dark-theme .popover-content, body.dark-theme #approver-search-list, body.dark-theme .follower-search-list{
background:#222;
color:<%= header_fore_color %>;
}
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
body.dark-theme .edit-row{
color: #1a88ce;	
}
body.dark-theme #holidays-display-table td, body.dark-theme #holidays-table td {
border-bottom-color: #474747;
}
body.dark-theme .col-3, body.dark-theme .col-3, body.dark-theme .dlt-box, body.dark-theme .name-box, body.dark-theme .approve-buttons,
body.dark-theme .event-table td, body.dark-theme #approver-search-list, body.dark-theme .follower-search-list, body.dark-theme .edit-type table td{
border-color: #404040;
}
body.dark-theme .edit-type-container {
border-bottom:0px;
}
body.dark-theme #approver-details .caption{
color:<%= header_fore_color %>;
}
body.dark-theme .b-border{
border-bottom-color:#404040;
}
body.dark-theme ul.search-user li.noborder{
background:<%= template_color %>;
}
body.dark-theme .search-input{
border: 1px solid <%= template_color %>;
color:<%= header_fore_color %>;
}
body.dark-theme    ul.search-user {
background:<%= template_color %>;
color:<%= header_fore_color %>;
}
body.dark-theme .caption{
color:<%= header_fore_color %>;
}
body.dark-theme .caption-w{
color:#ffffff;
}
body.dark-theme .event-table tr:hover{
background:#1E1E1E;
color:<%= header_fore_color %>;
}
body.dark-theme .text-input{
background:<%= template_color %>;
color:<%= header_fore_color %>;
border:1px solid #707070;
border-radius:2px;
}
body.dark-theme .non-working-days-box{
border: 1px solid #707070;
}
body.dark-theme .add-non-working-day{
background:<%= template_color %>;
color: <%= header_fore_color %>;
}
body.dark-theme .holiday-date {
color:<%= header_fore_color %>;
}
body.dark-theme .holiday-name {
background:<%= template_color %>;
color:<%= header_fore_color %>;
}
body.dark-theme .holiday-date-box span{
color:<%= header_fore_color %>;
}
body.dark-theme .noselect {
color:<%= header_fore_color %>;
}
body.dark-theme .holiday-year {
background:<%= template_color %>;
}
body.dark-theme .edit-type table  {
/*border-top:1px solid #404040;*/
}
body.dark-theme .edit-type td{
border-bottom:1px solid #404040;
border-top-width:0px; 
}
body.dark-theme  .edit-type table td input {
background:<%= template_color %>;
color:<%= header_fore_color %>;
}
body.dark-theme  .edit-type table td input {
background:<%= template_color %>;
color:<%= header_fore_color %>;
border-bottom: none;
border-image: none;
}
body.dark-theme  #color-picker-ddl ul{
background:#1E1E1E;
}
body.dark-theme .event-table tbody tr:hover {
background-color: #282828;
}
body.dark-theme .input-row.active {
border-bottom: 1px solid <%= header_color %>;
}
body.dark-theme .col-3, body.dark-theme .event-table, body.dark-theme .event-table thead,  body.dark-theme #holidays-display-table, body.dark-theme #holidays-table, 
body.dark-theme #holidays-table input[type='text'], body.dark-theme #leave-type-table, body.dark-theme #leave-type-table input[type='text']{
background-color:#111;
}
body.dark-theme .row .ltype{
color:white;
}
body.dark-theme .lstatus,body.dark-theme .advanced-search input[type=text] {
color: <%= header_fore_color %>;
background-color: <%= background_color %>;
}
body.dark-theme  #leave_report ul.search-user{
background-color: <%= template_color %>;
border-color: <%= edit_border_color %>;
}
/* Dark theme overrides for the report section — change ONLY colours.
   All borders, layout, alignment, spacing, and dropdown sizing stay
   identical to light theme. */
body.dark-theme .select-wrap,
body.dark-theme .leadvancedate {
background: <%= template_color %>;
color: <%= header_fore_color %>;
border-color: <%= edit_border_color %>;
}
body.dark-theme .select-chev,
body.dark-theme .leadvancedate .select-chev {
border-right: 1.5px solid #808090;
border-bottom: 1.5px solid #808090;
}
body.dark-theme .select-label {
color: <%= header_fore_color %>;
}
body.dark-theme .select-drop {
background: <%= template_color %>;
border-color: <%= edit_border_color %>;
}
body.dark-theme .select-option {
color: <%= header_fore_color %>;
}
body.dark-theme .select-option:hover {
background: #383838;
color: <%= header_fore_color %>;
}
body.dark-theme .select-option.active {
background: <%= header_color %>;
color: #ffffff;
}
body.dark-theme .ledisplayaddate {
background-color: <%= template_color %>;
color: <%= header_fore_color %>;
border-color: <%= edit_border_color %>;
}
body.dark-theme #leave_report .follower-search-list {
background-color: <%= edit_bg_color %>;
color: <%= header_fore_color %>;
border: 1px solid <%= edit_border_color %>;
}
body.dark-theme #leave_report .follower-search-list li,
body.dark-theme #leave_report .follower-search-list a {
color: <%= header_fore_color %>;
}
body.dark-theme #leave_report .follower-search-list .user-list:hover,
body.dark-theme #leave_report .follower-search-list .user-list.active {
background-color: <%= header_color %>;
color: #ffffff;
}
body.dark-theme #leave_report input[type=text].search-input {
background-color: <%= template_color %> !important;
}
body.dark-theme .approver-comments{
background-color:#333333;
}
body.dark-theme .comments-arrow{
color:#4BA5FF;
}
body.dark-theme .cover-approver {
background-color:rgba(0, 0, 0, 0.5);
}
body.dark-theme .tab-container ul li, body.dark-theme .tab-container ul li.active:hover{
border: solid 1px <%= template_color %>;
}
body.dark-theme .tab-container ul li:hover {
border: solid 1px #2F7FCF;
}
<%= Common.HtmlHelper.GetNewButtonThemeCSS(".buttons") %>
</style>
        ' .Value flattens the element to its text content, including the CSS comments and every
        ' embedded value.
        result(0) = csscontent.Value
        result(1) = vbCrLf
        result(2) = GetNewManagementThemeCSS()
        result(3) = vbCrLf
        result(4) = GetSuggestListThemeCSS()
        ' String.Concat joins the slots in index order. The management and suggest-list theme CSS
        ' therefore follow the base dark overrides and win ties of equal specificity against them.
        Return String.Concat(result)
    End Function

End Class
