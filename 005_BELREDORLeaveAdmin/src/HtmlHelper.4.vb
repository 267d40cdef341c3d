' Builds the CSS text for the leave admin pages as plain strings: icon rules whose images are
' inline SVG data URIs, a dark-theme stylesheet, the user-suggestion dropdown styles in light and
' dark form, and the approver tag styles. Every function is Shared and returns a string for the
' caller to join into a page. No state is kept between calls; the only outside inputs are Template
' colours passed through FromColor. Most functions use an XML literal element as a text buffer:
' each Add appends a text node, and Value returns those nodes joined as raw text. SuggestSel
' spreads one selector suffix over four dropdown containers, so a single rule body styles all of
' them.
Imports System.Data
Imports BELREDOR.Common.Modcommon
Imports System.IO
Imports BELREDOR.Common
Imports System
Imports System.Text
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.ControlChars
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.Xml
Partial Public Class HtmlHelper
#Region "Icon CSS"
    ''' <summary>
    ''' Emits six rules: the approver, applicants and notify icons with a light stroke, then the
    ''' same three shapes under body.dark-theme with a different stroke. The path data is repeated
    ''' for each theme, so a change to a shape has to be made in both lines.
    ''' </summary>
    Private Shared Function GetRailIconCSS() As String
        Dim sb As New System.Text.StringBuilder
        ' The dark rules follow these, but they would win anyway, because the extra
        ' body.dark-theme part makes their selector more specific.
        sb.AppendLine(".ap-ico.ico-approver{background-image:" & RailIcon("<circle cx='9' cy='6' r='3.2'/><path d='M3.2 15.2c0-3.2 2.6-4.9 5.8-4.9s5.8 1.7 5.8 4.9'/>", "#8b909b") & ";}")
        sb.AppendLine(".ap-ico.ico-applicants{background-image:" & RailIcon("<circle cx='6.6' cy='6' r='2.9'/><path d='M1.4 15.1c0-2.9 2.3-4.5 5.2-4.5s5.2 1.6 5.2 4.5'/><path d='M12.2 4.1a2.6 2.6 0 0 1 0 4.8'/><path d='M13.2 10.8c2.1.4 3.4 1.9 3.4 4.3'/>", "#8b909b") & ";}")
        sb.AppendLine(".ap-ico.ico-notify{background-image:" & RailIcon("<path d='M9 2.2a4.3 4.3 0 0 0-4.3 4.3v3L3.4 12.2h11.2L13.3 9.5v-3A4.3 4.3 0 0 0 9 2.2z'/><path d='M7.3 14.1a1.8 1.8 0 0 0 3.4 0'/>", "#8b909b") & ";}")
        sb.AppendLine("body.dark-theme .ap-ico.ico-approver{background-image:" & RailIcon("<circle cx='9' cy='6' r='3.2'/><path d='M3.2 15.2c0-3.2 2.6-4.9 5.8-4.9s5.8 1.7 5.8 4.9'/>", "#8a8f98") & ";}")
        sb.AppendLine("body.dark-theme .ap-ico.ico-applicants{background-image:" & RailIcon("<circle cx='6.6' cy='6' r='2.9'/><path d='M1.4 15.1c0-2.9 2.3-4.5 5.2-4.5s5.2 1.6 5.2 4.5'/><path d='M12.2 4.1a2.6 2.6 0 0 1 0 4.8'/><path d='M13.2 10.8c2.1.4 3.4 1.9 3.4 4.3'/>", "#8a8f98") & ";}")
        sb.AppendLine("body.dark-theme .ap-ico.ico-notify{background-image:" & RailIcon("<path d='M9 2.2a4.3 4.3 0 0 0-4.3 4.3v3L3.4 12.2h11.2L13.3 9.5v-3A4.3 4.3 0 0 0 9 2.2z'/><path d='M7.3 14.1a1.8 1.8 0 0 0 3.4 0'/>", "#8a8f98") & ";}")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Wraps the inner markup in an 18x18 SVG with a matching 0 0 18 18 viewBox, so path
    ''' coordinates are in pixels. Fill is none and the colour is applied as the stroke, so every
    ''' shape draws as a 1.4-unit outline with rounded ends and joins.
    ''' </summary>
    Private Shared Function RailIcon(inner As String, color As String) As String
        Dim svg As String = "<svg xmlns='http://www.w3.org/2000/svg' width='18' height='18' viewBox='0 0 18 18' fill='none' stroke='" & color & "' stroke-width='1.4' stroke-linecap='round' stroke-linejoin='round'>" & inner & "</svg>"
        ' Percent-encodes only the characters that would break a data URI inside url("..."). "<"
        ' and ">" become %3C and %3E. "#" must become %23, or everything after it would be read as
        ' a URL fragment, so "#8b909b" turns into "%238b909b". Double quotes become single quotes
        ' so they cannot close the surrounding url(""...""). Spaces and apostrophes stay raw,
        ' which the quoted url() accepts.
        svg = svg.Replace("<", "%3C").Replace(">", "%3E").Replace("#", "%23").Replace("""", "'")
        ' The result is a complete background-image value, e.g.
        ' url("data:image/svg+xml;charset=utf-8,%3Csvg ...%3E"), which the callers drop between
        ' "background-image:" and ";}".
        Return "url(""data:image/svg+xml;charset=utf-8," & svg & """)"
    End Function

    ''' <summary>
    ''' The .ok button gets one white thumbs-up with no dark-theme or hover variant, so it looks the
    ''' same in both themes. The .no button gets the same thumb turned upside down, in four colours:
    ''' light, light hover, dark and dark hover.
    ''' </summary>
    Private Shared Function GetVerdictIconCSS() As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine(".mgmt-btn.ok .mico{background-image:" & VerdictIcon("<path d='M6.3 8.9v7.3H4c-.5 0-.9-.4-.9-.9V9.8c0-.5.4-.9.9-.9h2.3z'/><path d='M6.3 9.1l3-6.2c1.1 0 1.9.9 1.9 1.9v2.6h3.7c1.1 0 2 1 1.8 2.1l-.9 4.5c-.2.9-.9 1.5-1.8 1.5H6.3'/>", "#ffffff") & ";}")

        ' translate(20,20) rotate(180) maps each point (x,y) to (20-x, 20-y), which flips the
        ' shape inside the 20-unit viewBox. For example, the corner (6.3, 8.9) lands at (13.7,
        ' 11.1), so the thumb points down but stays within the same box.
        sb.AppendLine(".mgmt-btn.no .mico{background-image:" & VerdictIcon("<g transform='translate(20,20) rotate(180)'><path d='M6.3 8.9v7.3H4c-.5 0-.9-.4-.9-.9V9.8c0-.5.4-.9.9-.9h2.3z'/><path d='M6.3 9.1l3-6.2c1.1 0 1.9.9 1.9 1.9v2.6h3.7c1.1 0 2 1 1.8 2.1l-.9 4.5c-.2.9-.9 1.5-1.8 1.5H6.3'/></g>", "#5b616b") & ";}")
        ' A stroke colour baked into a data-URI image cannot be changed by CSS color, so each
        ' hover and theme state needs its own complete SVG with the colour written in.
        sb.AppendLine(".mgmt-btn.no:hover .mico{background-image:" & VerdictIcon("<g transform='translate(20,20) rotate(180)'><path d='M6.3 8.9v7.3H4c-.5 0-.9-.4-.9-.9V9.8c0-.5.4-.9.9-.9h2.3z'/><path d='M6.3 9.1l3-6.2c1.1 0 1.9.9 1.9 1.9v2.6h3.7c1.1 0 2 1 1.8 2.1l-.9 4.5c-.2.9-.9 1.5-1.8 1.5H6.3'/></g>", "#c62c39") & ";}")

        sb.AppendLine("body.dark-theme .mgmt-btn.no .mico{background-image:" & VerdictIcon("<g transform='translate(20,20) rotate(180)'><path d='M6.3 8.9v7.3H4c-.5 0-.9-.4-.9-.9V9.8c0-.5.4-.9.9-.9h2.3z'/><path d='M6.3 9.1l3-6.2c1.1 0 1.9.9 1.9 1.9v2.6h3.7c1.1 0 2 1 1.8 2.1l-.9 4.5c-.2.9-.9 1.5-1.8 1.5H6.3'/></g>", "#c9ced8") & ";}")
        sb.AppendLine("body.dark-theme .mgmt-btn.no:hover .mico{background-image:" & VerdictIcon("<g transform='translate(20,20) rotate(180)'><path d='M6.3 8.9v7.3H4c-.5 0-.9-.4-.9-.9V9.8c0-.5.4-.9.9-.9h2.3z'/><path d='M6.3 9.1l3-6.2c1.1 0 1.9.9 1.9 1.9v2.6h3.7c1.1 0 2 1 1.8 2.1l-.9 4.5c-.2.9-.9 1.5-1.8 1.5H6.3'/></g>", "#ff6b78") & ";}")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same encoding as RailIcon, but the 20-unit viewBox is drawn at 14px. Everything is scaled by
    ''' 0.7, so the 1.5 stroke renders at about 1.05px and path coordinates are in viewBox units,
    ''' not pixels.
    ''' </summary>
    Private Shared Function VerdictIcon(inner As String, color As String) As String
        Dim svg As String = "<svg xmlns='http://www.w3.org/2000/svg' width='14' height='14' viewBox='0 0 20 20' fill='none' stroke='" & color & "' stroke-width='1.5' stroke-linecap='round' stroke-linejoin='round'>" & inner & "</svg>"
        svg = svg.Replace("<", "%3C").Replace(">", "%3E").Replace("#", "%23").Replace("""", "'")
        Return "url(""data:image/svg+xml;charset=utf-8," & svg & """)"
    End Function
#End Region


#Region "New management theme"
    ''' <summary>
    ''' Dark-theme overrides for tabs, buttons, request cards, the leave report table, the approver
    ''' form and the leave types editor. Every selector starts with body.dark-theme, so none of it
    ''' applies until the body carries that class. Only the header foreground colour from Template
    ''' is spliced in, for tab hover, ghost-button hover and the leave type name input; every other
    ''' colour is a fixed literal.
    ''' </summary>
    Public Shared Function GetNewManagementThemeCSS() As String
        Dim fg As String = FromColor(Template.HEADER_FORE_COLOR)
        ' The empty <css> element serves only as a string buffer. Text added to it is escaped only
        ' when the element is serialised, and Value returns it unescaped, so characters such as
        ' ">" in the CSS come back intact.
        Dim xcss = <css></css>
        xcss.Add("
body.dark-theme .back-form s{
border-color:#9aa0a8;
}
body.dark-theme .back-form:hover s{
border-color:#2F7FCF;
}
body.dark-theme .tab-container ul{
border-bottom:1px solid rgba(255,255,255,0.10);
}
body.dark-theme .tab-container ul li, body.dark-theme .tab-container ul li:hover,
body.dark-theme .tab-container ul li.active, body.dark-theme .tab-container ul li.active:hover{
border:0px !important;
border-bottom:2px solid transparent !important;
}
body.dark-theme .tab-container ul li{
color:#9aa0a8;
}
body.dark-theme .tab-container ul li:hover{
color:" & fg & ";
}
body.dark-theme .tab-container ul li.active, body.dark-theme .tab-container ul li.active:hover{
color:#4BA5FF;
border-bottom:2px solid #2F7FCF !important;
}
body.dark-theme .tab-count{
background-color:#7d3a3a;
color:#ffdada;
}
body.dark-theme .tab-container ul li.active .tab-count{
background-color:#2F7FCF;
color:#ffffff;
}
body.dark-theme .acap, body.dark-theme .ad-caption,
body.dark-theme .lreq-when, body.dark-theme .lreq-days{
color:#8a8f98;
}
body.dark-theme .mgmt-btn.ghost{
background-color:rgba(255,255,255,0.06);
border-color:rgba(255,255,255,0.12);
color:#c9ced8;
}
body.dark-theme .mgmt-btn.ghost:hover{
border-color:#4BA5FF;
color:" & fg & ";
}
body.dark-theme .mgmt-btn.no{
border-color:rgba(255,255,255,0.16);
color:#c9ced8;
}
body.dark-theme .mgmt-btn.no:hover{
border-color:#DC3545;
color:#ff6b78;
}
body.dark-theme .lreq, body.dark-theme .arow, body.dark-theme .lt-card{
background-color:rgba(255,255,255,0.04);
border-color:rgba(255,255,255,0.10);
}
body.dark-theme .lreq:hover, body.dark-theme .arow:hover, body.dark-theme .lt-card:hover{
border-color:rgba(255,255,255,0.20);
}
body.dark-theme .lreq-chip, body.dark-theme .utag{
background-color:rgba(255,255,255,0.07);
border-color:rgba(255,255,255,0.12);
color:#c9ced8;
}
body.dark-theme .lreq-reason{
color:#9aa0a8;
}
body.dark-theme .lreq-foot{
border-top-color:rgba(255,255,255,0.10);
}
body.dark-theme .lreq-sep{
color:#5a5f66;
}
body.dark-theme #not-found{
color:#8a8f98;
}
body.dark-theme .leadvancedate{
background-color:#2F7FCF;
border-color:#2F7FCF;
color:#ffffff;
}
body.dark-theme .leadvancedate .select-chev{
border-right-color:#ffffff;
border-bottom-color:#ffffff;
}
body.dark-theme #leave_report_container .event-table thead td{
background-color:rgba(255,255,255,0.05);
border-bottom-color:rgba(255,255,255,0.10);
color:#9aa0a8;
}
body.dark-theme #leave_report_container .event-table tbody td{
border-bottom-color:rgba(255,255,255,0.07);
}
body.dark-theme #leave_report_container{
border-color:rgba(255,255,255,0.10);
background-color:transparent;
}
body.dark-theme #leave_report_container .event-table tbody tr:hover td{
background-color:rgba(255,255,255,0.05);
}
body.dark-theme .rep-dash{
color:#61666e;
}
body.dark-theme .fcap{
color:#8a8f98;
}
body.dark-theme .rep-tools img{
border-color:rgba(255,255,255,0.14);
}
body.dark-theme .rep-tools img:hover{
border-color:#4BA5FF;
}
body.dark-theme .dt-up:hover, body.dark-theme .dt-down:hover{
background-color:rgba(255,255,255,0.08);
}
body.dark-theme .dt-up:hover:before, body.dark-theme .dt-down:hover:before{
border-right-color:#4BA5FF;
border-bottom-color:#4BA5FF;
}
/* ---------- Tab 2, the Add / Edit Approver form ---------- */
body.dark-theme #approver-details .ap-row .caption{
color:#8a8f98;
}
body.dark-theme #approver-details .ap-val{
border-bottom-color:rgba(255,255,255,0.12);
}
body.dark-theme #approver-details .ap-row:hover .ap-val{
border-bottom-color:rgba(255,255,255,0.26);
}
body.dark-theme #approver-details .ap-val.active, body.dark-theme #approver-details .ap-row:hover .ap-val.active{
border-bottom-color:#2F7FCF;
}
body.dark-theme #approver-details ul.search-user li.approver-margin-right{
background-color:rgba(255,255,255,0.07);
border-color:rgba(255,255,255,0.12);
color:#c9ced8;
}
body.dark-theme #approver-details ul.search-user li.noborder, body.dark-theme #approver-details ul.search-user li.noborder.b-border{
background-color:transparent;
}
body.dark-theme #approver-details .ap-foot{
border-top-color:rgba(255,255,255,0.08);
}
/* ---------- Tab 3, the Leave Types editor ---------- */
body.dark-theme .lt-row{
background-color:rgba(255,255,255,0.04);
border-color:rgba(255,255,255,0.10);
}
body.dark-theme .lt-row:hover{
border-color:rgba(255,255,255,0.20);
}
/* the field is SUNK into the card rather than lifted off it - a lighter box on a
   dark card reads as a chip, and a chip is what the saved view already shows */
body.dark-theme .lt-field{
background-color:rgba(0,0,0,0.28);
border-color:rgba(255,255,255,0.18);
}
body.dark-theme .lt-field:hover{
border-color:rgba(255,255,255,0.30);
}
body.dark-theme .lt-field.focus{
border-color:#2F7FCF;
box-shadow:0px 0px 0px 2px rgba(47,127,207,0.30);
}
body.dark-theme .lt-field input.ltype-name{
background:none;
color:" & fg & ";
}
body.dark-theme .lt-cbtn{
background-color:transparent;
border-color:transparent;
}
body.dark-theme .lt-cbtn:hover{
border-color:rgba(255,255,255,0.18);
background-color:rgba(255,255,255,0.10);
}
body.dark-theme .lt-cbtn:hover .cv{
border-right-color:#4BA5FF;
border-bottom-color:#4BA5FF;
}
body.dark-theme .lt-del:hover{
background-color:rgba(220,53,69,0.14);
border-color:rgba(220,53,69,0.35);
}
body.dark-theme .lt-add{
border-color:rgba(255,255,255,0.20);
color:#9aa0a8;
}
body.dark-theme .lt-add:hover{
border-color:#4BA5FF;
color:#4BA5FF;
}
body.dark-theme .edit-type .lt-foot{
border-top-color:rgba(255,255,255,0.08);
}
body.dark-theme #color-picker-ddl ul{
background-color:#252629;
border-color:rgba(255,255,255,0.12);
box-shadow:0px 8px 22px rgba(0,0,0,0.50);
}
body.dark-theme #color-picker-ddl li span.scolor:hover{
box-shadow:0px 0px 0px 2px rgba(255,255,255,0.30);
}
")
        ' Value returns only the joined text content, never the surrounding <css></css> tags.
        Return xcss.Value
    End Function
#End Region
    ''' <summary>
    ''' Layout and light colours for the four suggestion dropdowns. Each rule is two Adds: a
    ''' selector from SuggestSel, then its declaration block. The two must stay in pairs, because a
    ''' missing block Add would run one selector list straight into the next. Rule order matters
    ''' wherever two selectors tie on specificity, as hover and active do here.
    ''' </summary>
    Public Shared Function GetSuggestListCSS() As String
        Dim xcss = <css></css>
        'The department tag is absolutely placed against the ROW (.user-list turns
        'position:relative below), so a long name cannot push the tag off the card.
        'A person's name sits on one line, vertically centred against the photo.
        xcss.Add("
/*** User suggestion drop downs - option C ***/
")
        ' An empty part yields just the four container selectors, so this first block styles the
        ' dropdown boxes themselves.
        xcss.Add(SuggestSel(""))
        xcss.Add("{
width:300px;
border:1px solid #e3e6ec;
border-radius:10px;
background-color:#ffffff;
box-shadow:0px 10px 26px rgba(17,24,39,0.16);
padding-top:5px;
padding-bottom:5px;
padding-left:5px;
padding-right:12px;
box-sizing:border-box;
}
")
        ' These ID-qualified selectors outrank the bare .user-list and .user-name rules in
        ' GetApproverCSS. Inside the four dropdowns, the values here replace its blue hover colour
        ' and its absolute name positioning.
        xcss.Add(SuggestSel(" .user-list"))
        xcss.Add("{
position:relative;
height:34px;
line-height:34px;
padding:0px 8px;
margin-bottom:1px;
border-radius:7px;
white-space:nowrap;
overflow:hidden;
cursor:default;
box-sizing:border-box;
}
/* hover first, .active second: the two tie on specificity, and the row under the
   pointer must not lose the selection colour while the arrow keys own it */
")
        xcss.Add(SuggestSel(" .user-list:hover"))
        xcss.Add("{
background-color:#f2f4f8;
color:inherit;
}
")
        xcss.Add(SuggestSel(" .user-list.active"))
        xcss.Add("{
background-color:#e8f2fd;
color:#10609e;
}
")
        xcss.Add(SuggestSel(" img.circle-photo"))
        xcss.Add("{
width:24px;
height:24px;
margin-left:0px;
padding-right:0px;
vertical-align:middle;
}
/* A department row's mark is folder-18.png, an EIGHTEEN pixel bitmap, and the
   24px slot above was blowing it up - which is why it read as the heaviest thing
   in the list beside 24px photographs. It is drawn at its own size again, and the
   3px of padding keeps the slot 24px wide so the names still line up down the
   list: shrinking the box instead would have stepped every department name 3px
   left of every person's.

   A photo fills a circle inscribed in its box while this fills the whole square,
   so even at the same number of pixels the folder carries more ink - that is the
   other half of why it looked oversized, and it is why matching the box is not
   the same thing as matching the weight. */
")
        xcss.Add(SuggestSel(" img.circle-photo.no-radius"))
        xcss.Add("{
padding:3px;
box-sizing:border-box;
-ms-interpolation-mode:bicubic;
}
")
        ' position:static cancels the absolute placement .user-name gets elsewhere, so the name
        ' flows inline after the photo. The 64% cap with ellipsis leaves room for the absolutely
        ' placed tag on the right.
        xcss.Add(SuggestSel(" .user-name"))
        xcss.Add("{
position:static;
display:inline-block;
vertical-align:middle;
width:auto;
max-width:64%;
overflow:hidden;
text-overflow:ellipsis;
white-space:nowrap;
word-break:normal;
padding-top:0px;
padding-left:9px;
}
/* a tagged row has the tag's width less to give, so the name is shortened on
   those rows only - the tag is the name's previous sibling for this rule. */
")
        xcss.Add(SuggestSel(" .ul-tag + .user-name"))
        xcss.Add("{
max-width:40%;
}
/* the typed text, so the reason a row is in the list is visible */
")
        xcss.Add(SuggestSel(" .ul-match"))
        xcss.Add("{
font-weight:600;
color:#1a6fb5;
}
")
        xcss.Add(SuggestSel(" .user-list.active .ul-match"))
        xcss.Add("{
color:#0b4c80;
}
/* Department. Absolutely placed against the row, which is why the row is
   position:relative above - the name can then be as long as it likes without
   ever pushing the tag off the card. */
")
        xcss.Add(SuggestSel(" .ul-tag"))
        xcss.Add("{
position:absolute;
right:8px;
top:8px;
max-width:100px;
height:18px;
line-height:17px;
padding:0px 7px;
border-radius:9px;
font-size:10px;
letter-spacing:0.3px;
overflow:hidden;
text-overflow:ellipsis;
white-space:nowrap;
background-color:#eef0f4;
color:#6b7280;
}
")
        xcss.Add(SuggestSel(" .user-list.active .ul-tag"))
        xcss.Add("{
background-color:#d5e8fa;
color:#10609e;
}
/* the tick is emitted only on people rows, so it can never collide with a tag */
")
        ' The tick stays hidden until its row is .active. It is placed with top:0 and inherits the
        ' row's 34px line-height, which centres it vertically.
        xcss.Add(SuggestSel(" .ul-tick"))
        xcss.Add("{
display:none;
position:absolute;
right:10px;
top:0px;
font-size:12px;
color:#10609e;
}
")
        xcss.Add(SuggestSel(" .user-list.active .ul-tick"))
        xcss.Add("{
display:inline;
}
/*** End user suggestion drop downs ***/
")
        Return xcss.Value
    End Function
    ''' <summary>
    ''' Dark counterparts of the dropdown rules, built by passing True to SuggestSel. Only colours
    ''' change, so the layout still comes from GetSuggestListCSS, and both strings must be emitted.
    ''' Because every selector here carries the extra body.dark-theme part, these rules win wherever
    ''' the two sets are placed on the page. Among themselves, hover is still added before active,
    ''' so the keyboard selection keeps its colour under the pointer.
    ''' </summary>
    Public Shared Function GetSuggestListThemeCSS() As String
        ' Box background, border and text colour come from the Template edit and header colours;
        ' the row, match, tag and tick colours below are fixed literals.
        Dim bg As String = FromColor(Template.EDIT_BG_COLOR)
        Dim bd As String = FromColor(Template.EDIT_BORDER_COLOR)
        Dim fg As String = FromColor(Template.HEADER_FORE_COLOR)
        Dim xcss = <css></css>
        xcss.Add(SuggestSel("", True))
        xcss.Add("{
background-color:" & bg & ";
color:" & fg & ";
border:1px solid " & bd & ";
box-shadow:0px 10px 26px rgba(0,0,0,0.50);
}
")
        xcss.Add(SuggestSel(" .user-list:hover", True))
        xcss.Add("{
background-color:rgba(255,255,255,0.07);
color:inherit;
}
")
        xcss.Add(SuggestSel(" .user-list.active", True))
        xcss.Add("{
background-color:#173d57;
color:#cfe6ff;
}
")
        xcss.Add(SuggestSel(" .ul-match", True))
        xcss.Add("{
color:#7cc0f5;
}
")
        xcss.Add(SuggestSel(" .user-list.active .ul-match", True))
        xcss.Add("{
color:#e9f4ff;
}
")
        xcss.Add(SuggestSel(" .ul-tag", True))
        xcss.Add("{
background-color:#33373f;
color:#9aa2ae;
}
")
        xcss.Add(SuggestSel(" .user-list.active .ul-tag", True))
        xcss.Add("{
background-color:#1f5478;
color:#d7ecff;
}
")
        xcss.Add(SuggestSel(" .ul-tick", True))
        xcss.Add("{
color:#7cc0f5;
}
")
        Return xcss.Value
    End Function
    ''' <summary>
    ''' Joins the four dropdown container paths into one comma-separated selector list and appends
    ''' part to each. part normally starts with a space so it targets descendants, while an empty
    ''' part selects the containers themselves. For example, SuggestSel(" .ul-tag", True) gives
    ''' "body.dark-theme #leave_report #follower-search-list-report .ul-tag, body.dark-theme
    ''' #approver-details #approver-search-list .ul-tag, ..." and so on for all four.
    ''' </summary>
    Private Shared Function SuggestSel(ByVal part As String, _
                                       Optional ByVal darkTheme As Boolean = False) As String
        Dim item() As String = {"#leave_report #follower-search-list-report", _
                                "#approver-details #approver-search-list", _
                                "#approver-details #follower-search-list", _
                                "#approver-details #follower-search-list-notifyuser"}
        Dim prefix As String = String.Empty
        If darkTheme Then
            prefix = "body.dark-theme "
        End If
        Dim css As New StringBuilder
        For i As Integer = 0 To item.Length - 1
            ' The separator goes only between items, so the list never starts or ends with a stray
            ' comma.
            If i > 0 Then
                css.Append(", ")
            End If
            ' The prefix is repeated on every item, not written once in front. A single prefix
            ' would scope only the first selector in the comma list and leave the other three
            ' applying in both themes.
            css.Append(prefix).Append(item(i)).Append(part)
        Next
        Return css.ToString
    End Function

    ''' <summary>
    ''' Static approver-tag, search-input and older dropdown styles, with no Template colours.
    ''' Several selectors appear twice (ul.search-user li, li.noborder, .search-input,
    ''' .search-suggestion). Where two blocks set the same property the later one wins, and
    ''' !important wins over both. For .search-input, the border ends up as currentColor with no
    ''' border-image, and its width and margin come from the second copy of the block. An edit to
    ''' the first copy can therefore have no visible effect.
    ''' </summary>
    Public Shared Function GetApproverCSS() As String
        ' The CSS contains ">" child combinators. They survive because Value returns the text
        ' unescaped.
        Dim xcss = <css></css>
        xcss.Add("
/*** Approvers ***/
ul.search-user {
display: inline-block;
}
ul.search-user li {
margin: 2px 2px 2px 0px;
vertical-align: middle;
display: inline-block;
position: relative;
}
ul.search-user li .add-tag-input {
color: black;
}
ul.search-user li.noborder {
padding: 0px;
border: 0px;
border-image: none;
display: inline-block;
position: relative;
background-color: rgb(255, 255, 255);
}
ul.search-user > li > img {
padding-right: 5px;
cursor: pointer;
}
ul.search-user li.approver-margin-right {
margin-right: 5px;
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
}
img.circle-photo {
border-radius: 50%;
width: 20px;
height: 20px;
vertical-align: middle;
}
.no-radius {
border-radius: 0% !important;
}
#ui-approver{
display:inline-block;
clear:left;
}
/*#ui-approver img.circle-photo{
width: 25px;
height: 25px;
}*/
#ui-users img.circle-photo{
width: 18px;
height: 18px;
}
img.border-radius-0{
border-radius: 0px;
}
#approver-details .input-row{
width:100%;
}
#approver-details .caption{
padding-top:5px;
width:110px;
}
#ui-users{
clear:left;
display:inline-block;
}
.more-menu{
position:absolute;
top:20px;
right:20px;
cursor:pointer;
z-index: 1000;
}
#holidays-display-table{
font-size:10pt;
clear:both;
}
#holidays-display-table td{
border-bottom:solid 1px #ddd;
}
/*#approver-search-list{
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
}*/
.follower-search-list{
border: 1px solid rgb(195, 225, 255);
background-color: #FFFFFF;
cursor: text;
height: auto;
max-height: 200px;
overflow-y: auto;
margin: 0;
position: absolute;
z-index: 1001;
border-radius: 0px;
width:100%;
left:10px;
display:none;
}
.user-list{
cursor:default;
padding:3px 5px;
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
}
#ui-approver .user-name, #ui-users .user-name, #ui-users-report .user-name{
width: 160px;
word-break: break-word;
white-space: nowrap;
overflow: hidden;
}
.approver-name{
vertical-align:middle;
padding-left:5px;
}
.approver-close{
vertical-align:text-bottom;
padding-left:5px;
cursor:pointer;
}
.close-followers{
position:absolute;
z-index: 1000;
right: -3px;
top: 7px;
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
ul.search-user li.approver-margin-right{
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
/*** End Approvers ***/
					 ")
        ' The .follower-search-list, .user-list and .user-name rules in this string are generic.
        ' Inside the four containers listed in SuggestSel, the more specific rules from
        ' GetSuggestListCSS override them.
        Return xcss.Value
    End Function
End Class
