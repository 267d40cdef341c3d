Public Class HtmlHelper

    ''' <summary>
    ''' The icon travels inline as a data URI, so the marker needs no image file.
    ''' </summary>
    Private Const API_MESSAGE_ICON_SRC As String = "data:image/svg+xml;base64,PHN2ZyB4bWxucz0iaHR0cDovL3d3dy53My5vcmcvMjAwMC9zdmciIHdpZHRoPSIzOCIgaGVpZ2h0PSIxMiIgdmlld0JveD0iMCAwIDM4IDEyIj48ZyBmaWxsPSIjNkY2QzY5Ij48cGF0aCBkPSJNNy4zIDAuNSBMMS45IDYuOSBINS41IEw0LjcgMTEuNSBMMTAuMSA1IEg2LjUgWiIvPjwvZz48ZyB0cmFuc2Zvcm09InRyYW5zbGF0ZSgxMyAwKSIgZmlsbD0iI0ZGRkZGRiI+PHBhdGggZD0iTTcuMyAwLjUgTDEuOSA2LjkgSDUuNSBMNC43IDExLjUgTDEwLjEgNSBINi41IFoiLz48L2c+PGcgdHJhbnNmb3JtPSJ0cmFuc2xhdGUoMjYgMCkiIGZpbGw9IiMwMDAwMDAiPjxwYXRoIGQ9Ik03LjMgMC41IEwxLjkgNi45IEg1LjUgTDQuNyAxMS41IEwxMC4xIDUgSDYuNSBaIi8+PC9nPjwvc3ZnPg=="

    ' One block, scoped to any surface's set of accent-coloured buttons.
    Private Shared Function GetAccentSuccessCSS(ByVal scope As String) As String
        ' The XML literal only holds a multi-line string. Value returns the added text
        ' unescaped, so CSS characters such as > survive.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' Each selector list pairs .btn-success with .btn-primary and covers four states: base
        ' with focus, hover, active, and disabled. Hover and active only darken the fill, from
        ' #1A88CE to #1477b6 and then #10689e, so they inherit colour, weight and padding from the
        ' base rule. Disabled repeats the base fill at half opacity, with filter:alpha as the
        ' older Internet Explorer form of the same 50%.
        xCSS.Add("
/* .btn-primary is Workflow's spelling of the same button - it is on Bootstrap 4
   where primary, not success, is the confirm colour. Listed here so one skin
   covers both families. */
@S .btn-success, @S .btn-primary,
@S .btn-success:focus, @S .btn-primary:focus,
@S .btn-success.focus, @S .btn-primary.focus{
background-color:#1A88CE;
border-color:#1A88CE;
color:#ffffff;
font-weight:600;
padding:7px 26px;
}
@S .btn-success:hover, @S .btn-primary:hover{
background-color:#1477b6;
border-color:#1477b6;
}
@S .btn-success:active, @S .btn-primary:active,
@S .btn-success.active, @S .btn-primary.active{
background-color:#10689e;
border-color:#10689e;
}
/* the save paths disable the button while the item is being written */
@S .btn-success:disabled, @S .btn-primary:disabled,
@S .btn-success.disabled, @S .btn-primary.disabled{
background-color:#1A88CE;
border-color:#1A88CE;
opacity:0.5;
filter:alpha(opacity=50);
}
")
        ' Every "@S" becomes the scope selector, so one block serves any surface. The replace
        ' is a single pass, so a scope containing "@S" is not expanded again.
        Return xCSS.Value.Replace("@S", scope)
    End Function

    ''' <summary>
    ''' With accentSuccess False, success/primary buttons get no colours from this skin and keep
    ''' whatever the page already gives them.
    ''' </summary>
    Public Shared Function GetNewButtonCSS(scope As String, Optional accentSuccess As Boolean = True) As String
        ' Starts empty so that, with accentSuccess False, the Add further down appends nothing.
        ' Value then contains only the base and cancel/danger rules.
        Dim confirmRings As String = String.Empty
        ' The optional parameter defaults to True, so existing callers that pass only a scope get
        ' the accent-coloured confirm buttons.
        If accentSuccess Then
            ' The returned block already has "@S" replaced. For a scope of "#footer", its
            ' selectors read "#footer .btn-success", "#footer .btn-primary" and so on.
            confirmRings = GetAccentSuccessCSS(scope)
        End If
        ' XElement.Value concatenates the added text in the order it was added. The order of the
        ' three Add calls is therefore the order of the rules in the emitted CSS, and later rules
        ' of equal specificity win.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' These rules apply to every .btn under the scope, whatever its colour class. The focus
        ' ring is the accent #1A88CE written as rgba: 0x1A is 26, 0x88 is 136 and 0xCE is 206, at
        ' 35% alpha.
        xCSS.Add("
/* ===== Option B buttons - light ===== */
@S .btn{
padding:7px 22px;
border-radius:16px;
font-size:12px;
line-height:1.5;
}
@S .btn:focus,
@S .btn.focus{
box-shadow:0px 0px 0px 2px rgba(26,136,206,0.35);
}
")
        ' This must stay between the base .btn rule and the cancel block. A button carrying
        ' both btn-success and btn-closed gets 22px padding only because the cancel block
        ' comes later and overrides the 26px set here.
        xCSS.Add(confirmRings)
        ' Both the cancel and danger rules have the same specificity as the generic .btn rules
        ' above, so they rely on coming later. The red danger focus ring is declared separately
        ' after the danger fill for the same reason. Without that later rule, a focused danger
        ' button would show the blue ring from the .btn:focus rule.
        xCSS.Add("
/* Cancel. .btn-closed is Drive's and Desk's spelling of the same button - it only
   means ""ticket status: closed"" OUTSIDE a footer, and every scope here is a
   footer, so the two cannot collide. .btn-light is Workflow's spelling; note
   that AddWorkflow.changebuttonstheme SWAPS btn-light and btn-secondary at
   runtime to fix contrast per theme, and with both in this list that swap
   becomes a visual no-op inside a footer - which is right, because the skin
   already themes itself off body.dark-theme.
   The padding is repeated because a button can carry btn-success AND btn-closed
   (chat's ""Clear image""), and this block comes later, so it has to win outright
   rather than inherit 26px from above. */
@S .btn-secondary, @S .btn-closed, @S .btn-light,
@S .btn-secondary:focus, @S .btn-closed:focus, @S .btn-light:focus,
@S .btn-secondary.focus, @S .btn-closed.focus, @S .btn-light.focus{
background-color:#f4f5f8;
border-color:#e2e4ea;
color:#6b7079;
font-weight:400;
padding:7px 22px;
}
@S .btn-secondary:hover, @S .btn-closed:hover, @S .btn-light:hover{
background-color:#f4f5f8;
border-color:#1A88CE;
color:#3b4049;
}
@S .btn-secondary:active, @S .btn-closed:active, @S .btn-light:active,
@S .btn-secondary.active, @S .btn-closed.active, @S .btn-light.active{
background-color:#e9ebf0;
border-color:#1A88CE;
color:#3b4049;
}
@S .btn-danger,
@S .btn-danger:focus,
@S .btn-danger.focus{
background-color:#dc3545;
border-color:#dc3545;
color:#ffffff;
font-weight:600;
}
/* after the generic ring above, so a destructive button gets a red one */
@S .btn-danger:focus,
@S .btn-danger.focus{
box-shadow:0px 0px 0px 2px rgba(220,53,69,0.35);
}
@S .btn-danger:hover{
background-color:#c82333;
border-color:#c82333;
}
@S .btn-danger:active,
@S .btn-danger.active{
background-color:#b21f2d;
border-color:#b21f2d;
}
")
        ' The accent block arrives already scoped. This second Replace only touches it again
        ' if scope itself contains "@S".
        Return xCSS.Value.Replace("@S", scope)
    End Function

    ''' <summary>
    ''' These rules apply only under body.dark-theme, so the block can be emitted in either
    ''' theme. Success/primary buttons keep the light accent in dark mode. The colours are read
    ''' from Template at call time, so the CSS must be rebuilt after they change.
    ''' </summary>
    Public Shared Function GetNewButtonThemeCSS(scope As String) As String
        ' Modcommon.FromColor turns each Template colour into text that is pasted directly into a
        ' CSS value. A change to any of these three Template colours needs this method called
        ' again to take effect.
        Dim fore As String = Modcommon.FromColor(Template.HEADER_FORE_COLOR)
        ' Used as the dark fill for cancel buttons at rest and on hover.
        Dim sep As String = Modcommon.FromColor(Template.CONTROL_SEP_COLOR)
        ' Used as the cancel button border at rest and as its fill when pressed, so a pressed
        ' button looks like the panel splitter colour.
        Dim splitter As String = Modcommon.FromColor(Template.PANEL_SPLIT_COLOR)
        ' The "body.dark-theme" prefix adds one class and one element to every selector. These
        ' rules therefore outrank the matching light rules from GetNewButtonCSS whichever order
        ' the two blocks are emitted in.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' Two rules are literal rather than from Template: the hover/active border #4BA5FF and its
        ' focus ring, whose rgba(75,165,255) is the same colour (0x4B=75, 0xA5=165, 0xFF=255). The
        ' danger ring is declared after the generic dark ring, with the same specificity, so it
        ' wins by order. Its alpha is raised from 0.35 in light mode to 0.45 here.
        xCSS.Add("
/* ===== Option B buttons - dark ===== */
body.dark-theme @S .btn-secondary, body.dark-theme @S .btn-closed, body.dark-theme @S .btn-light,
body.dark-theme @S .btn-secondary:focus, body.dark-theme @S .btn-closed:focus, body.dark-theme @S .btn-light:focus,
body.dark-theme @S .btn-secondary.focus, body.dark-theme @S .btn-closed.focus, body.dark-theme @S .btn-light.focus{
background-color:" & sep & ";
border-color:" & splitter & ";
color:#c9ced8;
}
body.dark-theme @S .btn-secondary:hover, body.dark-theme @S .btn-closed:hover, body.dark-theme @S .btn-light:hover{
background-color:" & sep & ";
border-color:#4BA5FF;
color:" & fore & ";
}
body.dark-theme @S .btn-secondary:active, body.dark-theme @S .btn-closed:active, body.dark-theme @S .btn-light:active,
body.dark-theme @S .btn-secondary.active, body.dark-theme @S .btn-closed.active, body.dark-theme @S .btn-light.active{
background-color:" & splitter & ";
border-color:#4BA5FF;
color:" & fore & ";
}
body.dark-theme @S .btn:focus,
body.dark-theme @S .btn.focus{
box-shadow:0px 0px 0px 2px rgba(75,165,255,0.40);
}
body.dark-theme @S .btn-danger:focus,
body.dark-theme @S .btn-danger.focus{
box-shadow:0px 0px 0px 2px rgba(220,53,69,0.45);
}
")
        ' The scope goes in only here, and in a single pass, so the three Template colours pasted
        ' in above are never scanned for "@S" before being added.
        Return xCSS.Value.Replace("@S", scope)
    End Function

    ''' <summary>
    ''' Returns a fixed, unscoped stylesheet, so the pin-message class names apply anywhere on the
    ''' page that uses them. The offsets stack: the bar is fixed at top 118px and is 30px high, so a
    ''' pinned panel body moves to 148px (118 + 30). In a popup the bar sits at 58px, so the panel
    ''' moves to 88px. Those two pairs must change together.
    ''' </summary>
    Public Shared Function GetPinMessageCSS() As String
        ' The .pin-full state swaps the fixed 30px height for auto height capped at 50% of the
        ' viewport, with scrolling. It lets the description wrap instead of being cut off with an
        ' ellipsis.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' Every max-width query at or above the window width matches, and the last one wins by
        ' order. At 450px the 1200, 1000, 800, 600 and 500 queries all apply, so the
        ' description gets 33%. New breakpoints must keep the descending order.
        xCSS.Add("
.pin-message{
left: 0px;
height: 30px;
right: 0px;
top: 118px;
padding-top: 5px;
display: none;
position: fixed;
}
.pin-message.pin-full{
max-height:50%;
height: auto;
overflow: auto;
}
.chat-pane-popup .pin-message {
top: 58px;
}
.panel-body.panel-pin, .chat-pane .panel-pin .fixed{
top:148px;
}
.chat-pane-popup .vertical-user-container.panel-pin{
padding-top: 58px;
}
.chat-pane-popup .panel-body.panel-pin, .chat-pane.chat-pane-popup .panel-pin .fixed{
top:88px;
}
.pin-message ul{
list-style:none;
margin:0px;
padding:0px;
}
.pin-message ul li {
float:left;
}
.pin-message .pin-img{
padding-left:10px;
position:relative;
width:24px;
height: 20px;
}
.pin-message .pin-img img{
vertical-align:top;
position:absolute;
top:3px;
width:13px;
height:13px;
}
.pin-message .pin-name{
padding:0px 10px;
line-height:20px;
}
.pin-message .pin-sep{
padding:0px 5px;
line-height:20px;
opacity:0.45;
}
.pin-message .pin-close {
float:right;
position:relative;
width:12px;
height:20px;
margin-right:12px;
cursor:pointer;
}
.pin-message .pin-close img{
vertical-align:top;
position:absolute;
top:7px;
left:0px;
}
.pin-message .pin-date{
float:right;
padding:0px 10px;
line-height:20px;
opacity:0.7;
}
.pin-message .pin-desc{
width:60%;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
line-height: 20px;
height:20px;
padding-left:6px;
}
.pin-message.pin-full .pin-desc{
white-space:pre-wrap;
word-wrap:break-word;
overflow-y:auto;
overflow-x:hidden;
height:auto;
line-height:20px;
font-weight:normal;
}
@media all and (max-width:1200px) {
.pin-message .pin-desc {
width: 55%;
}
}
@media all and (max-width:1000px) {
.pin-message .pin-desc {
width:45%;
}
}
@media all and (max-width:800px) {
.pin-message .pin-desc {
width: 40%;
}
}
@media all and (max-width:600px) {
.pin-message .pin-desc {
width: 35%;
}
}

@media all and (max-width:500px) {
.pin-message .pin-desc {
width: 33%;
}
}
@media all and (max-width:400px) {
.pin-message .pin-desc {
width:30%;
}
}
.pin-message .pin-name, .pin-message .pin-desc, .pin-message .pin-date{
font-weight:600;
cursor:default;
}
.pin-message .pin-close {
cursor:pointer;
}
/*** New Font and Size ***/
.pin-message .pin-name, .pin-message .pin-desc, .pin-message .pin-date{
font-size: 15px;
}
.pin-message .pin-name{
font-size: 13px;
}
.pin-message .pin-date{
font-size: 12px;
}
/*** End New Font and Size ***/
                        ")
        ' No "@S" handling here, because the rules carry no placeholder and are not scoped.
        Return xCSS.Value
    End Function

    ''' <summary>
    ''' Each show call strips every panel-pin before adding one, so repeated calls never stack
    ''' the class. An empty message hides the bar and leaves the panel unshifted.
    ''' </summary>
    Public Shared Function GetPinMessageJS() As String
        ' showpinmessage and showpinmessageinchat do the same work on the pin_ and cb_ elements.
        ' Only the first also moves the panel-pin class on the first vertical-user-container
        ' inside chat_<key>, and it skips that step when there is no container. The message is
        ' assigned through innerHTML, so callers pass ready-made markup, for example the pin-desc
        ' span that getpinmessage reads back. getpinmessage returns '' when either the pin div or
        ' its pin-desc element is missing.
        Dim xScript As System.Xml.Linq.XElement = <string></string>
        ' showfullpinmessage expects the clicked element to sit two levels inside the
        ' .pin-message div. It expands only when the one-line description is actually cut off
        ' (offsetWidth < scrollWidth), but collapsing is always allowed.
        xScript.Add(New XCData("
function showpinmessage(key, message) {
  var panelbody = document.getElementById('cb_' + key);
  var suppar = document.getElementById('chat_' + key);
  var par = document.getElementById('pin_' + key);
  var vusercontainer = getElementsByClassName(suppar, ""vertical-user-container"")[0];

  par.innerHTML = message;
  panelbody.className = panelbody.className.replace(/panel-pin/gi, '');
  if (vusercontainer) vusercontainer.className = vusercontainer.className.replace(/panel-pin/gi, '');
  if (message != '') {
    par.style.display = 'block';
    panelbody.className += ' panel-pin';
    if (vusercontainer) vusercontainer.className += ' panel-pin';
  } else {
    par.style.display = 'none';
  }
}
function showpinmessageinchat(key, message) {
  var panelbody = document.getElementById('cb_' + key);
  var suppar = document.getElementById('chat_' + key);
  var par = document.getElementById('pin_' + key);
   par.innerHTML = message;
  panelbody.className = panelbody.className.replace(/panel-pin/gi, '');
   if (message != '') {
    par.style.display = 'block';
    panelbody.className += ' panel-pin';
   } else {
    par.style.display = 'none';
  }
}
function getpinmessage(key) {
  var par = document.getElementById('pin_' + key);
  if (!par) return '';
  var pindesc = getElementsByClassName(par, ""pin-desc"")[0];
  return pindesc ? pindesc.innerText : '';
}
function showfullpinmessage(that) {
  var par = that.parentElement.parentElement;
  var val = par.className.indexOf('pin-full');
  var pindesc = getElementsByClassName(par, ""pin-desc"")[0];
  if (val == -1 && !isEllipsisActive(pindesc)) return;
  par.className = par.className.replace(/pin-full/ig, '');
  if (val == -1) {
    par.className += ' pin-full';
  }
}
function isEllipsisActive(e) {
  return (e.offsetWidth < e.scrollWidth);
}
    "))
        ' The script was added as an XCData node, so Value returns it verbatim, without
        ' entity-escaping characters such as < or &. In the VB literal, each doubled quote ("")
        ' becomes a single " in the JavaScript.
        Return xScript.Value
    End Function

    ''' <summary>
    ''' The id must use the same key passed to showpinmessage, which also looks up cb_ and chat_
    ''' elements with that key.
    ''' </summary>
    Public Shared Function GetPinMessageHtml(ByVal chatKey As String) As String
        ' With chatKey "42" this returns <div id='pin_42' class='pin-message'></div>. The div
        ' starts empty, and the CSS keeps it hidden until showpinmessage fills it and sets display
        ' to block.
        Try
            ' String.Format renders a Nothing chatKey as an empty string, giving the id "pin_".
            Return String.Format("<div id='pin_{0}' class='pin-message'></div>", chatKey)
        Catch ex As Exception
            ' After logging, the function falls through and returns Nothing, so callers must
            ' cope with Nothing.
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Renders the "auto-generated by API" marker: a fixed-size image with the
    ''' supplied text available as the native browser tooltip (the title attribute).
    ''' </summary>
    Public Shared Function GetApiMessageIconHtml(ByVal title As String) As String
        ' Single quotes are encoded because the attribute is single-quoted; a null title
        ' renders an empty tooltip.
        If title Is Nothing Then title = String.Empty
        ' The title "it's done" is emitted as title='it&#39;s done'. The icon source is the
        ' constant data URI, so the markup does not depend on any file being available. The outer
        ' div's "workflow api-msg" classes are what page CSS can use to style the marker.
        Return String.Format("<div class='workflow api-msg'><img src='{0}' title='{1}' /></div>", API_MESSAGE_ICON_SRC, title.Replace("'", "&#39;"))
    End Function

    ''' <summary>
    ''' These selectors are unscoped, and some are generic (.card, .subtitle, .chip). They therefore
    ''' style any matching element on the page that includes this stylesheet. The container is fixed
    ''' to the bottom edge at full width. The list and loader use bottom:0 plus a bottom margin, so
    ''' they open upward above the input instead of below it.
    ''' </summary>
    Public Shared Function GetSuggestionSearchCSS() As String
        ' Same pattern as the other stylesheets: the XElement only carries the multi-line text and
        ' is not used as XML.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' The 39px bottom margin on .sug-list is only a starting value. The script's
        ' adjustDropdownPosition overwrites #suggestions' margin-bottom with the input area's
        ' height each time the chips are redrawn, so the list keeps clearing input rows that wrap.
        ' border-radius:999px turns each chip into a pill whatever its height.
        xCSS.Add("
#suggestion-container{
position:fixed;
bottom:0px;
left:0px;
width:100%;
}
.card {
background: #ffffff;
max-width: 360px;
margin: 0 auto;
padding: 12px;
border-radius: 10px;
box-shadow: 0 3px 12px rgba(0,0,0,.08);
}
.subtitle {
color: #6b7280;
font-size: 12px;
margin-bottom: 10px;
}
.sug-input-area {
display: flex;
flex-wrap: wrap;
align-items: center;
padding: 6px;
border: 1px solid #d0d5dd;
border-radius: 8px;
}
.sug-input-area > * {
margin: 2px; /* replaces gap:4px; */
}
.chip {
display: inline-flex;
align-items: center;
background: #e8edff;
padding: 5px 6px;
border-radius: 999px;
font-size: 12px;
}
.chip span,
.chip button,
.chip img {
margin-right: 4px;
}
.chip button:last-child,
.chip span:last-child,
.chip img:last-child {
margin-right: 0;
}
.chip button {
background: transparent;
border: 0;
cursor: pointer;
font-size: 12px;
}
.chip span.icon {
margin-right: 2px;
margin-left: 3px;
}
.chip img.folder{
margin-right:4px;
}
.sug-search-input {
flex: 1;
min-width: 120px;
border: 0;
outline: none;
font-size: 13px;
padding: 4px;
}
.sug-dropdown {
position: relative;
}
.sug-list, #sug-loader {
position: absolute;
left: 0;
bottom: 0;
margin-bottom: 39px;
background: #ffffff;
border: 1px solid #d0d5dd;
border-radius: 6px;
box-shadow: 0 4px 20px rgba(0,0,0,.08);
max-height: 180px;
overflow: auto;
z-index: 50;
}
.sug-list{
right: 0;
width: 250px;
}
#sug-loader {
left: 6px;
margin-bottom: 42px;
padding:3px;
}
.sug-item {
padding: 5px 10px;
display: flex;
align-items: center;
cursor: pointer;
font-size: 13px;
line-height: 1.3;
}
.sug-item > * {
margin-right: 6px;
}
.sug-item > *:last-child {
margin-right: 0;
}
.sug-item.active, .sug-item:hover {
background: #eef1f7;
}
.sug-item img, .chip img{
max-width: 22px;
max-height: 22px;
}
pre#output {
margin-top: 12px;
background: #fafbff;
padding: 8px;
border-radius: 6px;
font-size: 12px;
display: none;
}
                        ")
        ' Returns the light rules only. The dark overrides come from GetThemeSuggestionSearchCSS.
        Return xCSS.Value
    End Function

    ''' <summary>
    ''' Every rule is prefixed with body.dark-theme, which gives it higher specificity than its
    ''' light counterpart. The block can therefore be emitted in either theme and in any order
    ''' relative to GetSuggestionSearchCSS, and it takes effect only while the body carries the
    ''' dark-theme class.
    ''' </summary>
    Public Shared Function GetThemeSuggestionSearchCSS() As String
        ' Unlike GetNewButtonThemeCSS, these colours are literal, so nothing here needs rebuilding
        ' when Template changes.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' Background and border pairs here mirror the selectors of the light sheet one for one, so
        ' a rule added to one sheet usually needs its counterpart in the other.
        xCSS.Add("
body.dark-theme .card {
background: #2c2c3e;
box-shadow: 0 3px 12px rgba(0,0,0,.5);
}
body.dark-theme .subtitle {
color: #a0a0b0;
}
body.dark-theme .sug-input-area {
border: 1px solid #212222;
background: #1a1b1b;
}
body.dark-theme .chip {
background: #3a3a4d;
color: #ffffff;
}
body.dark-theme .chip button {
color: #ffffff;
}
body.dark-theme .sug-search-input {
color: #ffffff;
background: transparent;
}
body.dark-theme .sug-list, body.dark-theme #sug-loader {
background: #1a1b1b;
border: 1px solid #333;
box-shadow: 0 4px 20px rgba(0,0,0,.5);
}
body.dark-theme .sug-item {
color: #ffffff;
}
body.dark-theme .sug-item.active,
body.dark-theme .sug-item:hover {
background: #444;
}
body.dark-theme pre#output {
background: #222;
color: #ffffff;
}
                        ")
        ' Returned as is; there is no placeholder to replace.
        Return xCSS.Value
    End Function

    ''' <summary>
    ''' The script looks up its elements by id as soon as it runs, so it must be placed after
    ''' the markup from GetSuggestionSearchHtml, whose ids (suggestion-container, sugInputArea,
    ''' sugSearchInput, suggestions, output, sug-loader) it expects exactly.
    ''' </summary>
    Public Shared Function GetSuggestionSearchJS() As String
        ' When the host replies, addSuggestionList reruns the search with whatever is in the
        ' input now, so text typed while loading is honoured. An empty reply leaves an empty
        ' array, not null, so no further fetch is made. A reply without DriveFiles leaves the
        ' value undefined, so the next keystroke fetches again.
        Dim xScript As System.Xml.Linq.XElement = <string></string>
        ' SUGGESTION_FILES is null until the host answers. The visible loader doubles as the
        ' "request in flight" flag, so typing during a fetch does not send a second
        ' window.external.SuggestionSearch call. The host is always asked with '' for the full
        ' list, and all filtering then happens locally.
        xScript.Add(New XCData("
var SUGGESTION_FILES = null;

var suggestionContainer = document.getElementById('suggestion-container');
var sugInputArea = document.getElementById('sugInputArea');
var sugSearchInput = document.getElementById('sugSearchInput');
var suggestions = document.getElementById('suggestions');
var output = document.getElementById('output');

var SUG_SELECTED = [];
var SUG_FOCUS_INDEX = -1;
var HEIGHT_ADJUSTMENT_CALLBACK = null;
var EXPORT_SELECTED_SUGGESTION_CALLBACK = null;

function addSuggestionList(files){
  toggleSuggestionLoader(false);
  SUGGESTION_FILES = [];
  if (files != ''){
    var list = JSON.parse(files);
    SUGGESTION_FILES = list.DriveFiles;
    if (SUGGESTION_FILES && SUGGESTION_FILES.length > 0) {
      suggestionSearchFromLocal(sugSearchInput.value);
    }
  }
  //showSuggestions(SUGGESTION_FILES);
}
function toggleSuggestionLoader(val){
  var loader = document.getElementById(""sug-loader"");
  if (val){
    loader.style.display = ""block"";
  }else{
    loader.style.display = ""none"";
  }
}
function escapeHtml(s) {
  return String(s).replace(/[&<>""']/g, function(c) {
    var map = {'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":""&#39;""};
    return map[c];
  });
}
function getIcon(name){
  var ext = name.split('.').pop().toLowerCase();
  var icons = { pdf:'📕', doc:'📘', docx:'📘', xls:'📗', xlsx:'📗', ppt:'📙', pptx:'📙', png:'🖼" & ChrW(65039) & "', jpg:'🖼" & ChrW(65039) & "', jpeg:'🖼" & ChrW(65039) & "' };
  return icons[ext] || '📄';
}
function renderChips(){
  var chips = sugInputArea.querySelectorAll('.chip');
  for(var i=0;i<chips.length;i++){
    chips[i].parentNode.removeChild(chips[i]);
  }
  for(var i=0;i<SUG_SELECTED.length;i++){
    var f = SUG_SELECTED[i];
    var chip = document.createElement('span');
    chip.className='chip';
    var iconSpan = document.createElement('span');
    iconSpan.className='icon';
    //iconSpan.textContent = getIcon(f.Name);
    iconSpan.innerHTML = f.IconHtml;
    var nameSpan = document.createElement('span');
    nameSpan.textContent = f.Name;
    chip.appendChild(iconSpan);
    chip.appendChild(nameSpan);
    var btn = document.createElement('button');
    btn.type='button'; btn.textContent='✕'; btn.title='Remove';
    (function(index){
      btn.addEventListener('click', function(e){
        e.stopPropagation();
        SUG_SELECTED.splice(index,1);
        renderChips();
      });
    })(i);
    chip.appendChild(btn);
    sugInputArea.insertBefore(chip, sugSearchInput);
  }
  adjustDropdownPosition();
  exportSuggestionSelected();
}
function showSuggestions(list){
  SUG_FOCUS_INDEX=-1;
  suggestions.innerHTML='';
  if(!list || list.length===0){ suggestions.style.display='none'; return; }
  for(var i=0;i<list.length;i++){
    var f = list[i];
    var div = document.createElement('div');
    div.className='sug-item';
    //div.innerHTML = '<span>'+getIcon(f.Name)+'</span> <span>'+escapeHtml(f.Name)+'</span>';
    div.innerHTML = '<span>'+ f.IconHtml +'</span> <span>'+escapeHtml(f.Name)+'</span>';
    (function(file){
      div.addEventListener('click', function(){ selectSuggestionFile(file); });
    })(f);
    suggestions.appendChild(div);
  }
  suggestions.style.display='block';
  // NEW: auto select first item
  SUG_FOCUS_INDEX = 0;
  highlight();
}
function hideSuggestions(){ suggestions.style.display='none'; SUG_FOCUS_INDEX=-1; }
function selectSuggestionFile(file){
  var exists = false;
  for(var i=0;i<SUG_SELECTED.length;i++){
    if(SUG_SELECTED[i].Key === file.Key){ exists=true; break; }
  }
  if(!exists) SUG_SELECTED.push(file);
  renderChips();
  sugSearchInput.value='';
  hideSuggestions();
  output.style.display='none';
}
function suggestionSearch(q){
  if (!SUGGESTION_FILES){ //getting from server
    if (document.getElementById(""sug-loader"").style.display == ""block""){
      return; //already getting from server, skip to getting again
    }
    toggleSuggestionLoader(true);
    window.external.SuggestionSearch(''); //get full files from server first time
  }else {
    suggestionSearchFromLocal(q);
  }
  return;
  var filtered = [];
  for(var i=0;i<SUGGESTION_FILES.length;i++){
    var f = SUGGESTION_FILES[i];
    var used = false;
    for(var j=0;j<SUG_SELECTED.length;j++){
      if(SUG_SELECTED[j].Key===f.Key){ used=true; break; }
    }
    if(!used) filtered.push(f);
  }
  if(!q) return filtered.slice(0,5);
  var lower = q.toLowerCase();
  var result = [];
  for(var i=0;i<filtered.length;i++){
    if(filtered[i].Name.toLowerCase().indexOf(lower)>=0) result.push(filtered[i]);
    if(result.length>=10) break;
  }
  return result;
}
function suggestionSearchFromLocal(q){
  var filtered = [];
  for(var i=0;i<SUGGESTION_FILES.length;i++){
    var f = SUGGESTION_FILES[i];
    var used = false;
    for(var j=0;j<SUG_SELECTED.length;j++){
      if(SUG_SELECTED[j].Key===f.Key){ used=true; break; }
    }
    if(!used) filtered.push(f);
  }
  if(!q) return filtered.slice(0,5);
  var lower = q.toLowerCase();
  var result = [];
  for(var i=0;i<filtered.length;i++){
    if(filtered[i].Name.toLowerCase().indexOf(lower)>=0) result.push(filtered[i]);
    if(result.length>=10) break;
  }
  showSuggestions(result);
}

function highlight(){
  var items = suggestions.querySelectorAll('.sug-item');
  for(var i=0;i<items.length;i++){
    if(i===SUG_FOCUS_INDEX) items[i].className='sug-item active';
    else items[i].className='sug-item';
  }
  if(SUG_FOCUS_INDEX>=0 && items[SUG_FOCUS_INDEX]) items[SUG_FOCUS_INDEX].scrollIntoView(false);
}
/*function debounce(func, delay) {
    var timer = null;
    return function () {
        var context = this;
        var args = arguments;
        clearTimeout(timer);
        timer = setTimeout(function () {
            func.apply(context, args);
        }, delay);
    };
}
var debouncedSuggest = debounce(suggestionSearch, 300);
*/

sugSearchInput.addEventListener('input', function(e){
  var text = sugSearchInput.value.replace(/^\s+|\s+$/g, """"); // trim for IE

  if (text === """") {
      // Hide when empty text
      hideSuggestions();
      return;
  }
  //showSuggestions(suggestionSearch(e.target.value.trim()));
  suggestionSearch(e.target.value.trim());
  //debouncedSuggest(text);
});

sugSearchInput.addEventListener('keydown', function(e){
    var items = suggestions.querySelectorAll('.sug-item');

    // Cross-browser key detection
    var key = e.keyCode;   // IE returns number

    // Normalize keys
    var isBackspace = (key === 8);
    var isArrowDown = (key === 40);
    var isArrowUp   = (key === 38);
    var isEnter     = (key === 13);
    var isEscape    = (key === 27);
        
    if(isBackspace && sugSearchInput.value === '' && SUG_SELECTED.length > 0){
        e.preventDefault();
        SUG_SELECTED.pop();
        renderChips();
        hideSuggestions();
        return;
    }

    if(items.length === 0) return;

    if(isArrowDown){
        e.preventDefault();
        SUG_FOCUS_INDEX = (SUG_FOCUS_INDEX + 1) % items.length;
        highlight();
    }
    else if(isArrowUp){
        e.preventDefault();
        SUG_FOCUS_INDEX = (SUG_FOCUS_INDEX - 1 + items.length) % items.length;
        highlight();
    }
    else if(isEnter){
        if(SUG_FOCUS_INDEX >= 0 && items[SUG_FOCUS_INDEX]){
            e.preventDefault();
            items[SUG_FOCUS_INDEX].click();
        }
    }
    else if(isEscape){
        hideSuggestions();
    }
});


document.addEventListener('click', function(e){
  if(!suggestionContainer.contains(e.target)) hideSuggestions();
});

sugSearchInput.addEventListener('paste', function(e){
  var text = (e.clipboardData || window.clipboardData).getData('text');
  if(text && text.trim() && SUGGESTION_FILES){
    text = text.trim();
    for(var i=0;i<SUGGESTION_FILES.length;i++){
      if(SUGGESTION_FILES[i].Name.toLowerCase()===text.toLowerCase()){
        e.preventDefault();
        selectSuggestionFile(SUGGESTION_FILES[i]);
        break;
      }
    }
  }
});

function adjustDropdownPosition() {
  var chipsHeight = sugInputArea.offsetHeight;

  // Set margin to push dropdown upward
  suggestions.style.marginBottom = (chipsHeight) + ""px"";
  if(HEIGHT_ADJUSTMENT_CALLBACK) {
    HEIGHT_ADJUSTMENT_CALLBACK();
  }
}
function exportSuggestionSelected(){
  //output.style.display='block';
  //output.textContent=JSON.stringify(SUG_SELECTED,null,2);
  var exportList = SUG_SELECTED.map(function(f){ return f.Name; }).join("","");
  if (EXPORT_SELECTED_SUGGESTION_CALLBACK) {
    EXPORT_SELECTED_SUGGESTION_CALLBACK(exportList);
  }
}
function focusSuggestionInput() {
  if (sugSearchInput) sugSearchInput.focus();
}

//sugInputArea.addEventListener('dblclick', exportSuggestionSelected);
//renderChips();
    "))
        ' Local search skips files whose Key is already a chip, matches the name
        ' case-insensitively as a substring, and stops at 10 hits. An empty query shows no
        ' list.
        Return xScript.Value
    End Function

    ''' <summary>
    ''' The ids written here are the ones GetSuggestionSearchJS looks up when it runs, and the class
    ''' names are the ones both suggestion stylesheets target. Renaming any of them breaks the
    ''' pairing. The placeholder and loadImage values are written into the markup as given.
    ''' </summary>
    Public Shared Function GetSuggestionSearchHtml(ByVal placeholder As String, ByVal loadImage As String) As String
        ' Every failure inside the Try is handled the same way: it is logged and the method ends
        ' without a return value.
        Try
            ' StringBuilder assembles the fragment line by line, and ToString returns it as one
            ' string at the end.
            Dim sBuilder As New System.Text.StringBuilder()
            ' The outermost element is the one the script's document click handler tests with
            ' contains(). A click anywhere outside it hides the suggestion list.
            sBuilder.AppendLine("<div id=""suggestion-container"">")
            ' The chips the script creates are inserted into this div in front of the text input.
            ' The flex-wrap rule on .sug-input-area lets them wrap onto extra rows, which changes
            ' the height that adjustDropdownPosition measures.
            sBuilder.AppendLine("  <div class=""sug-input-area"" id=""sugInputArea"">")
            ' AppendFormat adds no line break; "..." is always appended to the placeholder.
            sBuilder.AppendFormat("    <input id=""sugSearchInput"" class=""sug-search-input"" placeholder=""{0}..."" autocomplete=""off"" tabindex=""1"" />", placeholder)
            ' Closes the input area.
            sBuilder.AppendLine("  </div>")
            ' An empty AppendLine writes only a line break, as a blank separator in the fragment.
            sBuilder.AppendLine("")
            ' The inline display:none matters to the script, which reads loader.style.display and
            ' treats "block" as a fetch already in progress. Only an inline style is visible
            ' through element.style, so this starting value must stay inline rather than move to
            ' the stylesheet.
            sBuilder.AppendLine("  <div id=""sug-loader"" style=""display: none;"">")
            ' loadImage becomes the spinner's src. The loader sits outside .sug-dropdown, so its
            ' absolute position is taken from the fixed #suggestion-container.
            sBuilder.AppendFormat("    <img src=""{0}"" />", loadImage)
            ' Closes the loader.
            sBuilder.AppendLine("  </div>")
            ' This wrapper's position:relative is the reference box for the absolutely positioned
            ' #suggestions list inside it.
            sBuilder.AppendLine("  <div class=""sug-dropdown"">")
            ' Starts hidden inline. showSuggestions sets display to block when it has at least one
            ' match, and hideSuggestions sets it back to none.
            sBuilder.AppendLine("    <div id=""suggestions"" class=""sug-list"" style=""display: none""></div>")
            ' Closes the dropdown wrapper.
            sBuilder.AppendLine("  </div>")
            ' Blank separator line, as above.
            sBuilder.AppendLine("")
            ' The output element is hidden by CSS and hidden again each time a file is selected.
            ' The script still needs it to exist, because selectSuggestionFile sets its style.
            sBuilder.AppendLine("  <pre id=""output""></pre>")
            ' Closes #suggestion-container.
            sBuilder.AppendLine("</div>")
            ' The fragment ends with a line break, because the last call is AppendLine.
            Return sBuilder.ToString()
        Catch ex As Exception
            ' On failure the exception is logged and Nothing is returned.
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other theme methods, this one checks the theme itself instead of relying on a
    ''' body.dark-theme prefix. Its rules are plain selectors with no theme class, so they only win
    ''' over the light chat-log rules when equal specificity is settled by order. That means this
    ''' CSS must be emitted after them.
    ''' </summary>
    Public Shared Function GetChatLogDarkCSS() As String
        ' In the light theme this returns an empty string, so callers can append it
        ' unconditionally.
        If Not Template.IS_DARK_THEME Then
            ' An empty string here means light mode adds nothing at all. That is why the rules
            ' below can be unprefixed without affecting the light theme.
            Return String.Empty
        End If
        ' Background and text colours come from Template at call time; the other colours are
        ' fixed and assume a dark background.
        Dim back As String = Modcommon.FromColor(Template.BACKGROUND_COLOR)
        ' Applied to html, body, pre and .msg_body, and to the text of subject and notification
        ' bands. This keeps message text matched to the page even where other rules set their own
        ' background.
        Dim fore As String = Modcommon.FromColor(Template.FORE_COLOR)
        ' As elsewhere, the XElement only carries the text, and the two Template colours are
        ' concatenated in before Add.
        Dim xCSS As System.Xml.Linq.XElement = <css/>
        ' The row backgrounds keep the light page's two-tone alternation: #greybk is fixed at
        ' #232323, while #whitebk takes the page background. The notify-light and notify-dark
        ' rules add one class to the band selector, so they beat the plain band text colour
        ' through specificity, not order. An inline background supplied by the API still beats
        ' every band rule here.
        xCSS.Add("
/* ============ chat log - dark theme ============ */
html, body{
background-color:" & back & ";
color:" & fore & ";
}
pre{
color:" & fore & ";
}
/* The alternating message rows. Same 2-step separation the light page uses,
   one step lifted off the page instead of one step down from white. */
#greybk{
background-color:#232323;
}
#whitebk{
background-color:" & back & ";
}
/* ---- names, times, message text ---- */
.nickname{
color:#9a9a9a;
}
.currentusernickname{
color:#4ba5ff;
}
.msg_time, .msg_timeorange, .msg_leftgc{
color:#8a8a8a;
}
.msg_timeorange{
color:#f98c01;
}
.msg_body{
color:" & fore & ";
}
.msg_signout, .showmore{
color:#4ba5ff;
}
.logfromname, .logfromnamea{
color:#4ba5ff;
}
/* the day separator keeps its orange - it reads on the dark ground as it is */
.datefont, .monthfont, .todaydatefont{
color:#b0b0b0;
}
.datebox{
background-color:#3a3a3a;
color:#c9c9c9;
}
/* The Report log's chat-window date pill (.logdaterow) - the chat window's own
   dark-theme pill colours. Same specificity as its light rule, so this wins by
   order. The View Log has no .logdaterow and is not touched. */
.logdaterow .datebox, .logdaterow .todaydatebox{
background-color:#2c313c;
}
.logdaterow .datefont, .logdaterow .monthfont, .logdaterow .todaydatefont{
color:#a8aebc;
}
.nameheader{
background-color:#2d2d2d;
color:#c9c9c9;
}
.dashedline{
border-top-color:#3a3a3a;
background-color:transparent;
}
/* ---- links ---- */
/* IE paints an unstyled link near-navy, which is unreadable here. The mention
   chip sets its own colour with !important and is not touched. */
a, a:visited, .file_link{
color:#4ba5ff;
}
.openfile span, .downloadfile span, .retryfile span{
color:#4ba5ff;
}
.openfile .fsep, .downloadfile .fsep, .retryfile .fsep{
color:#6f6f6f;
}
.previous_message span{
color:#9a9a9a;
}
/* ---- subject / notification bands ---- */
#subject, .subject{
background-color:#173247;
border-color:#24476a;
color:" & fore & ";
}
/* The plain notification band. Scoped away from notify-context on purpose:
   that card carries a colour the API supplied and must keep it. */
.notify_container:not(.notify-context) .notify{
background-color:#173247;
color:" & fore & ";
}
.notify_container:not(.notify-context) .notify .nickname{
color:" & fore & ";
}
/* ...unless the API gave the band a colour: that is an inline style, so it beats
   the band above and stays, and the light text then sits on a pale API colour.
   The Report log tags such a band notify-light / notify-dark by the colour's
   brightness (OM.Report ApiNotification) and the text follows the tag. One class
   stronger than the band rules. An unreadable colour gets no tag and keeps the
   dark band. The View Log card (notify-context) brings its own text colour. */
.notify_container:not(.notify-context) .notify.notify-light,
.notify_container:not(.notify-context) .notify.notify-light .nickname,
.notify_container:not(.notify-context) .notify.notify-light .msg_body{
color:#000000;
}
.notify_container:not(.notify-context) .notify.notify-light .msg_time{
color:#555555;
}
.notify_container:not(.notify-context) .notify.notify-light a,
.notify_container:not(.notify-context) .notify.notify-light a:visited{
color:#0066cc;
}
.notify_container:not(.notify-context) .notify.notify-dark,
.notify_container:not(.notify-context) .notify.notify-dark .nickname,
.notify_container:not(.notify-context) .notify.notify-dark .msg_body{
color:#ffffff;
}
.notify_container:not(.notify-context) .notify.notify-dark .msg_time{
color:#d9d9d9;
}
/* The announcement rows. n_primary is already white on blue, so it is left as
   it is - only the pale ones need a dark counterpart, or the body text sitting
   on them turns light-grey-on-pastel. */
#greybk.n_success, #whitebk.n_success, .n_success{
background-color:#1f2e22;
}
.n_info, #greybk.n_info, #whitebk.n_info{
background-color:#182b38;
}
.n_warning, #greybk.n_warning, #whitebk.n_warning{
background-color:#332e1c;
}
.n_danger, #greybk.n_danger, #whitebk.n_danger{
background-color:#332020;
}
.msg_request_main{
background-color:#332e1c;
border-color:#4a4636;
box-shadow:none;
color:" & fore & ";
}
/* ---- status line ---- */
.msg_alertstatus{
color:#9a9a9a;
}
.radius_box{
border-color:#4a4a4a;
}
.user-notification .radius_box{
background-color:#2a2a2a;
}
/* ---- reply / forward quote ---- */
.reply{
background-color:#2a2a2a;
}
.reply_name{
color:#5cb85c;
}
/* ---- markdown ---- */
.md-code{
background-color:rgba(190,190,190,0.18);
}
/* ---- important (""!!"") message ---- */
.msg_body.important-message{
background-color:#3a2020;
border-color:#6a3434;
border-left-color:#e23b3b;
}
/* ---- search hit ---- */
/* lime stays - it is the one marker that has to shout - but the text on it has
   to be forced back to black, since msg_body now hands down a light colour */
.highlighttext{
background-color:lime;
color:#000000;
}
/* ---- tables in a pasted message ---- */
.mtable td{
border-color:#3a3a3a;
}
")
        ' No "@S" replacement is done, because the chat log rules apply to the whole document
        ' rather than to a scope.
        Return xCSS.Value
    End Function

End Class
