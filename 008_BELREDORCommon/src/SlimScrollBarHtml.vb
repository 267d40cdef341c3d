' Builds two blocks of text for a hosting HTML page: a stylesheet for a slim scrollbar rail and
' thumb, and a client script that creates, places and drives those rails. The rail widths and the
' script's geometry numbers are taken from the same shared constants, so the drawn thickness
' matches what the script places rails by. ThumbColor picks the theme colour. GetCSS derives the
' hover, drag and translucent rail colours from it. GetJS puts JavaScript variable declarations
' holding the constants in front of a fixed script. The builders keep no state, and each one logs
' its own exceptions and returns an empty string.
Imports System.Drawing
Imports System.Globalization
Imports System.Xml.Linq

''' <summary>
''' <para>The thumb and rail CSS for the scrollers that hide the native bar and</para>
''' <para>the client script that drives them.</para>
''' <para>No markup here. A host page adds the CSS and the script and registers its</para>
''' <para>panes with the script. The geometry constants below are emitted into the</para>
''' <para>script, so the CSS and the page cannot drift apart.</para>
''' </summary>
''' <remarks></remarks>
Public Class SlimScrollBarHtml

    ' logical pixels, the same coordinate space as the events that position the thumb
    Public Const THUMB_WIDTH As Integer = 8
    ' narrow variant, for targets only read and, at most, nudged a few rows.
    Public Const THUMB_WIDTH_NARROW As Integer = 4

    ''' <summary>
    ''' The shortest thumb the script will draw along its axis, emitted as SLIM_MIN_H. A pane 400px
    ''' tall showing 400 of 40000px would get floor(396*400/40000) = 3, which is raised to 26 so the
    ''' thumb stays grabbable.
    ''' </summary>
    Public Const THUMB_MIN_HEIGHT As Integer = 26
    ''' <summary>
    ''' The track is the rail length minus twice this pad, and a track shorter than THUMB_MIN_HEIGHT
    ''' hides the bar. So a rail must be at least 26 + 2*2 = 30px long before any bar shows.
    ''' </summary>
    Public Const TOP_PAD As Integer = 2
    ' a vertical bar stays this far off the right edge, a horizontal one off the
    ' bottom edge. Public because the pages that track other floating chrome beside
    ' these bars - the mail foot panel - have to measure that chrome off the same
    ' number, or it drifts out and the bar's turn jumps it back off. The rail is
    ' drawn over the content, not into it, and it bleeds off whatever sits at the
    ' edge, so this visible gutter keeps it clear of that.
    Public Const RIGHT_GAP As Integer = 4

    ' resting translucency of the rail, as an alpha out of 255. The rail takes the
    ' thumb's colour at this alpha, which ties the theme-driven thumb colour to its track.
    Private Const RAIL_ALPHA As Integer = 55


#Region "public functions"

    ''' <summary>
    ''' <para>The thumb colour, driven by the active theme.</para>
    ''' <para>Dark themes use the shared scrollbar thumb colour (SCROLLBAR_SCROLL_COLOR),</para>
    ''' <para>falling back to a neutral mid-gray when that colour is empty or fully</para>
    ''' <para>transparent.</para>
    ''' <para>Light themes use a darkened mid/cool gray so the thumb reads against the</para>
    ''' <para>light rail, keeping its hover and drag ladder from receding into it.</para>
    ''' <para>A plain colour on purpose - the rail colour is derived from this exact</para>
    ''' <para>value, so the two can never drift apart.</para>
    ''' </summary>
    ''' <param name="forceLight">For content that renders on a fixed light surface, use the light colour whatever the theme.</param>
    ''' <remarks></remarks>
    Public Shared Function ThumbColor(Optional ByVal forceLight As Boolean = False) As System.Drawing.Color
        ' The dark branch is taken only when the theme flag is set and the caller has not forced
        ' light. GetCSS tests exactly the same condition, so its hover and drag colours always
        ' come from the same branch as this thumb colour.
        If (Template.IS_DARK_THEME = True AndAlso forceLight = False) Then
            Dim color As System.Drawing.Color = Template.SCROLLBAR_SCROLL_COLOR
            ' An empty colour, or one whose alpha is 0, falls back to opaque gray 104,104,104,
            ' which yields a rail of rgba(104,104,104,0.22). Any other theme colour is returned as
            ' is, including its alpha.
            Return If(color.IsEmpty = False AndAlso color.A <> 0, color, System.Drawing.Color.FromArgb(104, 104, 104))
        Else ' Light theme - Darkened Mid-Cool Gray
            ' The light thumb ignores the theme's scrollbar colour entirely, so on this branch the
            ' rail always comes out as rgba(195,200,206,0.22).
            Return System.Drawing.Color.FromArgb(195, 200, 206)
        End If
    End Function
    ''' <summary>
    ''' Adds the same amount to each RGB channel and clamps each one to 0..255, so a negative amount
    ''' would darken. FromArgb(r, g, b) makes the result opaque whatever alpha the input had. For
    ''' example, 104,104,104 shifted by 30 gives 134,134,134, and shifted by 55 gives 159,159,159.
    ''' </summary>
    Private Shared Function ShiftColor(ByVal c As System.Drawing.Color, ByVal amount As Integer) As System.Drawing.Color
        ' Each channel is clamped on its own, so a large shift can change the hue as well as the
        ' lightness: 200,100,50 shifted by 55 becomes 255,155,105 rather than a scaled copy.
        Dim r As Integer = Math.Max(0, Math.Min(255, c.R + amount))
        Dim g As Integer = Math.Max(0, Math.Min(255, c.G + amount))
        Dim b As Integer = Math.Max(0, Math.Min(255, c.B + amount))
        Return System.Drawing.Color.FromArgb(r, g, b)
    End Function
    ''' <summary>
    ''' Returns the stylesheet text. hideSelector is written straight in front of an opening brace.
    ''' hoverSelector is joined by a comma to the rail's own hover and drag selectors in one rule.
    ''' Neither is escaped or checked, so each must already be a valid CSS selector list. The class
    ''' names slim-rail, slim-thumb, on, dragging, narrow and horz are the ones the GetJS script
    ''' puts on its elements, so renaming one means changing both.
    ''' </summary>
    Public Shared Function GetCSS(ByVal hideSelector As String, ByVal hoverSelector As String, Optional ByVal forceLight As Boolean = False) As String
        Try
            ' Computed once and reused: the thumb background, both dark-theme shifts and the
            ' rail's RGB all come from this single value.
            Dim thumbNormal As Drawing.Color = ThumbColor(forceLight)
            Dim thumbHover As Drawing.Color
            Dim thumbDrag As Drawing.Color
            ' Dark themes lighten the thumb on hover and drag, relative to whatever colour the
            ' theme supplies. Light themes use two fixed grays, each darker than the 195,200,206
            ' thumb. Either way, the thumb moves further from its normal colour as interaction
            ' goes from hover to drag.
            If (Template.IS_DARK_THEME = True AndAlso forceLight = False) Then
                ' Lighten from whatever the normal colour is
                thumbHover = ShiftColor(thumbNormal, 30)
                ' Drag is shifted further than hover, so the three states stay distinct. A channel
                ' at 225 or above reaches 255 for both hover and drag, and there the two states
                ' look the same.
                thumbDrag = ShiftColor(thumbNormal, 55)
            Else
                ' Channel by channel, normal to hover to drag runs 195 to 167 to 139, 200 to 174
                ' to 147, and 206 to 182 to 156.
                thumbHover = System.Drawing.Color.FromArgb(167, 174, 182)
                thumbDrag = System.Drawing.Color.FromArgb(139, 147, 156)
            End If
            ' Modcommon.FromColor gives the text written after "background:" in the thumb rules.
            ' The rail does not use it, because it needs an alpha and is built below as rgba().
            Dim thumbNormalHex As String = Modcommon.FromColor(thumbNormal)
            Dim thumbHoverHex As String = Modcommon.FromColor(thumbHover)
            Dim thumbDragHex As String = Modcommon.FromColor(thumbDrag)
            ' The rail is the thumb's own RGB at alpha 55/255, formatted with two decimals in the
            ' invariant culture so the separator is always a period. A comma separator would add a
            ' fifth argument to rgba(). For the light thumb this gives rgba(195,200,206,0.22).
            Dim railHex As String = String.Format("rgba({0},{1},{2},{3})", thumbNormal.R, thumbNormal.G, thumbNormal.B, (RAIL_ALPHA / 255).ToString("0.00", CultureInfo.InvariantCulture))
            ' Used as the width of vertical rails and thumbs, and as the height of horizontal
            ' ones. The script writes lengths and positions inline, so only the thickness comes
            ' from the CSS.
            Dim SLIM_WIDTH_Text As String = THUMB_WIDTH.ToString
            ' Used for narrow bars in both orientations. The .slim-rail.narrow.horz rule is more
            ' specific than the plain horz rule, so a narrow horizontal bar ends up 4px high
            ' rather than 8px.
            Dim SLIM_WIDTH_NARROW_Text As String = THUMB_WIDTH_NARROW.ToString

            ' The XElement serves only as a text accumulator. Add appends each string as text
            ' content, and Value later returns all of it joined and unescaped, so the element name
            ' never reaches the output.
            Dim css As New XElement("css")
            css.Add(vbLf, "/*** Slim scrollbar ***/", vbLf, _
            "/* Only the bar is hidden - the element keeps scrolling natively, so the wheel,", vbLf, _
            "   the keyboard and every existing scrollTop call behave exactly as before.", vbLf, _
            "   Ignored below IE10, where the JS also declines to build a rail, so those", vbLf, _
            "   clients simply keep the native bar. */", vbLf, _
            hideSelector, _
            "{", vbLf, _
            "-ms-overflow-style: none;", vbLf, _
            "}", vbLf, _
            "/* The rail is a SIBLING of the scroller, never a child, or it would scroll away", vbLf, _
            "   with the content. Fixed, and placed from the scroller's own client rect, so no", vbLf, _
            "   containing block has to be assumed and every top: override lands for free. */", vbLf, _
            ".slim-rail{", vbLf, _
            "position: fixed;", vbLf, _
            "width: ", SLIM_WIDTH_Text, "px;", vbLf, _
            "border-radius: 9px;", vbLf, _
            "background: ", railHex, ";", vbLf, _
            "z-index: 11;", vbLf, _
            "display: none;", vbLf, _
            "opacity: 0;", vbLf, _
            "filter: alpha(opacity=0);", vbLf, _
            "-ms-transition: opacity .15s linear;", vbLf, _
            "transition: opacity .15s linear;", vbLf, _
            "}", vbLf, _
            ".slim-rail.on{", vbLf, _
            "display: block;", vbLf, _
            "}", vbLf, _
            "/* Auto-hide: fade in while the pointer is over the content or the rail, and", vbLf, _
            "   hold it up for the whole drag even after the pointer leaves. */", vbLf, _
            hoverSelector, ", .slim-rail.on:hover, .slim-rail.on.dragging{", vbLf, _
            "opacity: 1;", vbLf, _
            "filter: alpha(opacity=100);", vbLf, _
            "}", vbLf, _
            ".slim-thumb{", vbLf, _
            "position: absolute;", vbLf, _
            "left: 0px;", vbLf, _
            "width: ", SLIM_WIDTH_Text, "px;", vbLf, _
            "border-radius: 9px;", vbLf, _
            "background: ", thumbNormalHex, ";", vbLf, _
            "}", vbLf, _
            ".slim-rail:hover .slim-thumb{", vbLf, _
            "background: ", thumbHoverHex, ";", vbLf, _
            "}", vbLf, _
            ".slim-rail.dragging .slim-thumb{", vbLf, _
            "background: ", thumbDragHex, ";", vbLf, _
            "}", vbLf, _
            "/* Narrow variant - a target the host registered as narrow. Same rail, same", vbLf, _
            "   colours, same handlers, only thinner. The JS keeps the two in step: it places", vbLf, _
            "   a narrow rail from SLIM_WIDTH_NARROW, which is this same constant. */", vbLf, _
            ".slim-rail.narrow, .slim-rail.narrow .slim-thumb{", vbLf, _
            "width: ", SLIM_WIDTH_NARROW_Text, "px;", vbLf, _
            "}", vbLf, _
            "/* Horizontal variant - the same rail laid on its side, along the bottom of a", vbLf, _
            "   pane that also scrolls sideways. Its left, width and top are written inline by", vbLf, _
            "   the JS, and so are the thumb's left and width, so the only thing this rule has", vbLf, _
            "   to hand back is the thickness, which is the height once the bar is turned. */", vbLf, _
            ".slim-rail.horz, .slim-rail.horz .slim-thumb{", vbLf, _
            "height: ", SLIM_WIDTH_Text, "px;", vbLf, _
            "}", vbLf, _
            ".slim-rail.horz .slim-thumb{", vbLf, _
            "top: 0px;", vbLf, _
            "}", vbLf, _
            ".slim-rail.narrow.horz, .slim-rail.narrow.horz .slim-thumb{", vbLf, _
            "height: ", SLIM_WIDTH_NARROW_Text, "px;", vbLf, _
            "}", vbLf, _
            "/*** End Slim scrollbar ***/", vbLf)

            ' The returned text begins with a line feed and holds only the CSS, with none of the
            ' XML wrapping.
            Return css.Value
        Catch ex As Exception
            ' The exception is passed to Func.LogData under this method's name, and the caller
            ' receives an empty string rather than an exception, so callers must cope with an
            ' empty result.
            Func.LogData("SlimScrollBarHtml.GetCSS", ex)
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Returns five var declarations built from the class constants, followed by the fixed script
    ''' in the CDATA block. That script reads SLIM_TOP_PAD, SLIM_MIN_H, SLIM_WIDTH,
    ''' SLIM_WIDTH_NARROW and SLIM_RIGHT as globals, so they must come first, and renaming one here
    ''' means renaming it inside the block too. The script only toggles classes and writes inline
    ''' geometry. Visibility, fading, colours and thickness come from the GetCSS rules on the same
    ''' page.
    ''' </summary>
    Public Shared Function GetJS() As String
        Try
            ' SLIM_TOP_PAD offsets the thumb inside the rail: slimbarthumbtop returns 2 +
            ' round((track - thumbH) * position / max). With track 396, thumb 79, max 1600 and
            ' position 800, the thumb sits at 2 + round(158.5) = 161px. A drag subtracts the same
            ' pad before turning the offset back into a scroll position.
            Dim SLIM_TOP_PAD_Text As String = TOP_PAD.ToString
            ' In slimbarmeasure, the thumb length is floor(track * view / total), raised to
            ' SLIM_MIN_H and capped at the track. A 400px pane showing 400 of 2000px has track 396
            ' and a thumb of floor(396*400/2000) = 79.
            Dim SLIM_MIN_H_Text As String = THUMB_MIN_HEIGHT.ToString
            ' SLIM_WIDTH is the default per-target width t.w. It sets how far this rail sits in
            ' from the far edge, and, when this is the other bar of a pair, how much the partner
            ' rail gives up for the corner.
            Dim SLIM_WIDTH_Text As String = THUMB_WIDTH.ToString
            ' SLIM_WIDTH_NARROW is chosen when slimbarwatch gets narrow, directly or through a
            ' finder entry. The rail then also carries the narrow class, whose CSS width comes
            ' from the same THUMB_WIDTH_NARROW, so the JS inset and the drawn width agree.
            Dim SLIM_WIDTH_NARROW_Text As String = THUMB_WIDTH_NARROW.ToString
            ' SLIM_RIGHT places each rail its own width plus 4px inside the scroller's far edge:
            ' an 8px vertical rail starts 12px left of the right edge, and a 4px one starts 8px
            ' left. When a pane carries both bars and the other is showing, each rail is also
            ' shortened by 2*4 plus the other rail's width, which is 16px for two 8px bars,
            ' leaving the corner free.
            Dim SLIM_RIGHT_Text As String = RIGHT_GAP.ToString

            ' The same text-accumulator use as in GetCSS. The CDATA literal becomes an XCData
            ' node, so the script's <, > and && stay literal, and Value hands its content back
            ' verbatim.
            Dim js As New XElement("string")
            ' Inside the script, SLIM_TARGETS holds one record per element and axis, and
            ' slimbarwatch returns the existing record when asked twice. Every 400ms, slimbarpoll
            ' takes panes from SLIM_FINDER, drops records whose element has left the document, and
            ' re-appends rails that a markup rewrite detached. It calls slimbarmeasure only when
            ' one of the seven cached readings, k1 to k7, has changed. On each scroll,
            ' slimbarreplace first re-places other rails whose element moved, then slimbarsync
            ' writes this thumb's offset. Pressing the track pages by one view length, repeating
            ' every 60ms after a first 350ms pause.
            js.Add(vbLf, "var SLIM_TOP_PAD = ", SLIM_TOP_PAD_Text, ";", _
            vbLf, "var SLIM_MIN_H = ", SLIM_MIN_H_Text, ";", _
            vbLf, "var SLIM_WIDTH = ", SLIM_WIDTH_Text, ";", _
            vbLf, "var SLIM_WIDTH_NARROW = ", SLIM_WIDTH_NARROW_Text, ";", _
            vbLf, "var SLIM_RIGHT = ", SLIM_RIGHT_Text, ";", _
            vbLf, "                           ", _
            <![CDATA[
/* ---- Slim scrollbar ----------------------------------------------------
   A pill thumb on a 2px inset track, geometry from the VB constants above.

   The cost of a scroll event is one style write on one div. scrollHeight and
   clientHeight are NEVER read on the scroll path - they are cached, and only
   slimbarpoll() re-reads them, on the targets that are actually showing.

   A host drives it in one of two ways:
     SLIM_FINDER = function(){ return [el, ...] }   for panes that come and go
     slimbarwatchdocument()                         for a page that scrolls its body
     slimbarwatchdocument(document.documentElement) same, rail parked off the body

   A finder entry may also be {el: element, narrow: true} for a 4px bar instead
   of the usual 8px - for a side panel that is only read, never dragged far - or
   {el: element, axis: 'x'} for a horizontal bar along the pane's bottom edge.
   Listing a pane twice, once each way, gives it both.
------------------------------------------------------------------------ */
/* SLIM_TOP_PAD / SLIM_MIN_H / SLIM_WIDTH / SLIM_RIGHT are emitted above this
   block straight from the VB constants, so the JS and the CSS cannot drift. */
var SLIM_TARGETS = [];
var SLIM_DRAG = null;
var SLIM_REPEAT = null;
var SLIM_FINDER = null;
/* -ms-overflow-style is IE10+. Where it is missing the native bar cannot be
   hidden, so no rail is ever built and the page keeps the bar it always had.
   Feature detection, not a version number, so the document mode decides. */
var SLIM_OK = false;
try { SLIM_OK = (typeof document.documentElement.style.msOverflowStyle != 'undefined'); } catch (err) { }

/* 'x' is the horizontal bar and everything else - including the argument a
   one-axis host leaves off altogether - is the usual vertical one, so a pane
   carrying both keeps two separate targets that never match each other. */
function slimbaraxis(axis) {
  return axis === 'x' ? 'x' : 'y';
}

function slimbarfind(el, axis) {
  axis = slimbaraxis(axis);
  for (var i = 0; i < SLIM_TARGETS.length; i++) {
    if (SLIM_TARGETS[i].el === el && SLIM_TARGETS[i].axis === axis) return SLIM_TARGETS[i];
  }
  return null;
}

/* The same element's bar on the other axis, or null. Only used to keep the two
   out of each other's corner. */
function slimbarpair(t) {
  for (var i = 0; i < SLIM_TARGETS.length; i++) {
    var o = SLIM_TARGETS[i];
    if (o !== t && o.el === t.el && o.axis !== t.axis) return o;
  }
  return null;
}

/* The pointer offset this bar is dragged by - down the page for a vertical one,
   across it for a horizontal one. */
function slimbarpoint(e, t) {
  return t.axis == 'x' ? e.clientX : e.clientY;
}

/* el   = the scrolling element, or null for the document itself
   hostEl = where the rail is parked, defaulting to the scroller's parent (the body
     for the document). Pass document.documentElement on any page whose body is
     read back through innerHTML - the note editor saves document.body.innerHTML
     and the mail display copies it into the print browser, so a rail inside the
     body would be written into the saved note / the printout, and its per-scroll
     inline top would make the note's dirty check fire on every wheel notch.
   narrow = a 4px bar instead of 8px. The class carries the width in CSS and t.w
     carries it in JS, so the rail is still placed hard against the same gutter.
   axis = 'x' for the horizontal bar along the bottom edge, anything else for the
     usual vertical one down the right. */
function slimbarwatch(el, hostEl, narrow, axis) {
  if (!SLIM_OK) return null;
  axis = slimbaraxis(axis);
  var t = slimbarfind(el, axis);
  if (t) return t;
  var host = hostEl || (el ? el.parentNode : document.body);
  if (!host) return null;
  var rail = document.createElement('div');
  /* every later className write rebuilds from t.base, so the variant survives
     showing, hiding and dragging */
  var base = 'slim-rail' + (narrow ? ' narrow' : '') + (axis === 'x' ? ' horz' : '');
  rail.className = base;
  var thumb = document.createElement('div');
  thumb.className = 'slim-thumb';
  rail.appendChild(thumb);
  /* appended after the scroller so the CSS sibling hover works. The rail is
     fixed, so being inside a scrolling parent does not move it. */
  host.appendChild(rail);
  t = { el: el, host: host, rail: rail, thumb: thumb, base: base, axis: axis,
        w: (narrow ? SLIM_WIDTH_NARROW : SLIM_WIDTH),
        on: false, seen: true, track: 0, thumbH: 0, max: 0 };
  rail.slimtarget = t;
  SLIM_TARGETS.push(t);

  /* slimbarreplace carries every other rail along with the content this scroll just
     moved, slimbarsync then moves this target's own thumb - reads first, writes
     after, so the write never costs the read a re-layout. */
  var onscroll = function () { slimbarreplace(t); slimbarsync(t); };
  if (el) {
    if (el.addEventListener) el.addEventListener('scroll', onscroll, false);
    else if (el.attachEvent) el.attachEvent('onscroll', onscroll);
  } else {
    /* attachEvent, never document.onscroll, which the log viewer owns */
    if (window.addEventListener) window.addEventListener('scroll', onscroll, false);
    else if (document.attachEvent) document.attachEvent('onscroll', onscroll);
  }
  if (rail.addEventListener) rail.addEventListener('mousedown', slimbarmousedown, false);
  else if (rail.attachEvent) rail.attachEvent('onmousedown', slimbarmousedown);
  return t;
}

function slimbarwatchdocument(hostEl) {
  return slimbarwatch(null, hostEl);
}

/* ---- keep a wheel notch inside one pane ----
   IE has no overscroll-behavior, and it does not simply stop at a scroller's
   end: measured in the WebBrowser control, the notch that runs a list down to
   its last pixel ALSO scrolls the nearest scrolling ancestor a full notch, and
   every notch after that scrolls only the ancestor. Over a drop down that sits
   inside a scrolling form, that slides the form - and the open list with it -
   out from under the pointer while a name is being picked.

   So cancelling on the boundary is not enough; the notch has to be consumed
   before IE splits it. slimnochain(el) moves el.scrollTop itself, clamped to
   el, and cancels the event, so nothing at all reaches the ancestor. A pane
   with nothing to scroll is left alone - there is no chaining to stop and the
   form behind it should still take the wheel.

   The step is two rows, read off the first child so a list of any row height
   moves by whole rows, and capped at a page so a tall row cannot jump further
   than the box shows. The flag makes it safe to call from a poll - a
   SLIM_FINDER, say - which is where an element that only exists while a list is
   dropped down gets reached. */
function slimnochain(el) {
  if (!el || el.slimnochain) return;
  el.slimnochain = true;
  var trap = function (e) {
    e = e || window.event;
    var max = el.scrollHeight - el.clientHeight;
    if (max <= 0) return;
    var row = el.firstChild;
    while (row && row.nodeType != 1) row = row.nextSibling;
    var rh = (row && row.offsetHeight) ? row.offsetHeight : 20;
    var step = rh * 2;
    var page = el.clientHeight - rh;
    if (page > 0 && step > page) step = page;
    var d = e.wheelDelta;
    if (d === undefined || d === null) d = -e.deltaY;
    var top = el.scrollTop - (d > 0 ? step : -step);
    if (top < 0) top = 0;
    else if (top > max) top = max;
    el.scrollTop = top;
    if (e.preventDefault) e.preventDefault();
    e.returnValue = false;
    return false;
  };
  if (el.addEventListener) el.addEventListener('mousewheel', trap, false);
  else if (el.attachEvent) el.attachEvent('onmousewheel', trap);
}

/* ---- geometry, element or document, along the target's own axis ----
   Written once for both: "length" is a vertical bar's height and a horizontal
   one's width, "start" is its top or its left, and "edge" is the far side it
   hugs - the scroller's right for a vertical bar, its bottom for a horizontal
   one. Everything below this point works in those three terms only, so the two
   axes share the measuring, the paging, the dragging and the re-placing. */
function slimbarview(t) {
  if (t.axis == 'x') return t.el ? t.el.clientWidth : document.documentElement.clientWidth;
  return t.el ? t.el.clientHeight : document.documentElement.clientHeight;
}
function slimbartotal(t) {
  var de = document.documentElement;
  if (t.axis == 'x') {
    if (t.el) return t.el.scrollWidth;
    return Math.max(de.scrollWidth, document.body ? document.body.scrollWidth : 0);
  }
  if (t.el) return t.el.scrollHeight;
  return Math.max(de.scrollHeight, document.body ? document.body.scrollHeight : 0);
}
function slimbargettop(t) {
  if (t.axis == 'x') {
    if (t.el) return t.el.scrollLeft;
    return document.documentElement.scrollLeft || (document.body ? document.body.scrollLeft : 0);
  }
  if (t.el) return t.el.scrollTop;
  return document.documentElement.scrollTop || (document.body ? document.body.scrollTop : 0);
}
function slimbarsettop(t, value) {
  if (t.axis == 'x') {
    if (t.el) { t.el.scrollLeft = value; return; }
    document.documentElement.scrollLeft = value;
    if (document.body) document.body.scrollLeft = value;
    return;
  }
  if (t.el) { t.el.scrollTop = value; return; }
  document.documentElement.scrollTop = value;
  if (document.body) document.body.scrollTop = value;
}
function slimbarbox(t) {
  var de = document.documentElement;
  if (t.el) {
    var r = t.el.getBoundingClientRect();
    if (t.axis == 'x') return { start: r.left, length: r.right - r.left, edge: r.bottom };
    return { start: r.top, length: r.bottom - r.top, edge: r.right };
  }
  if (t.axis == 'x') return { start: 0, length: de.clientWidth, edge: de.clientHeight };
  return { start: 0, length: de.clientHeight, edge: de.clientWidth };
}

function slimbarshow(t, show) {
  if (t.on == show) return;
  t.on = show;
  t.rail.className = show ? t.base + ' on' : t.base;
}

/* The only code that touches layout. Never called from the scroll handler. */
function slimbarmeasure(t) {
  var viewLen = slimbarview(t);
  var totalLen = slimbartotal(t);
  var box = slimbarbox(t);
  var barLen = Math.round(box.length);
  /* A pane that scrolls both ways carries a bar on each axis, and left at full
     length the two would cross - the vertical thumb parking on the horizontal
     rail at the very bottom. Each gives up the strip the other needs, which is
     the dead corner square the native bars leave. Only while the other bar is
     actually showing: the poll carries its on/off state as a cache key, so this
     is re-measured when the other axis starts or stops overflowing. */
  var pair = slimbarpair(t);
  t.pairOn = !!(pair && pair.on);
  if (t.pairOn) barLen -= SLIM_RIGHT * 2 + (pair.w || SLIM_WIDTH);
  if (barLen <= 0) {
    slimbarshow(t, false);
    return;
  }
  /* kept so slimbarreplace() can tell a real move from a scroll that shifted nothing */
  t.railStart = Math.round(box.start);
  t.railEdge = Math.round(box.edge - SLIM_RIGHT - (t.w || SLIM_WIDTH));
  if (t.axis == 'x') {
    t.rail.style.left = t.railStart + 'px';
    t.rail.style.width = barLen + 'px';
    t.rail.style.top = t.railEdge + 'px';
  } else {
    t.rail.style.top = t.railStart + 'px';
    t.rail.style.height = barLen + 'px';
    t.rail.style.left = t.railEdge + 'px';
  }

  var track = barLen - SLIM_TOP_PAD * 2;
  if (totalLen <= viewLen + 1 || track < SLIM_MIN_H) {
    slimbarshow(t, false);
    return;
  }
  var thumbLen = Math.floor(track * viewLen / totalLen);
  if (thumbLen < SLIM_MIN_H) thumbLen = SLIM_MIN_H;
  if (thumbLen > track) thumbLen = track;
  t.track = track;
  t.thumbH = thumbLen;
  t.max = totalLen - viewLen;
  if (t.axis == 'x') t.thumb.style.width = thumbLen + 'px';
  else t.thumb.style.height = thumbLen + 'px';
  slimbarshow(t, true);
  slimbarsync(t);
}

/* Runs on every scroll event: one style write, no layout reads. */
function slimbarthumbtop(t) {
  if (!t.max) return SLIM_TOP_PAD;
  var ratio = slimbargettop(t) / t.max;
  if (ratio < 0) ratio = 0;
  else if (ratio > 1) ratio = 1;
  return SLIM_TOP_PAD + Math.round((t.track - t.thumbH) * ratio);
}

function slimbarsync(t) {
  if (!t.on || !t.max) return;
  if (t.axis == 'x') t.thumb.style.left = slimbarthumbtop(t) + 'px';
  else t.thumb.style.top = slimbarthumbtop(t) + 'px';
}

/* A rail is position:fixed and placed from its element's VIEWPORT rect, so the
   element moving under it strands the bar - and the move that matters is some
   ancestor scrolling. slimbarpoll cannot see that one: offsetTop, offsetHeight,
   offsetWidth, scrollHeight and clientHeight are all measured inside the scroller
   and none of them change when the scroller scrolls, so the cache hits and the
   rail is left behind for good. That is the workflow add screen's user-search drop
   down, whose page scrolls its own body, and equally the calendar / leave / task
   board lists that sit inside a scrolling pane.
   So every scroll re-places the OTHER targets' rails. It is one
   getBoundingClientRect per showing target, and scrolling on its own does not dirty
   layout, so that reads geometry the engine already has rather than forcing a
   re-layout - which is why this may sit on the scroll path when slimbarmeasure may
   not. To keep it that way it runs BEFORE slimbarsync's style write, and it measures
   every target before it moves any of them, so one rail's new top can never be what
   invalidates the next one's read. Nothing at all is written on the usual scroll,
   where the pane that moved is the one that scrolled and the rest sat still. */
function slimbarreplace(except) {
  try {
    var moved = null, i, t, box, start, edge;
    for (i = 0; i < SLIM_TARGETS.length; i++) {
      t = SLIM_TARGETS[i];
      /* the document's own rail is placed at the viewport and never moves */
      if (t === except || !t.el || !t.on) continue;
      box = slimbarbox(t);
      start = Math.round(box.start);
      edge = Math.round(box.edge - SLIM_RIGHT - (t.w || SLIM_WIDTH));
      if (start == t.railStart && edge == t.railEdge) continue;
      t.railStart = start;
      t.railEdge = edge;
      if (!moved) moved = [];
      moved.push(t);
    }
    if (!moved) return;
    for (i = 0; i < moved.length; i++) {
      t = moved[i];
      if (t.axis == 'x') {
        t.rail.style.left = t.railStart + 'px';
        t.rail.style.top = t.railEdge + 'px';
      } else {
        t.rail.style.top = t.railStart + 'px';
        t.rail.style.left = t.railEdge + 'px';
      }
    }
  } catch (err) {
  }
}

/* A host that rebuilds its markup by round-tripping innerHTML (msg + body.innerHTML)
   serialises the rail into the new string, so the re-parse leaves a dead copy behind:
   it keeps the inline left/top/height it had at that moment, no measure ever touches
   it again, and it stops following the window - a bar stranded mid-page after a
   resize. A live rail carries a .slimtarget expando, which does not survive
   serialisation, so anything wearing the class without one is a ghost.
   Only called on the tick that actually found the markup rewritten. */
function slimbardropghostrails() {
  var all = null;
  try { all = document.getElementsByClassName('slim-rail'); } catch (err) { return; }
  if (!all || all.length <= SLIM_TARGETS.length) return;
  for (var i = all.length - 1; i >= 0; i--) {     /* live collection - walk backwards */
    var el = all[i];
    if (!el || el.slimtarget) continue;
    if (el.parentNode) el.parentNode.removeChild(el);
  }
}

/* True while el still hangs off this document, however far up it was cut loose. */
function slimbarattached(el) {
  while (el && el != document) el = el.parentNode;
  return !!el;
}

/* Picks up new targets, drops closed ones and re-measures only when a target's
   own geometry actually moved - a new message, an image that finished loading,
   a resize or a tab switch. Otherwise it returns after a handful of reads. */
function slimbarpoll() {
  if (!SLIM_OK) return;
  try {
    var i, t, rewrote = false;
    for (i = 0; i < SLIM_TARGETS.length; i++) SLIM_TARGETS[i].seen = false;
    if (SLIM_FINDER) {
      var found = SLIM_FINDER();
      if (found) {
        for (i = 0; i < found.length; i++) {
          var f = found[i];
          if (!f) continue;
          /* a bare element, or {el: element, narrow: true} for the 4px variant
             and {el: element, axis: 'x'} for the horizontal one */
          t = f.nodeType ? slimbarwatch(f) : slimbarwatch(f.el, f.host, f.narrow, f.axis);
          if (t) t.seen = true;
        }
      }
    }
    for (i = SLIM_TARGETS.length - 1; i >= 0; i--) {
      t = SLIM_TARGETS[i];
      if (t.el && !slimbarattached(t.el)) {    /* the pane was closed */
        if (t.rail.parentNode) t.rail.parentNode.removeChild(t.rail);
        SLIM_TARGETS.splice(i, 1);
        continue;
      }
      if (!t.rail.parentNode) {
        /* the host rewrote its markup - the log viewer replaces the whole body
           on every search. Re-append the same node so its handlers survive. */
        var rehost = t.host || (t.el ? t.el.parentNode : document.body);
        if (!rehost) continue;
        rehost.appendChild(t.rail);
        t.k1 = t.k2 = t.k3 = t.k4 = t.k5 = t.k6 = t.k7 = -1;
        rewrote = true;
      }
      /* IE empties the nodes it drops when innerHTML is replaced, so the rail can
         come back without its thumb - a track with no handle, which is what the log
         viewer showed after "load more". Put the handle back and force a re-measure
         to size it again. */
      if (!t.thumb || t.thumb.parentNode != t.rail) {
        if (!t.thumb) t.thumb = document.createElement('div');
        t.thumb.className = 'slim-thumb';
        t.rail.appendChild(t.thumb);
        t.k1 = t.k2 = t.k3 = t.k4 = t.k5 = t.k6 = t.k7 = -1;
      }
      if (SLIM_FINDER && !t.seen) {            /* hidden pane, nothing to read */
        slimbarshow(t, false);
        /* Drop the measurement cache with it. A pane that is hidden and shown again
           unchanged - toggleeventdisplay() on the event window, switching chat tabs
           and back - comes back with exactly the keys it left with, so without this
           the cache hit below skips slimbarmeasure() and the bar never turns back on. */
        t.k1 = t.k2 = t.k3 = t.k4 = t.k5 = t.k6 = t.k7 = -1;
        continue;
      }
      var total = slimbartotal(t), view = slimbarview(t);
      var a, b, c, d, p;
      /* d is the rail's own viewport start. offsetTop is measured from the
         offsetParent, so a drop down parked in a position:relative <li> keeps the
         same offsetTop however far the page around it moves - without d a rail
         that drifted off its element would never be re-placed. */
      if (t.el) { a = t.el.offsetTop; b = t.el.offsetHeight; c = t.el.offsetWidth; d = Math.round(slimbarbox(t).start); }
      else { a = 0; b = document.documentElement.clientHeight; c = document.documentElement.clientWidth; d = 0; }
      /* the other axis turning its bar on or off shortens this one out of the
         corner, and none of the reads above would notice that on their own */
      var pr = slimbarpair(t);
      p = (pr && pr.on) ? 1 : 0;
      if (total == t.k1 && view == t.k2 && a == t.k3 && b == t.k4 && c == t.k5 && d == t.k6 && p == t.k7) continue;
      t.k1 = total; t.k2 = view; t.k3 = a; t.k4 = b; t.k5 = c; t.k6 = d; t.k7 = p;
      slimbarmeasure(t);
    }
    if (rewrote) slimbardropghostrails();
  } catch (err) {
  }
}

function slimbartargetfrom(el) {
  while (el && el != document) {
    if (el.slimtarget) return el.slimtarget;
    el = el.parentNode;
  }
  return null;
}

function slimbarmousedown(e) {
  e = e || window.event;
  slimbarstoprepeat();
  var node = e.target || e.srcElement;
  var t = slimbartargetfrom(node);
  if (!t || !t.on) return;
  if (node == t.thumb) {
    SLIM_DRAG = { t: t, startY: slimbarpoint(e, t), startTop: slimbarthumbtop(t) };
    t.rail.className = t.base + ' on dragging';
    if (e.preventDefault) e.preventDefault();
    e.returnValue = false;
    return false;
  }
  /* a click on the track pages towards the click and keeps paging while the
     button is held, stopping when the thumb reaches the pointer - the native
     bar's behaviour. */
  var box = t.rail.getBoundingClientRect ? t.rail.getBoundingClientRect() : null;
  var y = box ? (slimbarpoint(e, t) - (t.axis == 'x' ? box.left : box.top)) : 0;
  var thumbTop = slimbarthumbtop(t);
  SLIM_REPEAT = { t: t, y: y, dir: (y < thumbTop ? -1 : 1), first: true, timer: null };
  slimbarpagestep();
  if (e.preventDefault) e.preventDefault();
  e.returnValue = false;
  return false;
}

function slimbarstoprepeat() {
  if (!SLIM_REPEAT) return;
  if (SLIM_REPEAT.timer) clearTimeout(SLIM_REPEAT.timer);
  SLIM_REPEAT = null;
}

function slimbarpagestep() {
  var r = SLIM_REPEAT;
  if (!r) return;
  var t = r.t;
  if (!t.on) { slimbarstoprepeat(); return; }
  /* computed, not read back off the thumb: the style is only refreshed when the
     scroll event round-trips, which has not happened yet on the first step */
  var thumbTop = slimbarthumbtop(t);
  /* the thumb has arrived under the pointer - stop, like the native bar */
  if (r.dir < 0 ? (r.y >= thumbTop) : (r.y <= thumbTop + t.thumbH)) {
    slimbarstoprepeat();
    return;
  }
  var before = slimbargettop(t);
  var to = before + r.dir * slimbarview(t);
  if (to < 0) to = 0;
  else if (to > t.max) to = t.max;
  if (to == before) {                    /* already at the end, nothing to do */
    slimbarstoprepeat();
    return;
  }
  slimbarsettop(t, to);
  slimbarsync(t);
  r.timer = setTimeout(slimbarpagestep, r.first ? 350 : 60);
  r.first = false;
}

function slimbarmousemove(e) {
  if (!SLIM_DRAG) return;
  e = e || window.event;
  /* The mouseup is lost whenever the pointer leaves the control mid-drag - it
     lands on another window, so this document never sees it and the drag would
     stay live, scrolling on plain mouse-over afterwards. If no button is down
     any more, the drag is over. */
  if (typeof e.buttons == 'number' && e.buttons === 0) {
    slimbarmouseup();
    return;
  }
  var t = SLIM_DRAG.t;
  var span = t.track - t.thumbH;
  if (span <= 0) return;
  var top = SLIM_DRAG.startTop + (slimbarpoint(e, t) - SLIM_DRAG.startY) - SLIM_TOP_PAD;
  if (top < 0) top = 0;
  else if (top > span) top = span;
  slimbarsettop(t, (top / span) * t.max);
}

function slimbarmouseup() {
  slimbarstoprepeat();
  if (!SLIM_DRAG) return;
  SLIM_DRAG.t.rail.className = SLIM_DRAG.t.base + ' on';
  SLIM_DRAG = null;
}

/* attachEvent, not document.onmousemove, so nothing already wired is replaced */
if (document.addEventListener) {
  document.addEventListener('mousemove', slimbarmousemove, false);
  document.addEventListener('mouseup', slimbarmouseup, false);
} else if (document.attachEvent) {
  document.attachEvent('onmousemove', slimbarmousemove);
  document.attachEvent('onmouseup', slimbarmouseup);
}
/* alt-tabbing away mid-drag is the other way the mouseup goes missing */
if (window.addEventListener) window.addEventListener('blur', slimbarmouseup, false);
else if (window.attachEvent) window.attachEvent('onblur', slimbarmouseup);
if (SLIM_OK) setInterval(slimbarpoll, 400);
/* ---- End slim scrollbar ---- */
]]>)
            ' A drag ends on document mouseup, on window blur, or on a mousemove whose buttons
            ' value is 0, so a release outside the control cannot leave the thumb following the
            ' pointer. Track paging stops once the thumb reaches the pressed point or the clamped
            ' target equals the current position. slimnochain moves a list by two rows of its
            ' first element child per wheel notch, capped at clientHeight minus one row, then
            ' cancels the notch. For example, 18px rows in a 30px box give 36, capped to 12.
            Return js.Value
        Catch ex As Exception
            ' Mirrors GetCSS: the exception is logged under this method's name and an empty string
            ' is returned instead of throwing.
            Func.LogData("SlimScrollBarHtml.GetJS", ex)
            Return String.Empty
        End Try
    End Function
#End Region

End Class
