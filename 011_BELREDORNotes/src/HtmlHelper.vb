Imports BELREDOR.Common
Imports System.Text.RegularExpressions

Public Class HtmlHelper
    Public Shared Function GetStyles() As String
        GetStyles = GetMainStyles()
    End Function
    Public Shared Function GetEditStyles() As String
        GetEditStyles = <style>
*, *:before, *:after {
box-sizing: border-box;
}
html, body {
max-width: 100%;
}
html{
overflow-y: auto;
overflow-x: hidden;
}
body {
background: <%= FromColor(Template.CHAT_BG_COLOR) %>;
FONT-FAMILY: Segoe UI;
font-size: 10pt;
color: <%= FromColor(Template.CHAT_NAME_HEADER) %>;
padding: 10px;
margin:0px;
}
pre, p{
FONT-FAMILY: Segoe UI;
font-size: 10pt;
margin:0px;
padding:0px;
word-wrap:break-word;
white-space:pre-wrap;
}
a{
text-decoration:none;
}
</style>.Value & GetCommonThemeCSS()
    End Function
    Public Shared Function GetStickyStyles() As String
        GetStickyStyles = <style>
body {
color: black;
}
</style>.Value
    End Function
    Public Shared Function GetThemeCss() As String
        GetThemeCss = <style>
body {
background: <%= FromColor(Template.BACKGROUND_COLOR) %>;
color: <%= FromColor(Template.CHAT_NAME_HEADER) %>;
}

</style>.Value
    End Function

    Public Shared Function GetHistoryThemeCss() As String
        GetHistoryThemeCss = <style>
body {
background: <%= FromColor(Template.BACKGROUND_COLOR) %>;
color: <%= FromColor(Template.CHAT_NAME_HEADER) %>;
}
a{
color:<%= FromColor(Template.LINK_FORE_COLOR) %>;
}
.notes-top{
background-color:<%= FromColor(Template.HEADER_COLOR2) %>;
}
.notes-details{
background-color:<%= FromColor(Template.DETAIL_BG_COLOR) %>;
}
.notes-history{
background-color:<%= FromColor(Template.DETAIL_BG_COLOR2) %>;
}
.notes-row {
border-bottom:solid 1px <%= FromColor(Template.DETAIL_SEP_COLOR) %>;
background-color:<%= FromColor(Template.DETAIL_BG_COLOR2) %>;
}
.notes-row:hover {
background-color:<%= FromColor(Template.DETAIL_SELECTION_COLOR) %>;
}
.notes-row.active{
background-color:<%= FromColor(Template.DETAIL_SELECTION_COLOR) %>;
}
.notes-time{
color: <%= FromColor(Template.FORE_COLOR) %>;
}
.notes-title {
color: <%= FromColor(Template.FORE_COLOR) %>;
}
.notes-name{
color:<%= FromColor(Template.DETAIL_FORE_COLOR) %>;
}
.notes-d-subject{
border-bottom:1px solid <%= FromColor(Template.DETAIL_SEP_COLOR2) %>;
}
</style>.Value
    End Function
    Public Shared Function GetMainStyles() As String
        GetMainStyles = <style>
*, *:before, *:after {
box-sizing: border-box;
}
html, body {
max-width: 100%;
overflow-x: hidden;
  /*line-height: 100% ;*/
}
body {
background: <%= FromColor(Template.BACKGROUND_COLOR) %>;
FONT-FAMILY: Segoe UI;
font-size: 10pt;
color: <%= FromColor(Template.CHAT_NAME_HEADER) %>;
padding: 10px;
overflow-y: auto;
overflow-x: hidden;
margin:0px;
}
a{
color:<%= FromColor(Template.LINK_FORE_COLOR) %>;
 cursor:pointer;
}
.notes-top{
padding:7px;
vertical-align:middle;
position:fixed;
left:0px;
right:0px;
top:0px;
background-color:<%= FromColor(Template.HEADER_COLOR2) %>;
height:33px;
}
.notes-reivsion{
float:left;
padding-top:3px;
}
.notes-arrow-back{
float:left;
padding:3px 10px 0px 0px;
cursor:pointer;
}
.notes-details{
position:fixed;
left:0px;
top:33px;
right:200px;
bottom:0px;
overflow-y:auto;
padding:7px;
background-color:<%= FromColor(Template.DETAIL_BG_COLOR) %>;
white-space: pre;
}
.notes-history{
position:fixed;
background-color:<%= FromColor(Template.DETAIL_BG_COLOR2) %>;
right:0px;
bottom:0px;
top:33px;
width:200px;
overflow-y:auto;
}
.notes-row {
padding:5px;
float:left;
clear:both;
width:100%;
overflow:hidden;
cursor:pointer;
border-bottom:solid 1px <%= FromColor(Template.DETAIL_SEP_COLOR) %>;
background-color:<%= FromColor(Template.DETAIL_BG_COLOR2) %>;
}
.notes-row:hover {
background-color:<%= FromColor(Template.DETAIL_SELECTION_COLOR) %>;
}
.notes-row.active{
background-color:<%= FromColor(Template.DETAIL_SELECTION_COLOR) %>;
}
.notes-row.active .notes-title,.notes-row.active .notes-time{
/*color:white;*/  
}
.notes-row.active .notes-name{
/*color:#ebebeb;*/
}
.notes-time{
float:left;
width:100%;
color: <%= FromColor(Template.FORE_COLOR) %>;
}
.notes-title {
color: <%= FromColor(Template.FORE_COLOR) %>;
FONT-FAMILY: Segoe UI;
font-size: 10pt;
float: left;
white-space: nowrap;
overflow: hidden;
text-overflow: ellipsis;
width: 100%;
display:none;
}
.notes-name{
font-style:italic;
font-size:11px;
color:<%= FromColor(Template.DETAIL_FORE_COLOR) %>;
}
.notes-desc{
display:none;
}
.notes-d-subject{
font-size:15px;
border-bottom:1px solid <%= FromColor(Template.DETAIL_SEP_COLOR2) %>;
padding:5px 0px 10px 0px;
height:36px;
}
.notes-d-desc {
padding:10px 0px;
}
.notes-back{
display:inline;
cursor:pointer;
position: fixed;
right: 10px;
top: 14px;
z-index: 1000;
}
.notes-back img{
/*vertical-align:text-top;
cursor:pointer;
margin-bottom:-2px;
margin-left: 10px;*/
}
.notes-head-title{
font-size:17px;
text-align:right;
float:left;
padding-right:10px;
}
.notes-not-found {
color:grey;
font-size: 15px;
padding-left:10px;
vertical-align:middle;
}
.page-load{
position:absolute;
left:50%;
top:50%;
transform: translate(-50%, -50%);
}
.current{
font-weight:bold;
}
  </style>.Value
    End Function
    Public Shared Function GetButtonStyles() As String
        GetButtonStyles = <style>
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
}
.btn-success:active, .btn-success.active{
background-color: #218838;
background-image: none;
border-color: #1e7e34;
}
  </style>.Value
    End Function
    Public Shared Function GetNoteSlimScrollBarCSS() As String
        Dim caret_width = 16
        Dim html = SlimScrollBarHtml.GetCSS("html", "body:hover ~ .slim-rail.on", False)
        Return html & vbCrLf & String.Format("body{{padding-right:{0}px;}}", caret_width)
    End Function
    Public Shared Function GetNoteSlimScrollBarJS() As String
        Try
            Dim coding = <string><![CDATA[
/* The note scrolls the document itself, so there are no panes to find.
   The rail is parked on <html>, NEVER inside <body>: the note is saved from
   document.body.innerHTML (frmAddNote) and the undo stack in GetSearchTextJS
   snapshots the same string, so a rail in the body would be written into the
   note, and the inline top it rewrites on every wheel notch would make the
   dirty check fire constantly. */
(function () {
  function slimbarnotestart() {
    if (document.documentElement && document.body) {
      slimbarwatchdocument(document.documentElement);
      slimbarpoll();
      return;
    }
    setTimeout(slimbarnotestart, 50);
  }
  slimbarnotestart();
})();
]]></string>
            Dim html = coding.Value
            GetNoteSlimScrollBarJS = SlimScrollBarHtml.GetJS & vbCrLf & html
        Catch ex As Exception
            LogData("GetNoteSlimScrollBarJS", ex)
            GetNoteSlimScrollBarJS = String.Empty
        End Try
    End Function

    Public Shared Function GetStickyNoteSlimScrollBarCSS() As String
        Dim content = 12
        Dim html = SlimScrollBarHtml.GetCSS("html", "body:hover ~ .slim-rail.on", True)
        Return html & vbCrLf & String.Format("body{{padding-right:{0}px;}}", content)
    End Function
    Public Shared Function GetStickyNoteSlimScrollBarJS() As String
        Try
            Dim coding = <string><![CDATA[
(function () {
  function slimbarstickystart() {
    if (document.documentElement && document.body) {
      slimbarwatch(null, document.documentElement, true);
      slimbarpoll();
      return;
    }
    setTimeout(slimbarstickystart, 50);
  }
  slimbarstickystart();
})();
]]></string>
            Dim html = coding.Value
            GetStickyNoteSlimScrollBarJS = SlimScrollBarHtml.GetJS & vbCrLf & html
        Catch ex As Exception
            LogData("GetStickyNoteSlimScrollBarJS", ex)
            GetStickyNoteSlimScrollBarJS = String.Empty
        End Try
    End Function

    Public Shared Function GetNotesHistorySlimScrollBarCSS() As String
        Dim caret_width = 16
        Dim narrow_width = 12
        Dim html = SlimScrollBarHtml.GetCSS(".notes-details, .notes-history", ".notes-details:hover ~ .slim-rail.on:not(.narrow), .notes-history:hover ~ .slim-rail.on.narrow", False)
        Dim codingdetails = <css>
.notes-details{{border-right:{0}px solid transparent;border-bottom:{0}px solid transparent;}}
.notes-history{{padding-right:{1}px;}}
</css>
        Dim codinghis = codingdetails.Value
        Return html & vbCrLf & String.Format(codinghis, caret_width, narrow_width)
    End Function
    Public Shared Function GetNotesHistorySlimScrollBarJS() As String
        Try
            Dim coding = <string><![CDATA[
/* Both panes are resolved by the NATIVE getElementsByClassName - never the page's
   own helper, which is a regex over every element in the document. The list is
   rebuilt whenever a revision is loaded, so the finder runs off the live nodes. */
(function () {
  function slimbarpane(cls) {
    if (!document.getElementsByClassName) return null;
    var els = document.getElementsByClassName(cls);
    for (var i = 0; i < els.length; i++) {
      if (els[i].offsetHeight > 0) return els[i];
    }
    return null;
  }
  window.SLIM_FINDER = function () {
    var out = [];
    var d = slimbarpane('notes-details');
    if (d) {
      /*the revision text is white-space:pre, so it runs off the side as well as
        down - listed on both axes, and each rail hides itself on the tick its own
        axis has nothing to scroll*/
      out.push(d);
      out.push({ el: d, axis: 'x' });
    }
    var h = slimbarpane('notes-history');
    if (h) out.push({ el: h, narrow: true });
    return out;
  };
  function slimbarhistorystart() {
    if (document.body) {
      slimbarpoll();
      return;
    }
    setTimeout(slimbarhistorystart, 50);
  }
  slimbarhistorystart();
})();
]]></string>
            Dim html = coding.Value
            GetNotesHistorySlimScrollBarJS = SlimScrollBarHtml.GetJS & vbCrLf & html
        Catch ex As Exception
            LogData("GetNotesHistorySlimScrollBarJS", ex)
            GetNotesHistorySlimScrollBarJS = String.Empty
        End Try
    End Function
    Public Shared Function GetSearchTextJS()
        Dim coding = <string>
                         var copynote =[];
                         <![CDATA[
/* You may edit the following variables */
var find_root_node = null; // "dvcontainer";  //null; // Leave as null to search entire doc or put id of div to search (ex: 'content'). Ver 5.0a - 7/18/2014
/* Do not edit the variables below this line */

// Simple drag object to hold all the variables for dragging
var drag = {mousex:0,mousey:0,tempx:'',tempy:'',isdrag:false, drag_obj:null, drag_obj_x:0, drag_obj_y:0};

var find_timer = 0;  // used for timer to move window in IE when scrolling

// Create highlights array to hold each new span element
var highlights = [];

// Which find are wecurrently highlighting
var find_pointer = -1; 
//var prev_find_pointer = -1;
var prev_highlights_length = -1;
var find_text = ''; // Global variable of searched for text

var found_highlight_rule = 0; // whether there is a highlight css rule
var found_selected_rule = 0; // whether there is a selected css rule
var enable_scroll=null;
var disable_scroll=null;

document.onmousedown = MouseDown;
document.onmousemove = MouseMove;
document.onmouseup = MouseUp;
document.onkeypress = KeyPress;

document.ontouchstart = MouseDown;
document.ontouchmove = MouseMove;
document.ontouchend = MouseUp;


function highlight(word, node)
{

	if (!node)
		node = document.body;
	
	var re = new RegExp(word.replace(/[.*+?^${}()|[\]\\]/g, '\\$&'), "i"); // regular expression of the search term
	
	for (node=node.firstChild; node; node=node.nextSibling)
	{	

		if (node.nodeType == 3) // text node
		{
       
			var n = node;
			//console.log(n.nodeValue);
			var match_pos = 0;
			//for (match_pos; match_pos > -1; n=after)
			{	
                
				//match_pos = n.nodeValue.search(re);
				match_pos = n.nodeValue.toLowerCase().indexOf(word.toLowerCase());
				 
				if (match_pos > -1) // if we found a match
				{
             
					var before = n.nodeValue.substr(0, match_pos); // split into a part before the match
                 
					var middle = n.nodeValue.substr(match_pos, word.length); // the matched word to preserve case
                      
					//var after = n.splitText(match_pos+word.length);		
					var after = document.createTextNode(n.nodeValue.substr(match_pos+word.length)); // and the part after the match	
                   
					var highlight_span = document.createElement("span"); // create a span in the middle
                      
			        if (found_highlight_rule == 1)
						highlight_span.className = "highlight";
					else 
						highlight_span.style.backgroundColor = "yellow";	
			      
					highlight_span.appendChild(document.createTextNode(middle)); // insert word as textNode in new span
					n.nodeValue = before; // Turn node data into before
					n.parentNode.insertBefore(after, n.nextSibling); // insert after
		            n.parentNode.insertBefore(highlight_span, n.nextSibling); // insert new span
		           	highlights.push(highlight_span); // add new span to highlights array
		           	highlight_span.id = "highlight_span"+highlights.length;
					node=node.nextSibling; // Advance to next node or we get stuck in a loop because we created a span (child)
				}
			}
		}
		else // if not text node then it must be another element
		{
             
			// nodeType 1 = element
			if (node.nodeType == 1 && node.nodeName.match(/textarea/i) && !getStyle(node, "display").match(/none/i)) 
         
				textarea2pre(node);
			else
			{
         
			if (node.nodeType == 1 && !getStyle(node, "visibility").match(/hidden/i)) // Dont search in hidden elements
			if (node.nodeType == 1 && !getStyle(node, "display").match(/none/i)) // Dont search in display:none elements
			highlight(word, node);
			}
		}
	}
} // end function highlight(word, node)

function setprevhighlightslength(){
	  prev_highlights_length = highlights.length;
    if (prev_highlights_length ==0) prev_highlights_length=-1;
    //prev_find_pointer = find_pointer;
}
function resetprevhighlightslength(){
	  prev_highlights_length = -1;
    //prev_find_pointer = -1;
}
function isequalprevhighlightslength(){
	  if(prev_highlights_length == highlights.length){
      return 1;
    }else{
      if(prev_highlights_length == -1 && highlights.length ==0){
        return 1;
      }else{
        return 0;
      }
    }
}
function changeltrdirection(){
document.body.style.direction = 'ltr';
}
function changertldirection(){
document.body.style.direction = 'rtl';
}
function changebodycolor(color)
{
document.body.style.backgroundColor = color;
}
function locktext(lock)
{
var x = document.getElementsByTagName("BODY")[0]; 
  if (lock=='on'){
    x.setAttribute('contenteditable', true);
  }else{
    x.setAttribute('contenteditable', false);
  }
}
function unhighlight()
{
	for (var i = 0; i < highlights.length; i++)
	{
		var the_text_node = highlights[i].firstChild; // firstChild is the textnode in the highlighted span
		var parent_node = highlights[i].parentNode; // the parent element of the highlighted span
		
		// First replace each span with its text node nodeValue
		if (highlights[i].parentNode)
		{
			highlights[i].parentNode.replaceChild(the_text_node, highlights[i]);
			if (i == find_pointer) selectElementContents(the_text_node); // ver 5.1 - 10/17/2014 - select current find
			parent_node.normalize(); // The normalize() method removes empty Text nodes, and joins adjacent Text nodes in an element
			normalize(parent_node);	// Ver 5.2 - 3/10/2015 - normalize() is incorrect in IE. It will combine text nodes but may leave empty text nodes. So added normalize(node) function below		
		}
	}
	// Now reset highlights array
  if (highlights.length > 0){
	  highlights = [];
	  find_pointer = -1; // ver 5.1 - 10/17/2014
    if (document.getSelection) document.getSelection().removeAllRanges();
  }
} // end function unhighlight()


function normalize(node) {
//http://stackoverflow.com/questions/22337498/why-does-ie11-handle-node-normalize-incorrectly-for-the-minus-symbol
  if (!node) { return; }
  if (node.nodeType == 3) {
    while (node.nextSibling && node.nextSibling.nodeType == 3) {
      node.nodeValue += node.nextSibling.nodeValue;
      node.parentNode.removeChild(node.nextSibling);
    }
  } else {
    normalize(node.firstChild);
  }
  normalize(node.nextSibling);
}


function findit(search_string, isforward) 
{
if (disable_scroll) {
    disable_scroll();
  }
  if (find_text.toLowerCase() == search_string.toLowerCase() && find_pointer >= 0) 
	{
	    //findnext(); // Find the next occurrence
	    if (isforward == 1) {
    
	        findnext(); // Find first occurrence
	    } else {
           
	        findprev();
	    }
	}
	else
	{
    
		unhighlight(); // Remove highlights of any previous finds
		if (search_string == '') // if empty string
		{
			//find_msg.innerHTML = "";
			//findwindow.style.visibility = 'visible';
			return;
		}

    find_text = search_string;

		// Ver 5.0a - 7/18/2014. Next four lines because find_root_node won't exist until doc loads
		if (find_root_node != null)
			var node = document.getElementById(find_root_node);
		else
			var node = null;
           
		highlight(search_string, node); // highlight all occurrences of search string
             
		if (highlights.length > 0) // if we found occurences
		{
		    find_pointer = -1;
		    if (prev_highlights_length > -1 && prev_highlights_length < highlights.length) {
           find_pointer = highlights.length- prev_highlights_length;
           if (find_pointer > highlights.length){
           find_pointer = -1;
           }
           if (find_pointer < -1) find_pointer=-1;
		    }
		    if (isforward == 1) {
             
		        findnext(); // Find first occurrence
		    } else {
             
		        findprev();
		    }
		}
		else
		{
			//find_msg.innerHTML = "&nbsp;<b>0 of 0</b>"; // ver 5.1 - 10/17/2014 - changed from "Not Found"
			find_pointer = -1;	
		}
	}
	//findwindow.style.visibility = 'visible';
	//findwindow.style.display = 'block';
  if (enable_scroll) enable_scroll();
	return find_pointer;
}  // end function findit()

function selectsearchtext(messageid){
  var dv = document.getElementById("c_" + messageid);
  if (!dv) return;
  var children = dv.getElementsByTagName("span"); // any tag could be used here..
  var spanindx=-1;      

  for (var i = 0; i < children.length; i++) {
      if ((children[i].getAttribute('id') || '').indexOf("highlight_span") > -1) // any attribute could be used here
      {
          spanindx=children[i].getAttribute('id').replace("highlight_span","")-1;
        break;
      }
  }
  if (spanindx == -1) return;
  var current_find;
  for(i=0 ;i<highlights.length;i++){
    highlights[i].style.backgroundColor = "yellow";
  }
  current_find = highlights[spanindx];
  current_find.style.backgroundColor = "orange";
}


function findnext()
{
	var current_find;
	
	if (find_pointer != -1) // if not first find
	{
		current_find = highlights[find_pointer];
		
		// Turn current find back to yellow
		if (found_highlight_rule == 1)
			current_find.className = "highlight";
		else 
			current_find.style.backgroundColor = "yellow";
	}	
	
	find_pointer++;
	
	if (find_pointer >= highlights.length) // if we reached the end
			find_pointer = 0; // go back to first find
	
	var display_find = find_pointer+1;
	
	//find_msg.innerHTML = display_find+" of "+highlights.length;
	
	current_find = highlights[find_pointer];
	
	// Turn selected find orange or add .find_selected css class to it
	if (found_selected_rule == 1)
			current_find.className = "find_selected";
		else 
			current_find.style.backgroundColor = "orange";
			
	//highlights[find_pointer].scrollIntoView(); // Scroll to selected element
	scrollToPosition(highlights[find_pointer]);
	
} // end findnext()



// This function is to find backwards by pressing the Prev button
function findprev()
{
	var current_find;
	if (highlights.length < 1) return;
	
	if (find_pointer != -1) // if not first find
	{
		current_find = highlights[find_pointer];
		
		// Turn current find back to yellow
		if (found_highlight_rule == 1)
			current_find.className = "highlight";
		else 
		current_find.style.backgroundColor = "yellow";
	}	
	
	find_pointer--;
	
	if (find_pointer < 0) // if we reached the beginning
			find_pointer = highlights.length-1; // go back to last find
	
	var display_find = find_pointer+1;
	
	//find_msg.innerHTML = display_find+" of "+highlights.length;
	current_find = highlights[find_pointer];
	
	// Turn selected find orange or add .find_selected css class to it
	if (found_selected_rule == 1)
			current_find.className = "find_selected";
		else 
			current_find.style.backgroundColor = "orange";
			
	//highlights[find_pointer].scrollIntoView(); // Scroll to selected element
	scrollToPosition(highlights[find_pointer]);
	
} // end findprev()


// This function looks for the ENTER key (13) 
// while the find window is open, so that if the user
// presses ENTER it will do the find next
function checkkey(e)
{	
	var keycode;
	if (window.event)  // if ie
		keycode = window.event.keyCode;
	else // if Firefox or Netscape
		keycode = e.which;
	//find_msg.innerHTML = keycode;
		
	if (keycode == 13) // if ENTER key
	{	
		// ver 5.1 - 10/17/2014 - Blur on search so keyboard closes on iphone and android
		if (window.event && event.srcElement.id.match(/fwtext/i)) event.srcElement.blur(); 
		else if (e && e.target.id.match(/fwtext/i)) e.target.blur();
		findit(); // call findit() function (like pressing NEXT)	
	}
	else if (keycode == 27) // ESC key // Ver 5.1 - 10/17/2014
	{
		hide(); // Close find window on escape key pressed
	}
} // end function checkkey()


// This function makes the findwindow DIV visible
// so they can type in what they want to search for
function show()
{
	// Object to hold textbox so we can focus on it
	// so user can just start typing after "find" button
	// is clicked
	var textbox = document.getElementById('fwtext');
	
	// Make the find window visible
	findwindow.style.visibility = 'visible';
	//fwtext.style.visibility = 'visible';
	
	// Put cursor focus in the text box
	textbox.focus(); 
	textbox.select(); // ver 5.1 - 10/17/2014 - Select the text to search for
	textbox.setSelectionRange(0, 9999); // ver. 5.3 - 5/15/2015 - iOS woould not select without this
	// Call timer to move textbox in case they scroll the window
	find_timer = setInterval('move_window();', 500); 		
	// Setup to look for keypresses while window is open
	document.onkeydown = checkkey;
	
} // end function show()


// This function makes the findwindow DIV hidden
// for when they click on close
function hide()
{	
	unhighlight(); // Remove highlights of any previous finds - ver 5.1 - 10/17/2014
	findwindow.style.visibility = 'hidden';
	
	// turn off timer to move window on scrolling
	clearTimeout(find_timer);
	
	// Make document no longer look for enter key
	document.onkeydown = null;
	
} // end function hide()


// This function resets the txt selection pointer to the
// beginning of the body so that we can search from the
// beginning for the new search string when somebody
// enters new text in the find box
function resettext()
{
	if (find_text.toLowerCase() != document.getElementById('fwtext').value.toLowerCase())
		unhighlight(); // Remove highlights of any previous finds
	
} // end function resettext()


// This function makes the find window jump back into view
// if they scroll while it is open or if the page automatically
// scrolls when it is hightlighting the next found text
function move_window()
{
	//var findwindow = document.getElementById('findwindow');	
	
	// get current left, top and height of find_window
	var fwtop = parseFloat(findwindow.style.top);
	var fwleft = parseFloat(findwindow.style.left);
	var fwheight = parseFloat(findwindow.style.height);
	
	// get current top and bottom position of browser screen
	if (document.documentElement.scrollTop) // Needed if you use doctype loose.htm
		var current_top = document.documentElement.scrollTop;
	else 
		var current_top = document.body.scrollTop;
	
	// ver 2.3c 9/14/2013
	var current_bottom = (window.innerHeight || document.documentElement.clientHeight || document.body.clientHeight) + current_top;
	
	// get current left and right position of browser
	if (document.documentElement.scrollLeft) // Needed if you use doctype loose.htm
		var current_left = document.documentElement.scrollLeft;
	else 
		var current_left = document.body.scrollLeft;
	
	// ver 2.3c 9/14/2013
	var current_right = (window.innerWidth || document.documentElement.clientWidth || document.body.clientWidth) + current_left;

	
	//find_msg.innerHTML = current_right + ',' + current_left;
	
	// Only move window if it is out of the view
	if (fwtop < current_top)
	{	
		// move window to current_top
		findwindow.style.top = current_top + 30 +'px';	 
	}
	else if (fwtop > current_bottom - fwheight)
	{
		// move to current_bottom
		findwindow.style.top = current_bottom - fwheight + 'px';	 
	}
	
	// Only move left position if out of view
	if (fwleft < current_left ||
		fwleft > current_right)
	{
		findwindow.style.left = current_left + 'px';
	}
	
	/* var find_msg = document.getElementById('find_msg');
	find_msg.innerHTML = 'find window: ' + fwtop
		+ ' curr_bottom: ' + current_bottom; */

} // end function move_window()


function MouseDown(event) 
{
	drag.tempx = drag.tempy = ''; // For single click on object
	if (!event) event = window.event; // 10/5/2014 - ver 5.0d - for older IE <= 9
	var fobj = event.target || event.srcElement; // The element being clicked on (FF || IE)

	// get current screen scrollTop and ScrollLeft 
	var scrollLeft = document.body.scrollLeft || document.documentElement.scrollLeft;
	var scrollTop = document.body.scrollTop || document.documentElement.scrollTop;
  
	// ver 5.1 - 10/17/2014 - Let users highlight textareas and inputs by not dragging them 
	if (typeof fobj.nodeName != "undefined")
	if (fobj.nodeName.toLowerCase() == "input" ||
		fobj.nodeName.toLowerCase() == "textarea")
		return true;
	
	// If parent or grandparents of obj is a dragme item then make the parent the fobj
	for (fobj; fobj; fobj=fobj.parentNode)
	{
		// 7/30/2014 ver 5.0b
		if (fobj.className)
		if (fobj.className.match(/dragme/i))
			break;
	}
	
	// If parent of obj is a dragme item then make the parent the fobj
	/*if (fobj.parentNode.className)
	if (fobj.parentNode.className.match(/dragme/i))
		fobj = fobj.parentNode;*/
	if (fobj) // 7/30/2014 ver 5.0b
	if (fobj.className.match(/dragme/i)) // Only drag objects that have class="dragme"		
	{
		//fobj.style.zIndex = parseInt(getStyle(fobj, "z-index"))+1; // Make sure dragged object is in front
		// ^ ver 5.1 - 10/17/2014 - May have caused IE 8 Invalid Argument
		
		
		// If there was a previous object dragged then push it back on the screen
		//if (drag.drag_obj)
		//	drag.drag_obj.style.zIndex = parseInt(getStyle(fobj, "z-index"))-1;
		// ^ ver 5.1 - 10/17/2014 - May have caused IE 8 Invalid Argument	
		//if (document.getElementById('find_msg'))	 
		//	document.getElementById('find_msg').innerHTML = getStyle(fobj, "z-index");
		
		drag.isdrag = true; // Tell mouseMove we are dragging
		drag.drag_obj = fobj; // Put dragged element into global variable
		drag.drag_obj_x = parseInt(drag.drag_obj.offsetLeft); // get current x of element
		drag.drag_obj_y = parseInt(drag.drag_obj.offsetTop); // get current y of element
	
		// Add scrollTop and scrollLeft to recorded mouse position
		drag.mousex = event.clientX + scrollLeft;
		drag.mousey = event.clientY + scrollTop;
		
		/* if touchevents from iphone */
		if (event.type == "touchstart")
		if(event.touches.length == 1)
		{ // Only deal with one finger
		    var touch = event.touches[0]; // Get the information for finger #1
		    var node = touch.target; // Find the node the drag started from (redundant)
		    // node.style.position = "absolute";
		    drag.mousex = touch.pageX; // includes scroll offset
		    drag.mousey = touch.pageY; // includes scroll offset
		}
		return true; // 8/25/2014 version 5.0c (Now all buttons and onclick work on iphone and android)
	}
} // end function MouseDown(event) 
function copynotes()
{
if (document.body.innerHTML=='<br>'){
return;
}
copynote[copynote.length]= document.body.innerHTML;
}
function copynotespaste(txt)
{
copynote[copynote.length]= txt;
}
function copynotesinitial()
{
copynote[copynote.length]= '';
}
function KeyPress(e)
{
//copynote[copynote.length]= document.body.innerHTML;

}
function undonote(event)
{

   if (copynote.length>0 &&  typeof copynote[copynote.length-1] != "undefined") {
         if (document.body.innerHTML == copynote[copynote.length-1] || document.body.innerText == copynote[copynote.length-1]  ){
          if (typeof copynote[copynote.length-2] != "undefined"){
              document.body.innerHTML =copynote[copynote.length-2];
              copynote.splice(copynote.length-1 ,1);
          }else{
           // document.body.innerHTML ='';
            //copynote = [];
          }
             return;
      }
      document.body.innerHTML =copynote[copynote.length-1];
    copynote.splice(copynote.length-1 ,1);
  }else{
  //  document.body.innerHTML  ='';
  //  copynote = [];
   }
  //document.body.innerText = document.body.innerText.substring(0, document.body.innerText.length -1 );
}
function MouseMove(event)
{
	if (drag.isdrag)
	{
		// Use 'event' above because IE only uses event and FF can use anything
		if (!event) event = window.event; // 10/5/2014 - ver 5.0d - for older IE <= 9
		drag.tempx = event.clientX; // record new mouse position x
		drag.tempy = event.clientY; // record new mouse position y
		
		// get current screen scrollTop and ScrollLeft 
		var scrollLeft = document.body.scrollLeft || document.documentElement.scrollLeft;
		var scrollTop = document.body.scrollTop || document.documentElement.scrollTop;
		
	
	  	// Add scrollTop and scrollLeft to drag.tempx and drag.tempy
		drag.tempx += scrollLeft;
		drag.tempy += scrollTop;
		
		drag.drag_obj.style.position = 'absolute';
		
		/* if touchevents from iphone */
		if (event.type == "touchmove")
		if(event.touches.length == 1)
		{ // Only deal with one finger
		    var touch = event.touches[0]; // Get the information for finger #1
		    var node = touch.target; // Find the node the drag started from
		    // node.style.position = "absolute";
		    drag.tempx = touch.pageX; // includes scroll offset
		    drag.tempy = touch.pageY; // includes scroll offset
		}
	  	
		//if (document.getElementById('find_msg'))
		//	document.getElementById('find_msg').innerHTML = drag.tempx+", "+drag.tempy;
		// Dragged element position = old position + new mouse position - old mouse position
		
		drag.drag_obj.style.left = drag.drag_obj_x + drag.tempx - drag.mousex + "px"; // 7/30/2014 ver 5.0b
		drag.drag_obj.style.top  = drag.drag_obj_y + drag.tempy - drag.mousey + "px"; // 7/30/2014 ver 5.0b
		return false;
	}
} // end function MouseMove(event)



function MouseUp() 
{	
	if (drag.isdrag == true)
	{
		if (drag.tempx == '' && drag.tempy == '')
		{
			//if (document.getElementById('find_msg'))
			//	document.getElementById('find_msg').innerHTML += " You clicked!";
		}	
	}
	
	drag.isdrag = false;
	
}


function scrollToPosition(field)
{  
   // This function scrolls to the DIV called 'edited'
   // It is called with onload.  'edited' only exists if
   // they just edited a comment or the last comment
   // if they just sent a comment
	var scrollLeft = document.body.scrollLeft || document.documentElement.scrollLeft;
	var scrollTop = document.body.scrollTop || document.documentElement.scrollTop;
	var scrollBottom = (window.innerHeight || document.documentElement.clientHeight || document.body.clientHeight) + scrollTop;
	var scrollRight = (window.innerWidth || document.documentElement.clientWidth || document.body.clientWidth) + scrollLeft;

   
   if (field)
   {
	   var theElement = field;  
	   var elemPosX = theElement.offsetLeft;  
	   var elemPosY = theElement.offsetTop;  
	   theElement = theElement.offsetParent;  
	   	while(theElement != null)
	   	{  
			elemPosX += theElement.offsetLeft   
			elemPosY += theElement.offsetTop;  
			theElement = theElement.offsetParent; 
		} 
		// Only scroll to element if it is out of the current screen
		if (elemPosX < scrollLeft || elemPosX > scrollRight ||
			elemPosY < scrollTop || elemPosY > scrollBottom) 
		//window.scrollTo(elemPosX ,elemPosY); 
		field.scrollIntoView();
	}
}  // end function scrollToPosition()


/* It is not possible to get certain styles set in css such as display using 
the normal javascript.  So we have to use this function taken from:
http://www.quirksmode.org/dom/getstyles.html */
function getStyle(el,styleProp)
{
	// if el is a string of the id or the actual object of the element
	var x = (document.getElementById(el)) ? document.getElementById(el) : el;
	if (x.currentStyle) // IE
		var y = x.currentStyle[styleProp];
	else if (window.getComputedStyle)  // FF
		var y = document.defaultView.getComputedStyle(x,null).getPropertyValue(styleProp);
	return y;
}

function textarea2pre(el)
{		
	// el is the textarea element
	
	// If a pre has already been created for this textarea element then use it
	if (el.nextSibling && el.nextSibling.id && el.nextSibling.id.match(/pre_/i))
		var pre = el.nextSibling;
	else
		var pre = document.createElement("pre");
	
	var the_text = el.value; // All the text in the textarea		
	
	// replace <>" with entities
	the_text = the_text.replace(/>/g,'&gt;').replace(/</g,'&lt;').replace(/"/g,'&quot;');
	//var text_node = document.createTextNode(the_text); // create text node for pre with text in it
	//pre.appendChild(text_node); // add text_node to pre			
	pre.innerHTML = the_text;
	
	// Copy the complete HTML style from the textarea to the pre
	var completeStyle = "";
	if (el.currentStyle) // IE
	{
		var elStyle = el.currentStyle;
	    for (var k in elStyle) { completeStyle += k + ":" + elStyle[k] + ";"; }
	    //pre.style.cssText = completeStyle;
	    pre.style.border = "1px solid black"; // border not copying correctly in IE
	}
	else // webkit
	{
	    completeStyle = window.getComputedStyle(el, null).cssText;
		pre.style.cssText = completeStyle; // Everything copies fine in Chrome
	}
	
	el.parentNode.insertBefore(pre, el.nextSibling); // insert pre after textarea
	
	// If textarea blur then turn pre back on and textarea off
	el.onblur = function() { this.style.display = "none"; pre.style.display = "block"; };
	// If textarea changes then put new value back in pre
	el.onchange = function() { pre.innerHTML = el.value.replace(/>/g,'&gt;').replace(/</g,'&lt;').replace(/"/g,'&quot;'); };
	
	el.style.display = "none"; // hide textarea
	pre.id = "pre_"+highlights.length; // Add id to pre
	
	// Set onclick to turn pre off and turn textarea back on and perform a click on the textarea
	// for a possible onclick="this.select()" for the textarea
	pre.onclick = function() {this.style.display = "none"; el.style.display = "block"; el.focus(); el.click()};
	
	// this.parentNode.removeChild(this); // old remove pre in onclick function above
	 
} // end function textarea2pre(el)

// ver 5.1 - 10/17/2014
function selectElementContents(el) {
  try{
      /* http://stackoverflow.com/questions/8019534/how-can-i-use-javascript-to-select-text-in-a-pre-node-block */
	  if (window.getSelection && document.createRange) {
          // IE 9 and non-IE
          var range = document.createRange();
          range.selectNodeContents(el);
          var sel = window.getSelection();
          sel.removeAllRanges();
          sel.addRange(range);
      } else if (document.body.createTextRange) {
          // IE < 9
          var textRange = document.body.createTextRange();
          textRange.moveToElementText(el);
          textRange.select();
          //textRange.execCommand("Copy");
      }
  }catch(e){
  }
} // end function selectElementContents(el) 
function pasteHtmlAtCaret(html) {
  var sel, range;
 
  if (window.getSelection) {
    // IE9 and non-IE
    sel = window.getSelection();
    if (sel.getRangeAt && sel.rangeCount) {
      range = sel.getRangeAt(0);
      range.deleteContents();

      // Range.createContextualFragment() would be useful here but is
      // non-standard and not supported in all browsers (IE9, for one)
      var el = document.createElement("div");
      //el.innerHTML = html;
      el.innerText = html;
   
      var frag = document.createDocumentFragment(), node, lastNode;
      while ((node = el.firstChild)) {
        lastNode = frag.appendChild(node);
      }
      range.insertNode(frag);

      // Preserve the selection
      if (lastNode) {
        range = range.cloneRange();
        range.setStartAfter(lastNode);
        range.collapse(true);
        sel.removeAllRanges();
        sel.addRange(range);
      }
  
       copynotespaste(document.body.innerHTML);
    }
  } else if (document.selection && document.selection.type != "Control") {
    // IE < 9
    document.selection.createRange().pasteHTML(html);
      copynotespaste(document.body.innerHTML);
  }
  
}

                          ]]></string>
        Return coding.Value
    End Function

    Public Shared Function GetMainJS() As String
        Dim coding = <string>
                  var TEMP_PATH ='';
                  var DEFAULT_SCROLL_TOP_SIZE=0;
                  var DEFAULT_ACK_USER_TOP=0;

                  if (typeof String.prototype.trim !== 'function') {
                    String.prototype.trim = function () {
                      return this.replace(/^\s+|\s+$/g, '');
                    }
                  }
                  function openinnewtab(url){
                    if (url.indexOf("http://") == -1){
                     if (url.indexOf("https://") == -1){
                        url = "http://" + url;
                    }
                    }
                   // window.open(url);

                  // url= url.replace("https://",""); 
             
                    window.external.OpenURL(url);

                  }
                  function openurl(url){
                     window.external.OpenPath(url);
                  }
                  function openuserproperties(name){
                     window.external.OpenUserProperties(name);
                  }
                  function closechatcommand(that) {
                      that.parentNode.parentNode.removeChild(that.parentNode);
                  }
                  function errorimage(that, filename){
                    var filepath = TEMP_PATH + '/' + filename;
                    var imgfilename = that.src.substring(that.src.lastIndexOf('/') + 1)
                    if (that.src == filepath || imgfilename == filename) {
                        return;
                    }
                    that.src = filepath;
                    that.style.width ='auto';
                    that.style.height ='auto';
                    var smallfileobj = that.parentNode;
                    if (smallfileobj) {
                        var rootobj = smallfileobj.parentNode;
                        if (rootobj) {
                            if (getElementsByClassName(rootobj, 'openfile')[0]) {
                                showopenfolder(rootobj);
                            } else {
                                showfilename(rootobj);
                            }
                        }
                        smallfileobj.setAttribute("fnf", "1"); //file not found=>fnf
                    }
                  }
<![CDATA[
                  function getSelectionText() {
                        var text = "";
                        if (window.getSelection) {
                            text = window.getSelection().toString();
                        } else if (document.selection && document.selection.type != "Control") {
                            text = document.selection.createRange().text;
                        }
                        return text;
                    }    
]]>
                  function setbodytop() {
                      var sub = document.getElementById('subject');
                      if(sub){
                        var h = sub.offsetHeight;
                        document.body.style.paddingTop = (h+5) + 'px';
                      }
                  }
                  function removeseal(that, id) {
                      that.parentElement.removeChild(that);
                      document.getElementById("c_" + id).style.display = '';
                      document.getElementById("b_" + id).style.display = '';

                      /*var divs = getElementsByClassName(document, 'seal');
                      for (i = divs.length - 1; i >= 0; i--) {
                          divs[i].parentElement.removeChild(divs[i]);
                      }*/
                  }
                  function scrolltobottom() {
                      window.scrollTo(0, document.body.scrollHeight);
                  }
                  function selectelement(id){
                     var ele =document.getElementById(id);
                     if(ele){
                        //ele.style.backgroundColor='#e5f1fe';
                        ele.className = ele.className + ' select-message';
                      }                  
                  }
                  function unselectelement(id){
                     var ele =document.getElementById(id);
                     if(ele){
                        //ele.style.backgroundColor='';
                        ele.className = ele.className.replace('select-message', '');
                      }                  
                  }
                 /* function scrolltoelement(id){
                     var ele =document.getElementById(id);
                     if(ele){
                        var elementRect = ele.getBoundingClientRect();
                        var absoluteElementTop = elementRect.top + window.pageYOffset;
                        ele.style.backgroundColor='#e5f1fe';
                        if (disable_scroll){
                          disable_scroll();
                        };
                        setTimeout(function(){ 
                          //ele.style.backgroundColor='';
                          var acolor= ['#EFF7FF','#F2F8FF' ,'#F7FBFF','#F9FCFF',''];
                          accordionbgcolor(ele.id, acolor, 0);
                        }, 2000);
                        if (window.pageXOffset !== undefined){
                          window.scrollTo(0, absoluteElementTop - 30);
                        }else{
                          ele.scrollIntoView();
                        }
                     }
                  } */
<![CDATA[
            /*      function accordionbgcolor(id, acolor, indx){
                    setTimeout(function(){ 
                      var ele = document.getElementById(id);                      
                      if (ele.style.backgroundColor == "white") {
                          instantenablescroll();
                          return;
                      }
                      ele.style.backgroundColor=acolor[indx];
                      indx+=1;
                      if (indx <acolor.length){
                        accordionbgcolor(id, acolor, indx);
                      }else{
                        instantenablescroll(); 
                      }
                    }, 50);
                  } */
                function ellipsizetext(classname) {
                  var elements = document.getElementsByClassName(classname);

                  for (i = 0; i < elements.length; i++) {
                    ellipsizetextsingleelement(elements[i]);
                  }
                }
                function ellipsizetextlastelement(classname) {
                  var elements = document.getElementsByClassName(classname);
                  if(elements){
                    ellipsizetextsingleelement(elements[elements.length-1]);
                  }
                }
                function ellipsizetextsingleelement(ele) {
                  if(ele){
                    var wordArray = ele.innerHTML.split('<br>');
                    if (wordArray.length > 1) {
                      ele.innerHTML = wordArray[0] + '...';
                    }
                    /*while (ele.scrollHeight > ele.offsetHeight) {
                      wordArray.pop();
                      ele.innerHTML = wordArray.join('<br>') + '...';
                    }*/
                  }
                }
function copynotespaste(txt)
{
copynote[copynote.length]= txt;
}
function pasteHtmlAtCaret(html) {
  var sel, range;
  if (window.getSelection) {
    // IE9 and non-IE
    sel = window.getSelection();
    if (sel.getRangeAt && sel.rangeCount) {
      range = sel.getRangeAt(0);
      range.deleteContents();

      // Range.createContextualFragment() would be useful here but is
      // non-standard and not supported in all browsers (IE9, for one)
      var el = document.createElement("div");
      //el.innerHTML = html;
      el.innerText = html;
       var frag = document.createDocumentFragment(), node, lastNode;
      while ((node = el.firstChild)) {
        lastNode = frag.appendChild(node);
      }
      range.insertNode(frag);

      // Preserve the selection
      if (lastNode) {
        range = range.cloneRange();
        range.setStartAfter(lastNode);
        range.collapse(true);
        sel.removeAllRanges();
        sel.addRange(range);
      }
       copynotespaste(document.body.innerHTML);
    }
  } else if (document.selection && document.selection.type != "Control") {
    // IE < 9
    document.selection.createRange().pasteHTML(html);
    copynotespaste(document.body.innerHTML);
  }
 
}
]]>
function showstarredmessage(mid, html) {
  var smsg = document.getElementById('sr_' + mid);
  if (smsg) {
    smsg.style.display = 'inline';
  } else {
    inerthtmlafterelement('c_' + mid, html);
  }
}
function hidestarredmessage(mid) {
  var smsg = document.getElementById('sr_' + mid);
  if (!smsg) return;
  smsg.style.display = 'none';
}
function inerthtmlafterelement(id, html) {
  var node = document.getElementById(id);
  node.insertAdjacentHTML('afterend', html);
}
window.onerror=function(){return true;}
                 </string>.Value
        Return coding
    End Function
    Public Shared Function GetJavascript() As String
        GetJavascript = <script><![CDATA[
              
    function getElementsByClassName(node, classname) {
      var a = [];
      var re = new RegExp('(^| )' + classname + '( |$)');
      var els = node.getElementsByTagName("*");
      for (var i = 0, j = els.length; i < j; i++)
        if (re.test(els[i].className)) a.push(els[i]);
      return a;
    }
    function shownotesrevision(that, iscurrevision) {

      var activedivs = getElementsByClassName(document.body, 'active')
      for (i = activedivs.length - 1; i >= 0; i--) {
        if (activedivs[i].className.indexOf("notes-row") > -1) {
          activedivs[i].className = 'notes-row';
        }
      }
      that.className = that.className + ' active';
      var notestitle = getElementsByClassName(that, 'notes-title')[0];
      var notesdesc = getElementsByClassName(that, 'notes-desc')[0];
     
      var notesdetails = getElementsByClassName(document.body, 'notes-details')[0];
      var notes_d_title = getElementsByClassName(notesdetails, 'notes-d-subject')[0];
      var notes_d_desc = getElementsByClassName(notesdetails, 'notes-d-desc')[0];
       notes_d_title.innerHTML = notestitle.innerHTML;
      notes_d_desc.innerHTML = notesdesc.innerHTML;
      var lnkcurrevision = document.getElementById('lnkrestorerevision');
      if (iscurrevision == 1) {
        lnkcurrevision.style.display = 'none';
      } else {
        lnkcurrevision.style.display = '';
      }
    }
    function selectfirstnotes() {
      var firstrow = getElementsByClassName(document.body, 'notes-row')[0];
      if (firstrow){
        shownotesrevision(firstrow, 1);
      } else {
        var notesdetails = getElementsByClassName(document.body, 'notes-top')[0];
        var btnrestore = getElementsByClassName(notesdetails, 'btn-success')[0];
        var notesnotfound = getElementsByClassName(notesdetails, 'notes-not-found')[0];
        var notesdetails = getElementsByClassName(document.body, 'notes-details')[0];
        var noteshistory = getElementsByClassName(document.body, 'notes-history')[0];
        notesdetails.style.display = 'none';
        noteshistory.style.display = 'none';
        btnrestore.style.display = 'none';
        notesnotfound.style.display = 'inline';
      }
    }
    function closehistory(){
      window.external.CloseHistory();
    }
    function mouseoveroutimage(that,nimg){
var imgele = that.getElementsByTagName("img")[0];
 imgele.src = nimg;
}
    function restorerevision() {
      var notesdetails = getElementsByClassName(document.body, 'notes-details')[0];
      var notes_d_title = getElementsByClassName(notesdetails, 'notes-d-subject')[0];
      var notes_d_desc = getElementsByClassName(notesdetails, 'notes-d-desc')[0];
      window.external.RestoreRevision(notes_d_title.innerText,notes_d_desc.innerHTML);
    }
    ]]></script>.Value
    End Function

    Public Shared Function ReplaceMessage(html As String) As String
        Try
            If html IsNot Nothing AndAlso Not html.ToLower.StartsWith("<pre>") Then
                html = String.Format("<pre>{0}</pre>", html)
            End If
            Return html
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function RemoveHTMLTag(html As String) As String
        Try
            If html Is Nothing OrElse html.Trim.Equals("") Then Return html
            html = html.Replace("<br>", vbNewLine).Replace("<BR>", vbNewLine).Replace("<p>", vbNewLine).Replace("<P>", vbNewLine).Replace("&nbsp;", " ")
            Return Regex.Replace(html, "<.*?>", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
