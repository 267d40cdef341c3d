' Produces CSS text for the leave admin pages as plain strings. GetStyles joins the output of
' several other style helpers into one block. GetLeaveDarkThemeCss builds a separate block of
' dark-theme overrides. It reads color values from the shared template and color constants
' imported from the Common modules, turns each into text with FromColor, embeds them in an XML
' literal and returns that literal's text. Both methods are shared and keep no state of their own,
' so their result depends only on those imported values at the time of the call.
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.Template

Partial Public Class HtmlHelper

    ''' <summary>
    ''' Joins the five CSS blocks in a fixed order, with a CRLF between each. Among rules of equal
    ''' specificity the later one wins, so reordering the parts can change how the page looks.
    ''' </summary>
    Public Shared Function GetStyles() As String
        Return GetMainCSS() & vbCrLf & _
                GetButtonCSS() & vbCrLf & _
                GetApproverCSS() & vbCrLf & _
                GetRomeCss() & vbCrLf & GetContextPopupCSS()
    End Function

    ''' <summary>
    ''' Every selector below starts with body.dark-theme, so these rules apply only while the body
    ''' element carries that class. Because that prefix makes them more specific than bare class
    ''' selectors, they override matching light-theme rules wherever both are loaded.
    ''' </summary>
    Public Shared Function GetLeaveDarkThemeCss() As String
        ' The background is taken from column 0 of the TEMPLATE_COLORS row chosen by
        ' TEMPLATE_COLOR_INDEX, so the dark background follows whichever template row that index
        ' selects when the method runs.
        Dim bg As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        Dim fg As String = FromColor(HEADER_FORE_COLOR)
        Dim disabled As String = FromColor(DISABLED_COLOR)
        Dim splitColor As String = FromColor(PANEL_SPLIT_COLOR)
        ' headerColor marks active and selected states: the active input row's underline, the
        ' active dropdown option, and hovered or active users in the report follower list.
        Dim headerColor As String = FromColor(HEADER_COLOR)
        Dim editBg As String = FromColor(EDIT_BG_COLOR)
        Dim editBorder As String = FromColor(EDIT_BORDER_COLOR)
        ' editBg and bgColor each feed only a few rules. editBg colors the report follower list,
        ' and bgColor colors the status field and the advanced-search text inputs.
        Dim bgColor As String = FromColor(BACKGROUND_COLOR)

        ' The stylesheet is written as an XML literal so the color strings can be embedded with
        ' <%= %>. CSS braces and comments pass through as plain element text. Many colors below
        ' are fixed hex values and do not change with the template.
        Dim Style As XElement = <style>
body.dark-theme {
background:<%= bg %>;
color: <%= fg %>;
}
body.dark-theme .content-container {
background:<%= bg %>;
}
body.dark-theme .content-header {
color:#ffffff;
}
body.dark-theme .event-table td{
color:<%= fg %>;
}
body.dark-theme .popover-item{
color:<%= fg %>;
}
body.dark-theme .popover-content, body.dark-theme #approver-search-list, body.dark-theme .follower-search-list{
background:#222;
color:<%= fg %>;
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
color:<%= fg %>;
}
body.dark-theme .b-border{
border-bottom-color:#404040;
}
body.dark-theme ul.search-user li.noborder{
background:<%= bg %>;
}
body.dark-theme .search-input{
border: 1px solid <%= bg %>;
color:<%= fg %>;
}
body.dark-theme    ul.search-user {
background:<%= bg %>;
color:<%= fg %>;
}
body.dark-theme .caption{
color:<%= fg %>;
}
body.dark-theme .caption-w{
color:#ffffff;
}
body.dark-theme .event-table tr:hover{
background:#1E1E1E;
color:<%= fg %>;
}
body.dark-theme .text-input{
background:<%= bg %>;
color:<%= fg %>;
border:1px solid #707070;
border-radius:2px;
}
body.dark-theme .non-working-days-box{
border: 1px solid #707070;
}
body.dark-theme .add-non-working-day{
background:<%= bg %>;
color: <%= fg %>;
}
body.dark-theme .holiday-date {
color:<%= fg %>;
}
body.dark-theme .holiday-name {
background:<%= bg %>;
color:<%= fg %>;
}
body.dark-theme .holiday-date-box span{
color:<%= fg %>;
}
body.dark-theme .noselect {
color:<%= fg %>;
}
body.dark-theme .holiday-year {
background:<%= bg %>;
}
body.dark-theme .edit-type table  {
/*border-top:1px solid #404040;*/
}
body.dark-theme .edit-type td{
border-bottom:1px solid #404040;
border-top-width:0px; 
}
body.dark-theme  .edit-type table td input {
background:<%= bg %>;
color:<%= fg %>;
}
body.dark-theme  .edit-type table td input {
background:<%= bg %>;
color:<%= fg %>;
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
border-bottom: 1px solid <%= headerColor %>;
}
body.dark-theme .col-3, body.dark-theme .event-table, body.dark-theme .event-table thead,  body.dark-theme #holidays-display-table, body.dark-theme #holidays-table, 
body.dark-theme #holidays-table input[type='text'], body.dark-theme #leave-type-table, body.dark-theme #leave-type-table input[type='text']{
background-color:#111;
}
body.dark-theme .row .ltype{
color:white;
}
body.dark-theme .lstatus,body.dark-theme .advanced-search input[type=text] {
color: <%= fg %>;
background-color: <%= bgColor %>;
}
body.dark-theme  #leave_report ul.search-user{
background-color: <%= bg %>;
border-color: <%= editBorder %>;
}
/* Dark theme overrides for the report section — change ONLY colours.
   All borders, layout, alignment, spacing, and dropdown sizing stay
   identical to light theme. */
body.dark-theme .select-wrap,
body.dark-theme .leadvancedate {
background: <%= bg %>;
color: <%= fg %>;
border-color: <%= editBorder %>;
}
body.dark-theme .select-chev,
body.dark-theme .leadvancedate .select-chev {
border-right: 1.5px solid #808090;
border-bottom: 1.5px solid #808090;
}
body.dark-theme .select-label {
color: <%= fg %>;
}
body.dark-theme .select-drop {
background: <%= bg %>;
border-color: <%= editBorder %>;
}
body.dark-theme .select-option {
color: <%= fg %>;
}
body.dark-theme .select-option:hover {
background: #383838;
color: <%= fg %>;
}
body.dark-theme .select-option.active {
background: <%= headerColor %>;
color: #ffffff;
}
body.dark-theme .ledisplayaddate {
background-color: <%= bg %>;
color: <%= fg %>;
border-color: <%= editBorder %>;
}
body.dark-theme #leave_report .follower-search-list {
background-color: <%= editBg %>;
color: <%= fg %>;
border: 1px solid <%= editBorder %>;
}
body.dark-theme #leave_report .follower-search-list li,
body.dark-theme #leave_report .follower-search-list a {
color: <%= fg %>;
}
body.dark-theme #leave_report .follower-search-list .user-list:hover,
body.dark-theme #leave_report .follower-search-list .user-list.active {
background-color: <%= headerColor %>;
color: #ffffff;
}
body.dark-theme #leave_report input[type=text].search-input {
background-color: <%= bg %> !important;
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
border: solid 1px <%= bg %>;
}
body.dark-theme .tab-container ul li:hover {
border: solid 1px #2F7FCF;
}
    </style>
        ' Value returns only the element's text content, without the surrounding style tags. The
        ' caller therefore receives bare CSS rules to place inside its own style element or
        ' stylesheet.
        Return Style.Value
    End Function

End Class
