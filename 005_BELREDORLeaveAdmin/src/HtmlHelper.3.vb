Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Xml.Linq

Partial Public Class HtmlHelper
    ''' <summary>
    ''' Builds and returns the CSS text for the leave administration screens as one string, ready to
    ''' be placed in a style block. It takes no arguments and keeps no state. Nothing here caches
    ''' the result, so every call rebuilds the whole text and calls both icon helpers again. The
    ''' selectors fall into three groups. Some are shared across the four tabs: the back arrow, tab
    ''' strip, pane header and pill buttons. Some are scoped to one tab's container ids:
    ''' #pending-leaves, #approver-details, #leave_report, #leave_report_container and
    ''' #color-picker-ddl. Others are bare class names such as .lreq, .arow, .lt-row and .fcap,
    ''' which apply wherever those classes appear on the page. Several rules here are written to win
    ''' against inline styles that page scripts set: the .lreq width and min-height, the li width on
    ''' the approver search row, and the panel top offset. The CSS comments say which script owns
    ''' each value, and whether a rule must or must not use !important to leave that value to the
    ''' script or override it.
    ''' </summary>
    Public Shared Function GetNewManagementCSS() As String
        ' The XElement only holds the text. Its tag name never reaches the output, because only
        ' .Value is read at the return. Value gives back the concatenated text content with
        ' nothing escaped. That matters here because the sheet uses the child combinator ">" in
        ' selectors such as "> ul.search-user" and "li.approver-margin-right > div". Serializing
        ' the element with ToString() instead would wrap the text in <css></css> and turn each ">"
        ' into "&gt;", which silently stops those selectors from matching. If more strings are
        ' added to this element later, they join the text in the order added, with no separator.
        ' If a child XElement is added, its text is included but its tags are dropped.
        Dim xEleCSS As New XElement(XName.Get("css"))
       
        ' The multi-line literal keeps its line breaks and indentation as written, and inside it
        ' each doubled quote becomes one quote character in the text, so content:"""" reaches the
        ' browser as content:"", the empty generated content the drawn plus bars need. A single
        ' unpaired quote would end the literal early, so any quote added to the sheet must be
        ' doubled. Within the sheet, a rule can be split across declarations: .ledisplayaddate
        ' appears twice, and the browser merges its padding-left:12px with the later
        ' padding-right:50px. For any property both declarations set, the later one wins.
        xEleCSS.Add(
            "
/* ============================================================
   New Management GUI - shared
   ============================================================ */

/* ---------- back arrow: the preview's chevron, drawn ----------
   Two borders on an empty element turned 45 degrees, the same 11px box the
   preview uses. It replaces arrow_back3.png / arrow_back3_blue.png and the
   changebackarrow swap that went with them: a stroke that is drawn cannot go
   soft the way that bitmap did at this size, and :hover is the whole state
   machine. rotate() is fine here - docMode 11 draws it, and it is a plain
   rotate with no calc inside, which is the form IE gets wrong. */
.back-form{
width:20px;
height:20px;
}
.back-form s{
display:block;
width:11px;
height:11px;
margin:4px 0px 0px 3px;
border-left:2px solid #6b7078;
border-bottom:2px solid #6b7078;
-ms-transform:rotate(45deg);
-webkit-transform:rotate(45deg);
transform:rotate(45deg);
}
.back-form:hover s{
border-color:#2F7FCF;
}

/* ---------- tab strip: the filled blue box becomes an underline ---------- */
.tab-container ul{
border-bottom:1px solid #e4e7ec;
}
.tab-container ul li{
padding:9px 2px;
margin:0px 22px -1px 0px;
color:#6b7079;
font-size:13px;
border:0px !important;
border-bottom:2px solid transparent !important;
}
.tab-container ul li:hover{
color:#222222;
border:0px !important;
border-bottom:2px solid transparent !important;
}
.tab-container ul li.active, .tab-container ul li.active:hover{
background-color:transparent;
color:#1a6fc4;
font-weight:600;
border:0px !important;
border-bottom:2px solid #1A88CE !important;
}
/* pending count, parked on the Leaves to approve tab so one waiting request is
   visible from any of the four tabs. checkleavesavailable turns it on. */
.tab-count{
display:none;
min-width:17px;
height:17px;
line-height:17px;
padding:0px 5px;
margin-left:6px;
border-radius:9px;
font-size:11px;
font-weight:600;
text-align:center;
vertical-align:1px;
background-color:#f2dede;
color:#a33333;
}
.tab-count.on{
display:inline-block;
}
.tab-container ul li.active .tab-count{
background-color:#1A88CE;
color:#ffffff;
}

/* ---------- pane header: title, sub line, action on the right ---------- */
.content-header{
font-size:15px;
margin-bottom:14px;
overflow:hidden;
}
.content-header .htitle{
float:left;
line-height:26px;
}
.content-header .h-action{
float:right;
}

/* ---------- pill buttons, same metrics as OM.Common GetNewButtonCSS ---------- */
.mgmt-btn{
display:inline-block;
padding:7px 18px;
border:1px solid transparent;
border-radius:16px;
font-size:12px;
line-height:1.5;
text-align:center;
white-space:nowrap;
cursor:pointer;
}
.mgmt-btn img{
vertical-align:-2px;
margin-right:6px;
}
/* Drawn icon slot. The mark itself is a data-URI SVG set per button in
   GetVerdictIconCSS, so it recolours with the pill and the theme instead of
   needing a second set of PNGs. */
.mgmt-btn .mico{
display:inline-block;
width:14px;
height:14px;
margin-right:6px;
vertical-align:-2px;
background-repeat:no-repeat;
background-position:center center;
}
.mgmt-btn.accent{
background-color:#1A88CE;
border-color:#1A88CE;
color:#ffffff;
font-weight:600;
}
.mgmt-btn.accent:hover{
background-color:#1477b6;
border-color:#1477b6;
}
.mgmt-btn.ghost{
background-color:#f4f5f8;
border-color:#e2e4ea;
color:#6b7079;
}
.mgmt-btn.ghost:hover{
border-color:#1A88CE;
color:#3b4049;
}
.mgmt-btn.ok{
background-color:#2E9E5B;
border-color:#2E9E5B;
color:#ffffff;
font-weight:600;
}
.mgmt-btn.ok:hover{
background-color:#35b167;
border-color:#35b167;
}
.mgmt-btn.no{
background-color:transparent;
border-color:#d7dbe2;
color:#5b616b;
}
.mgmt-btn.no:hover{
border-color:#DC3545;
color:#c62c39;
}

/* ============================================================
   Tab 1 - Leaves to approve
   ============================================================ */
#pending-leaves{
overflow:hidden;
padding:0px;
}
/* The width here is only a starting point - two to a row, 48.5 + 1.5 = 50 - for
   the moment before the script runs and for the case where it never does.
   rearrangeheight owns the real width: it counts how many cards fit the pane and
   writes that width in pixels on every card, which is why this rule must NOT
   carry an !important. */
.lreq{
position:relative;
float:left;
width:48.5%;
margin:0px 1.5% 10px 0px;
/* The vertical padding is the only handle on the card's height: rearrangeheight
   writes min-height inline to level a row, so a min-height set here would be
   overwritten on the first pass. 7/8 was measured against the preview when the
   card was half the pane wide; at a third of it the same padding reads squat,
   so the rows get their air back from the edges. */
padding:12px 12px 13px 14px;
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#fbfbfc;
overflow:hidden;
}
.lreq:hover{
border-color:#c8ccd4;
}
.lreq-accent{
position:absolute;
left:0px;
top:0px;
bottom:0px;
width:3px;
}
.lreq-top{
overflow:hidden;
white-space:nowrap;
line-height:28px;
}
.lreq-photo{
width:28px;
height:28px;
border-radius:50%;
vertical-align:middle;
}
.lreq-name{
display:inline-block;
max-width:120px;
margin-left:8px;
overflow:hidden;
text-overflow:ellipsis;
vertical-align:middle;
font-size:13px;
font-weight:600;
}
.lreq-when{
float:right;
margin-left:10px;
font-size:11px;
color:#8a8f98;
}
.lreq-chip{
display:inline-block;
max-width:130px;
overflow:hidden;
text-overflow:ellipsis;
white-space:nowrap;
height:20px;
line-height:18px;
margin-left:10px;
padding:0px 9px 0px 7px;
border:1px solid #e2e5ea;
border-radius:10px;
background-color:#f1f3f6;
color:#4a5058;
font-size:11.5px;
vertical-align:middle;
}
.lreq-chip i{
display:inline-block;
width:8px;
height:8px;
margin-right:6px;
border-radius:50%;
font-style:normal;
}
/* padding-bottom is the gap the date/day line keeps from the footer rule; the
   footer margin alone left the two reading as one block. */
.lreq-mid{
padding-top:5px;
padding-bottom:9px;
font-size:12.5px;
white-space:nowrap;
overflow:hidden;
}
.lreq-date{
font-weight:600;
}
.lreq-days{
color:#8a8f98;
}
.lreq-sep{
padding:0px 7px;
color:#b9bec6;
}
/* two lines of reason, then it clips. max-height rather than height so a request
   with no reason gives the space back instead of holding an empty 36px.
   The 5px gap above is a MARGIN, not padding: everything on this page is
   box-sizing:border-box, so as padding it came out of the 36px and cut the
   second line off five pixels short of its own baseline. */
.lreq-reason{
display:block;
max-height:36px;
margin-top:5px;
overflow:hidden;
font-size:12px;
line-height:18px;
color:#6b7079;
}
/* The hairline sits midway between the date row and the buttons: 9px of
   .lreq-mid padding plus this 5px margin above it, and the same 14 below. It was
   7 below, which read as the buttons being crowded up against the rule. */
.lreq-foot{
overflow:hidden;
margin-top:5px;
padding-top:14px;
border-top:1px solid #eef0f4;
}
.lreq .comments-arrow{
float:left;
padding-top:0px;
line-height:26px;
font-size:12.5px;
}
/* the shared rule renders plus_b_18 at its natural 18px and aligns it to the
   bottom of the line box, where it dwarfs the word beside it. */
.lreq .comments-arrow img{
width:12px;
height:12px;
margin-right:4px;
vertical-align:-2px;
-ms-interpolation-mode:bicubic;
}
.lreq-btns{
float:right;
}
/* the card pill is smaller than the header pill: a 14px thumb and line-height 1
   put it at 26px, which is the height the Comments link beside it is set to. */
.lreq-btns .mgmt-btn{
margin-left:8px;
padding:5px 12px;
border-radius:13px;
font-size:12.5px;
line-height:1;
}
/* The verdict marks are drawn, not shipped: the thumb PNGs were a 1px outline on
   an 18px canvas and lost whole strokes on the way down to 14px, which is what
   made the hand read as a smudge. See GetVerdictIconCSS. */
.lreq-btns .mgmt-btn .mico{
vertical-align:-3px;
}
/* the box is a cleared block under both floats, so it opens the card downwards
   instead of squeezing in beside the buttons */
.lreq .approver-comments-box{
clear:both;
padding-top:10px;
}
#not-found{
padding:14px 2px;
font-size:12.5px;
color:#8a8f98;
}

/* ============================================================
   Tab 2 - Approvers
   ============================================================ */
.approver-rows{
position:relative;
}
.arow{
position:relative;
margin-bottom:8px;
padding:11px 13px;
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#fbfbfc;
overflow:hidden;
cursor:pointer;
}
.arow:hover{
border-color:#c8ccd4;
}
.arow-who{
float:left;
width:230px;
line-height:28px;
font-weight:600;
white-space:nowrap;
overflow:hidden;
}
.arow-who img{
width:28px;
height:28px;
margin-right:8px;
border-radius:50%;
vertical-align:middle;
}
.arow-for{
margin-left:230px;
padding-right:26px;
line-height:26px;
}
.acap{
display:block;
margin-bottom:3px;
font-size:11px;
line-height:14px;
letter-spacing:0.5px;
text-transform:uppercase;
color:#8a8f98;
}
.acap-2{
padding-top:6px;
}
.utag{
display:inline-block;
height:24px;
line-height:22px;
margin:0px 6px 5px 0px;
padding:0px 10px 0px 7px;
border:1px solid #e2e5ea;
border-radius:12px;
background-color:#f1f3f6;
font-size:12px;
white-space:nowrap;
}
.utag .approver-img{
width:16px;
height:16px;
margin:3px 6px 0px 0px;
vertical-align:top !important;
}
.arow-del{
position:absolute;
right:10px;
top:12px;
cursor:pointer;
visibility:hidden;
}
.arow:hover .arow-del{
visibility:visible;
}

/* ============================================================
   Tab 3 - Leave Types
   ============================================================ */
/* the old list was a 200px float beside nothing; the grid needs the full width */
.display-type{
float:none;
width:100%;
min-width:0px;
}
.dtype-container{
overflow:hidden;
margin:0px -1%;
}
.lt-card{
position:relative;
float:left;
width:31.33%;
margin:0px 1% 10px 1%;
padding:10px 12px;
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#fbfbfc;
}
.lt-card:hover{
border-color:#c8ccd4;
}
.lt-swatch{
display:inline-block;
width:14px;
height:14px;
margin-right:9px;
border-radius:50%;
vertical-align:-2px;
}
.lt-name{
font-size:13px;
font-weight:600;
}

/* ============================================================
   Tab 4 - Report
   ============================================================ */
/* the date preset is the one filter that always carries a value, so it takes the
   accent pill the Reminder, Task and Drive lists use; the rest stay quiet boxes */
.leadvancedate{
height:28px;
line-height:26px;
padding:0px 26px 0px 12px;
border-color:#1A88CE;
border-radius:14px;
background-color:#1A88CE;
color:#ffffff;
}
.leadvancedate .select-chev{
border-right-color:#ffffff;
border-bottom-color:#ffffff;
}
.ledisplayaddate{
height:28px;
line-height:26px;
border-radius:14px;
padding-left:12px;
}
/* line-height is spelled out because the filter row now sets 34px on itself, to
   space the second line when the row wraps - and .select-wrap is the one control
   here that had no line-height of its own, so it inherited the 34 into a 28px box
   with overflow:hidden and clipped the bottom off ""Type: All"". */
.select-wrap{
height:28px;
line-height:20px;
padding-top:3px;
padding-left:10px;
border-radius:14px;
}
/* Type: / Duration: sat about 2px low inside their own pill - low enough that
   overflow:hidden shaved the bottom of the text - while the two date pills beside
   them were centred. Their caption and value are inline-blocks on vertical-align
   middle, and middle is not the box's centre: it is the parent's baseline plus
   half its x-height, which on a 12px font lands a couple of pixels under it. The
   line box is already the 20px these two are, so top IS the centre here: 4px of
   border and padding above, the same 4px below. */
.select-wrap .fcap, .select-wrap .select-label{
vertical-align:top;
}
.advanced-search input[type=text]{
border-radius:14px;
}
.ad-caption{
color:#8a8f98;
}
/* ---- the date preset's drop down, Custom row ----
   The row is one line of inline boxes, so its height is the tallest of them and
   the space under the fields is the li's own padding. The panel's TOP offset is
   not here - showackusers writes it, and the caller passes it (32). */
/* .btn's own 4px 14px already makes 26px, the height of the date fields beside
   it. The 5px override in GetMainCSS made it 28px, so it stood 2px proud of the
   fields and pushed the panel's bottom edge down with it, and 5px of side
   padding left the label all but touching the border. */
#au_leadvancedate .btn{
padding:4px 14px;
border-radius:13px;
font-weight:600;
display:inline-block;
vertical-align:top;
}
/* Confirm is the accent, not bootstrap's green - the same swap
   OM.Common GetNewButtonCSS makes for every .btn-success it covers. Those
   metrics are a footer's (34px tall); this row needs the field's 26px, which is
   why the skin is spelled out here instead of scoping it in. */
#au_leadvancedate .btn-success,
#au_leadvancedate .btn-success:focus,
#au_leadvancedate .btn-success.focus{
background-color:#1A88CE;
border-color:#1A88CE;
color:#ffffff;
}
#au_leadvancedate .btn-success:hover{
background-color:#1477b6;
border-color:#1477b6;
}
#au_leadvancedate .btn-success:active,
#au_leadvancedate .btn-success.active{
background-color:#10689e;
border-color:#10689e;
}
/* The row's own 5px is back under the fields. It only ever read as a double gap
   because the Apply pill hung 8px below them (see the margin rule under this one)
   and ate it; with the pill back on the line, 5px above and 5px below is the same
   rhythm every other row in the panel has.
   line-height 26 is the height of the three boxes on this line, so the word
   Custom - which rides the row's own strut, not a box - centres with them
   instead of sitting on the 17px one it inherits from .popover. */
#au_leadvancedate .popover-item.custom{
padding-bottom:5px !important;
line-height:26px;
}
/* top, not the fields' baseline: the line box is exactly the 26px of the boxes on
   it now, so aligning all three to its top is what puts them level. */
#au_leadvancedate .popover-item.custom .text-input{
vertical-align:top;
}
/* The Apply pill in this drop down and the Search button on the filter row carry
   the SAME id - #btnsearch - so ""#leave_report #btnsearch"", written for Search
   (which needs 8px of top margin to clear the line above it), reached in here as
   well and pushed Apply 8px below the date fields, onto the panel's bottom edge.
   Three ids to outrank that two-id rule; the row's padding does the spacing. */
#leave_report #au_leadvancedate #btnsearch{
margin-top:0px !important;
vertical-align:top;
}
/* 12px narrower each, to pay for the wider Apply pill: the row is 335px inside
   its padding and a 10 character date needs about 62 of the 108 left. */
#leave_report .start-date, #leave_report .end-date{
width:108px;
}
/* report list: the card treatment the Notes, Mail and Drive lists already use */
#leave_report_container .event-table thead td{
padding:8px 12px;
border-bottom:1px solid #e4e7ec;
background-color:#f4f6f9;
font-size:11px;
font-weight:600;
letter-spacing:0.5px;
text-transform:uppercase;
color:#5f6470;
}
#leave_report_container .event-table tbody td{
padding:9px 12px;
border-bottom:1px solid #eef0f4;
}
/* One hairline round the whole list instead of a rule under every cell. The
   border goes on the scroller itself rather than on a wrapper inside it, so the
   frame stays put and only the rows move behind it - a wrapper would scroll its
   own top and bottom edge out of sight. */
#leave_report_container{
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#ffffff;
}
#leave_report_container .event-table{
background-color:transparent;
}
#leave_report_container .event-table tbody tr:last-child td{
border-bottom:0px;
}
/* the row tint is painted on the cells, not the row: the rule it has to beat
   (.event-table tbody tr:hover) sits on the row, and a cell paints over it. */
#leave_report_container .event-table tbody tr:hover td{
background-color:#f7f9fc;
}
/* A name and a leave type read the same here as on a pending request card -
   same avatar, same chip, same dot in the leave type's own colour. rep-chip only
   drops the 10px the card's chip keeps from the name beside it. */
.rep-ava{
width:20px;
height:20px;
margin-right:8px;
border-radius:50%;
vertical-align:middle;
-ms-interpolation-mode:bicubic;
}
.rep-chip{
margin-left:0px;
}
/* an empty Days or Time Off is a dash, so the column reads as a column */
.rep-dash{
color:#c3c8d0;
}

/* ---- the filter row ----
   .advanced-search was an inline-block, so it shrank to its content and a right
   float inside it had nothing to sit at the right hand end OF. It is a full width
   block now, and .input-row - already a left float - is widened to match, which
   is what makes it the block formatting context that contains rep-tools.
   NOT overflow:hidden, which is the usual way to do that: the date preset's own
   drop down hangs out of the bottom of this row, and overflow would cut it off.
   The :after is only there to clear the row's float off .report-box below it. */
.advanced-search{
display:block;
width:100%;
padding-bottom:14px;
}
.advanced-search:after{
content:'';
display:block;
height:0px;
clear:both;
}
.advanced-search .input-row{
width:100%;
margin-bottom:0px;
line-height:34px;
}
/* Type: / Duration: / Users are inside the box each one names now, so they are a
   quiet prefix rather than a label standing on its own beside the control. */
.fcap{
display:inline-block;
line-height:20px;
vertical-align:middle;
padding-right:6px;
color:#8a8f98;
}
/* ---- the date stepper ----
   The two arrows were a stacked spinner. The pair reads as a step through time,
   so they are a left and a right chevron side by side in their own round hit
   areas, drawn the way .select-chev is. Plain rotate() is safe on this page: it
   is calc() INSIDE a transform that docMode 11 gets wrong, not rotate itself.
   dt-down is Previous, so it is the one on the left. */
.ledisplayaddate{
padding-right:50px;
}
.dt-up, .dt-down{
top:2px;
bottom:auto;
width:22px;
height:22px;
border:0px;
border-radius:11px;
}
.dt-down{
right:26px;
}
.dt-up{
right:3px;
}
.dt-up:before, .dt-down:before{
content:'';
position:absolute;
top:8px;
left:8px;
width:6px;
height:6px;
border-right:1.5px solid #808890;
border-bottom:1.5px solid #808890;
}
.dt-down:before{
-ms-transform:rotate(135deg);
-webkit-transform:rotate(135deg);
transform:rotate(135deg);
}
.dt-up:before{
-ms-transform:rotate(-45deg);
-webkit-transform:rotate(-45deg);
transform:rotate(-45deg);
}
.dt-up:hover, .dt-down:hover{
background-color:#eef1f5;
}
.dt-up:hover:before, .dt-down:hover:before{
border-right-color:#2F7FCF;
border-bottom-color:#2F7FCF;
}
/* ---- Export CSV / Detail-Summary ----
   They were absolutely positioned over the list's top right corner; they are the
   preview's round buttons on the filter row now.
   The bitmaps are 22px with the drawing running edge to edge - no margin of its
   own inside the canvas - so at their native size in a 28px button the CSV page's
   corner and the magnifier's handle ran into the ring, which is what stopped it
   reading as a round button. 4px of padding draws them at 18px instead: about two
   thirds of the circle, the ratio the chat's round tool buttons use, and 4px of
   clear space to the border all the way round. That IS a resample, so these two
   need the bicubic hint the icons at their own size did not. */
.rep-tools{
float:right;
}
.rep-tools img{
position:static;
top:auto;
right:auto;
width:28px;
height:28px;
padding:4px;
-ms-interpolation-mode:bicubic;
margin-left:6px;
border:1px solid #d7dbe2;
border-radius:14px;
vertical-align:middle;
cursor:pointer;
}
.rep-tools img:hover{
border-color:#2F7FCF;
}
/* ---- Users/Departments ----
   It was a row of its own under the other filters; it joins them. The box keeps
   every one of its own rules - it is a live chip list with a suggestion drop
   down - and only loses the 28px of top padding that made it a second line.
   3px of that padding stays: the two lines of the filter row were 0.8px apart,
   near enough for the pills to look joined. It has to be padding rather than a
   margin - this is an inline-block sitting in a line box, and IE gives a vertical
   margin on one of those nothing to push against. */
#leave_report .next-row-search{
display:inline-block !important;
padding:3px 0px 0px 0px !important;
margin:0px;
line-height:normal;
vertical-align:middle;
}
#leave_report .next-row-search > ul.search-user{
min-height:28px;
min-width:170px;
margin:0px !important;
padding:1px 10px !important;
border-radius:14px;
vertical-align:middle !important;
}
/* two ids on purpose: #btnsearch is on the Custom row's Apply button as well,
   inside the date drop down, and that one is measured to the 26px date fields. */
#leave_report .next-row-search #btnsearch{
height:28px;
line-height:26px;
padding:0px 16px;
margin:0px 0px 0px 8px !important;
border:1px solid #1A88CE;
border-radius:14px;
background-color:#1A88CE;
background-image:none;
color:#ffffff;
font-size:12.5px;
font-weight:600;
}
#leave_report .next-row-search #btnsearch:hover{
background-color:#1477b6;
border-color:#1477b6;
}
#leave_report .next-row-search #btnsearch:active{
background-color:#10689e;
border-color:#10689e;
}

/* ============================================================
   Tab 2 - the Add / Edit Approver form, option A
   ------------------------------------------------------------
   The Approvers LIST became card rows in the first pass; this form was left on
   the old shape and was reported still looking old. What it was: a caption on
   its own line above an empty band with a full width hairline under it, three
   of them 24px apart. Nothing on the screen read as a field, and a picked user
   was a bare photo + name while the list one row away showed the same value as
   a chip.

   It is the Add Event / Add Leave row now: a 30px icon rail, the caption above
   the value, the picked users as chips, and the hairline moved off the row and
   under the value, where it lights blue on focus. The blue comes for free -
   onfocusctrl already puts .active on the parent of the ul, which is the new
   .ap-val box.
   ============================================================ */
#approver-details .input-row.b-border{
border-bottom:0px;
}
#approver-details .ap-row{
position:relative;
width:100%;
padding:8px 0px 10px 30px;
margin:0px 0px 6px 0px;
}
#approver-details .ap-row .caption{
display:block;
float:none;
width:auto;
padding:0px 0px 5px 0px;
font-size:12px;
line-height:16px;
color:#8b909b;
}
/* the rail slot. The mark is a data-URI SVG set per row in GetRailIconCSS, so it
   follows the theme instead of needing a second set of PNGs. */
.ap-ico{
position:absolute;
left:0px;
top:9px;
width:18px;
height:18px;
background-repeat:no-repeat;
background-position:0px 0px;
}
/* The rule is drawn at rest, not only on hover. On the Add Event form every row
   arrives with a value in it, so a hairline that appears on hover is enough
   there; here two of the three rows are routinely EMPTY, and an empty row with
   no rule is the blank band this pass set out to get rid of. */
#approver-details .ap-val{
min-height:30px;
padding-bottom:4px;
border-bottom:1px solid #e8eaef;
}
#approver-details .ap-row:hover .ap-val{
border-bottom-color:#c8ccd4;
}
#approver-details .ap-val.active, #approver-details .ap-row:hover .ap-val.active{
border-bottom-color:#1A88CE;
}
#approver-details ul.search-user{
display:block;
padding-top:0px;
}
#approver-details ul.search-user li.noborder, #approver-details ul.search-user li.noborder.b-border{
background-color:transparent;
border-bottom:0px;
/* addapprovertolist writes width:20% on this li inline, and showaddapprover
   writes it back to auto. Both are measured against the old full width row; at
   20% the search box would be a 40px slot with a 210px input hanging out of it.
   The !important is the only thing that can reach an inline style. */
width:auto !important;
}
#approver-details .search-input, #approver-details .search-suggestion{
width:210px;
height:26px;
line-height:26px;
padding:0px 2px;
margin-right:0px;
font-size:12.5px;
}
/* a picked user is the same chip the Approvers list shows for the same value */
#approver-details ul.search-user li.approver-margin-right{
height:26px;
line-height:24px;
margin:0px 6px 5px 0px;
padding:0px 8px 0px 4px;
border:1px solid #e2e5ea;
border-radius:13px;
background-color:#f1f3f6;
font-size:12px;
white-space:nowrap;
vertical-align:top;
}
#approver-details ul.search-user li.approver-margin-right > div{
display:inline-block;
}
#approver-details ul.search-user li img.circle-photo{
width:18px;
height:18px;
margin:3px 6px 0px 0px;
padding-right:0px;
vertical-align:top;
-ms-interpolation-mode:bicubic;
}
/* A department or ALL Users chip carries a square glyph, not a photograph: it
   fills its whole box where a face only fills the circle inside it, so at the
   same 18px it is visibly the heavier of the two. 2px of padding draws it at 14
   and leaves the slot 18px, so a chip with a folder and a chip with a face are
   still the same width and their text still starts at the same place. */
#approver-details ul.search-user li img.circle-photo.border-radius-0{
padding:2px;
box-sizing:border-box;
}
#approver-details .approver-name{
padding-left:0px;
vertical-align:top;
}
/* the close marks ride inside the pill now instead of hanging off its corner */
#approver-details .approver-close{
padding-left:6px;
margin-top:7px;
vertical-align:top;
}
#approver-details .close-followers{
position:static;
display:none;
margin:7px 0px 0px 6px;
vertical-align:top;
}
#approver-details ul.search-user li:hover .close-followers{
display:inline-block;
}
/* Save / Cancel to the right under a rule, the same close as every other form
   on the new screens. The rows above are floats, so this has to clear them. */
#approver-details .ap-foot{
float:none;
clear:both;
width:100%;
margin-top:22px;
padding-top:14px;
border-top:1px solid #eceef2;
overflow:hidden;
}
/* .pull-right is a bootstrap class this page never had a rule for, so both
   buttons have always sat inline at the left. Save is first in the markup, so a
   right float puts it on the outside with Cancel inboard - the order every other
   new form on these screens ends with. The status line is not floated and stays
   where it is, at the left. */
#approver-details .ap-foot .btn, .edit-type .lt-foot .btn{
float:right;
margin:0px 0px 0px 8px;
}
/* The spinner joins them rather than sitting alone at the far left of an
   otherwise empty strip - it comes after both buttons in the markup, so as a
   right float it lands inboard of Cancel and reads as ""saving"". It is the 20px
   image now (see loadSmallImg): the 40px one stood four times the height of the
   pill it was reporting on and read as the window having hung. */
#approver-details .ap-foot .load, .edit-type .lt-foot .load{
float:right;
width:20px;
height:20px;
margin:6px 12px 0px 0px;
}

/* ============================================================
   Tab 3 - the Leave Types editor, option F
   ------------------------------------------------------------
   The saved view became a card grid in the first pass and the editor stayed a
   table of naked rows: name at the left, a 19px colour circle pinned far right
   past the trash, and a blank ""Enter Name..."" row parked at the bottom for ever.
   Three designs that kept the saved view's shape were rejected for looking like
   the saved view; this one is the answer to that.

   The three things that make it read as edit mode and not as a list:
     - the name is a REAL input box, filled white (sunken in the dark theme)
       against the card's own #fbfbfc. The saved view has no filled box anywhere,
       so the two screens can no longer be mistaken for each other;
     - the colour is a BUTTON - swatch plus a chevron in a bordered pill - not a
       bare dot with nothing to say it can be clicked;
     - Delete is always visible in its own 32px hit box. Revealing it on hover is
       what made the earlier drafts read as read-only.
   The colour also runs down the left edge as a 5px rail, so the palette is still
   readable while you type.
   ============================================================ */
.lt-row{
position:relative;
margin-bottom:8px;
padding:9px 10px 9px 16px;
border:1px solid #e4e7ec;
border-radius:8px;
background-color:#fbfbfc;
overflow:hidden;
}
.lt-row:hover{
border-color:#c8ccd4;
}
.lt-rail{
position:absolute;
left:0px;
top:0px;
bottom:0px;
width:5px;
}
.lt-field{
height:32px;
padding:0px 10px;
border:1px solid #d7dbe2;
border-radius:6px;
background-color:#ffffff;
overflow:hidden;
}
.lt-field:hover{
border-color:#b9bfc9;
}
.lt-field.focus{
border-color:#1A88CE;
box-shadow:0px 0px 0px 2px rgba(26,136,206,0.18);
}
.lt-field input.ltype-name{
width:100%;
height:30px;
padding:0px;
border:0px;
background:none;
font-family:Segoe UI;
font-size:13px;
color:inherit;
}
/* Two earlier tries at this control were both wrong, and for the same reason: a
   16px radius made a capsule that read as a toggle switch, and dropping to 6px
   still left a FILLED box - the only filled thing on the row besides the name
   field, and lighter than the card it sits on, so it read as a grey blob.

   It is quiet at rest now, like the Delete box beside it: swatch, chevron, no
   fill and no border until the pointer is on it. The row ends up with one filled
   control - the field you type in - and two icon buttons, which is the ranking
   the row actually has. */
/* The two marks are PLACED, not flowed. Sitting them on a line box left both to
   baseline arithmetic - half-leading, ascent, then a vertical-align nudge per
   mark - and neither landed on the middle of the box, which is what the hover
   fill made obvious. Absolute positions inside a fixed 41x32 box are exact and
   owe nothing to the font.
   Content box is 39x30 inside the 1px border, so a 14px dot at top:8 is centred
   to the pixel; the chevron's number is not (30-6.5)/2 - see below. */
.lt-cbtn{
position:relative;
float:right;
box-sizing:border-box;
width:41px;
height:32px;
margin-left:4px;
padding:0px;
border:1px solid transparent;
border-radius:6px;
background-color:transparent;
cursor:pointer;
}
.lt-cbtn:hover{
border-color:#dfe3ea;
background-color:#f1f3f6;
}
.lt-cbtn .color-picker{
position:absolute;
left:7px;
top:8px;
width:14px;
height:14px;
border-radius:50%;
}
/* The chevron is two borders on an empty box turned 45 degrees - the same figure
   the back arrow and the filter pills use - and its INK is the bottom right
   corner of that box, not the whole of it. Rotating about the box centre carries
   that ink ~1.5px BELOW the centre, so the box has to sit that much high: top is
   11, not the 12.5 that would centre the box itself. Measured in the harness
   against a hairline drawn through the button's middle. */
.lt-cbtn .cv{
position:absolute;
left:26px;
top:11px;
width:5px;
height:5px;
border-right:1.5px solid #8a8f98;
border-bottom:1.5px solid #8a8f98;
-ms-transform:rotate(45deg);
-webkit-transform:rotate(45deg);
transform:rotate(45deg);
}
.lt-cbtn:hover .cv{
border-right-color:#1A88CE;
border-bottom-color:#1A88CE;
}
.lt-del{
float:right;
width:32px;
height:32px;
margin-left:8px;
border:1px solid transparent;
border-radius:6px;
text-align:center;
cursor:pointer;
}
/* 14px is the artwork's own size, so nothing is being resampled here */
.lt-del img{
width:14px;
height:14px;
margin-top:8px;
}
.lt-del:hover{
background-color:#fdf1f2;
border-color:#f0d2d6;
}
/* a system type keeps the info mark in the same square, dimmed, so the rows stay
   in line instead of the field jumping 40px wider on those two */
.lt-del.lock{
cursor:default;
opacity:0.45;
}
.lt-del.lock:hover{
background-color:transparent;
border-color:transparent;
}
/* A full width dashed bar the height of a row was read as a fifth, empty leave
   type - the very thing dropping the trailing blank row was meant to stop. It
   shrinks to its text: a dashed pill is still visibly ""this adds one to the list
   below"" while no longer pretending to be a row.

   Fixed height with a matching line-height, and symmetric padding: the pill is
   shrink-to-fit, so equal padding is what centres the content in it. */
.lt-add{
display:inline-block;
height:30px;
margin-top:2px;
padding:0px 14px;
border:1px dashed #cfd4dc;
border-radius:15px;
color:#7c828c;
font-size:12.5px;
line-height:28px;
cursor:pointer;
}
.lt-add:hover{
border-color:#1A88CE;
color:#1a6fc4;
}
/* The mark is DRAWN, not the ""+"" character. A glyph is centred on the font's
   math axis, which sits above the centre of the text beside it, so a typed plus
   rides high next to ""Add"" no matter what vertical-align it is given - which is
   what was reported. The span is the full height of the line box and the two
   bars are placed in it, so the cross is on the line's true centre. */
.lt-add .plus{
position:relative;
display:inline-block;
width:11px;
height:28px;
margin-right:8px;
vertical-align:top;
font-size:0px;
}
.lt-add .plus:before, .lt-add .plus:after{
content:"""";
position:absolute;
background-color:#7c828c;
}
.lt-add .plus:before{
left:0px;
top:13px;
width:11px;
height:1.5px;
}
.lt-add .plus:after{
left:4.75px;
top:8px;
width:1.5px;
height:12px;
}
.lt-add:hover .plus:before, .lt-add:hover .plus:after{
background-color:#1a6fc4;
}
.edit-type .lt-foot{
float:none;
clear:both;
width:100%;
margin-top:22px;
padding-top:14px;
border-top:1px solid #eceef2;
overflow:hidden;
}
/* the picker is a rounded card now, anchored under the button by showcolorpicker
   instead of dropped at the pointer, so the CSS arrow it used to carry is gone */
#color-picker-ddl{
z-index:1200;
}
#color-picker-ddl .arrow-right{
display:none;
}
#color-picker-ddl ul{
margin:0px;
padding:9px 6px 3px;
width:222px;
border:1px solid #e4e7ec;
border-radius:10px;
background-color:#ffffff;
box-shadow:0px 8px 22px rgba(0,0,0,0.14);
}
#color-picker-ddl li{
display:inline-block;
width:14.28%;
margin-bottom:7px;
text-align:center;
vertical-align:top;
}
#color-picker-ddl li span.scolor{
display:inline-block;
width:18px;
height:18px;
border-radius:50%;
cursor:pointer;
}
#color-picker-ddl li span.scolor:hover{
box-shadow:0px 0px 0px 2px #c8ccd4;
}
")
        ' The result is this sheet, then the verdict icon rules, then the rail icon rules, joined
        ' with no separator. CSS needs none between complete rules. The literal ends on a newline
        ' after its last closing brace, so the first helper's text starts on a fresh line. Nothing
        ' here adds a newline between the two helpers. The order carries meaning. The .mgmt-btn
        ' .mico and .ap-ico slots are sized and positioned in this sheet, but their images are set
        ' by the two helpers. Because the helper text comes later, any property a helper sets
        ' again at the same specificity wins over the value here. Reversing the order would hand
        ' those ties back to this sheet. With String operands, the + operator concatenates. A
        ' helper that returns Nothing adds nothing and does not raise an error, so the only sign
        ' of a failed helper is that the icons are missing.
        Return xEleCSS.Value + GetVerdictIconCSS() + GetRailIconCSS()
    End Function
End Class
