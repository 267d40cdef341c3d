Imports System.Text

''' <summary>
''' Static builders for two page widgets, a pin-message bar and a file suggestion box, each returned
''' as a CSS string, a JavaScript string and an HTML fragment. The ids in each HTML fragment are the
''' ones its script looks up, so they must change together.
''' </summary>
Public Class HtmlHelper
    Public Shared Function GetPinMessageCSS() As String
        ' The CSS is added as a plain text node and read back through Value, which returns it
        ' unescaped, so braces, quotes and selectors pass through exactly as written.
        Dim elem As XElement = <css></css>
        ' The bar is fixed 118px from the top (58px inside .chat-pane-popup) and is 30px high, so
        ' .panel-pin moves the body down to 118+30=148px (58+30=88px in the popup). The pin-desc
        ' width shrinks in steps, and later, narrower media queries win; for example, a 450px
        ' window matches every rule down to the 500px one and gets 33%. The repeated font rules
        ' near the end override the earlier ones, leaving the name at 13px, the date at 12px and
        ' the description at 15px.
        elem.Add("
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
        Return elem.Value
    End Function
    ''' <summary>
    ''' Returns the script that fills, shows and expands the bar made by GetPinMessageHtml. Its
    ''' functions find elements through the ids 'pin_', 'cb_' and 'chat_' followed by the same key.
    ''' </summary>
    Public Shared Function GetPinMessageJS() As String
        ' The script goes into a CDATA section and is read back through Value, which gives the
        ' text without the CDATA markers; each doubled quote in the literal becomes one double
        ' quote in the script.
        Dim elem As XElement = <string></string>
        ' showpinmessage writes message into the bar as markup. It first strips panel-pin from the
        ' body and from any vertical user container, and adds it back only when message is
        ' non-empty. Repeated calls therefore never stack the class, and an empty message hides
        ' the bar and returns the body to its normal top. showpinmessageinchat does the same
        ' without the container.
        elem.Add(New XCData("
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
        ' getpinmessage returns the innerText of the first .pin-desc, or '' when the bar or that
        ' element is absent. showfullpinmessage climbs two parents from the clicked element to the
        ' bar and toggles pin-full. It only expands when the description is cut off (offsetWidth
        ' smaller than scrollWidth), while collapsing always goes through.
        Return elem.Value
    End Function
    ''' <summary>
    ''' Produces the empty container that showpinmessage fills; the CSS keeps it hidden until then,
    ''' and chatKey must equal the key later passed to the script. If formatting throws, the
    ''' exception goes to Func.LogData and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetPinMessageHtml(chatKey As String) As String
        Try
            Return String.Format("<div id='pin_{0}' class='pin-message'></div>", chatKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Shared Function GetSuggestionSearchCSS() As String
        Dim elem As XElement = <css></css>
        ' The container is fixed to the bottom of the window. The list and loader sit at bottom 0
        ' with a bottom margin (39px and 42px), so they open upward above the input.
        ' adjustDropdownPosition later replaces the list's margin with the input area's real
        ' height as chips wrap onto more lines.
        elem.Add("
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
        Return elem.Value
    End Function
    ''' <summary>
    ''' These are dark variants of the same selectors. The body.dark-theme prefix gives them higher
    ''' specificity, so they override the base rules only while the body carries that class,
    ''' whichever order the two style strings are emitted in.
    ''' </summary>
    Public Shared Function GetThemeSuggestionSearchCSS() As String
        Dim elem As XElement = <css></css>
        elem.Add("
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
        Return elem.Value
    End Function
    ''' <summary>
    ''' Returns the suggestion box script. It looks up its elements by id as soon as it runs, so it
    ''' must come after the markup from GetSuggestionSearchHtml; otherwise sugSearchInput is null
    ''' and attaching the listeners fails. The page may assign HEIGHT_ADJUSTMENT_CALLBACK and
    ''' EXPORT_SELECTED_SUGGESTION_CALLBACK, and both are skipped while null.
    ''' </summary>
    Public Shared Function GetSuggestionSearchJS() As String
        ' selectSuggestionFile ignores a file whose Key is already chosen, then clears the input
        ' and hides the list. If the file list arrives while the input is empty, the local search
        ' returns the first five files without showing anything.
        Dim elem As XElement = <string></string>
        ' Typing non-blank text calls suggestionSearch. While SUGGESTION_FILES is null, it shows
        ' the loader and asks the host once through window.external.SuggestionSearch(''), and the
        ' visible loader blocks repeat requests. The host answers by calling addSuggestionList
        ' with JSON whose DriveFiles array becomes the local list. After that, filtering is local:
        ' files whose Key is already selected are dropped, then names containing the text
        ' (ignoring case) are kept, up to 10. For example, 14 matches show the first 10, with the
        ' first one highlighted.
        elem.Add(New XCData("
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
  var icons = { pdf:'📕', doc:'📘', docx:'📘', xls:'📗', xlsx:'📗', ppt:'📙', pptx:'📙', png:'🖼️', jpg:'🖼️', jpeg:'🖼️' };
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
        ' Backspace in an empty input removes the last chip. The arrow keys wrap by modulo, so
        ' with 3 items, Up from index 0 gives (0-1+3)%3=2. Enter clicks the focused item, and
        ' Escape or a click outside the container hides the list. A paste that equals a file name,
        ' ignoring case and outer spaces, selects that file and cancels the paste. renderChips
        ' rebuilds every chip, so remove buttons get fresh indices, then sends the names joined by
        ' commas, e.g. "a.pdf,b.docx", to the export callback.
        Return elem.Value
    End Function
    ''' <summary>
    ''' Builds the markup the suggestion script expects, including sugInputArea, before whose input
    ''' the chips are inserted. The placeholder gets "..." appended, so "Search files" shows as
    ''' "Search files...". loadImage becomes the loader's image source, and the loader and list both
    ''' start hidden. On failure, the exception goes to Func.LogData and Nothing is returned.
    ''' </summary>
    Public Shared Function GetSuggestionSearchHtml(placeholder As String, loadImage As String) As String
        Try
            Dim sb As New StringBuilder
            sb.AppendLine("<div id=""suggestion-container"">")
            sb.AppendLine("  <div class=""sug-input-area"" id=""sugInputArea"">")
            sb.AppendFormat("    <input id=""sugSearchInput"" class=""sug-search-input"" placeholder=""{0}..."" autocomplete=""off"" tabindex=""1"" />", placeholder)
            sb.AppendLine("  </div>")
            sb.AppendLine("")
            sb.AppendLine("  <div id=""sug-loader"" style=""display: none;"">")
            sb.AppendFormat("    <img src=""{0}"" />", loadImage)
            sb.AppendLine("  </div>")
            sb.AppendLine("  <div class=""sug-dropdown"">")
            sb.AppendLine("    <div id=""suggestions"" class=""sug-list"" style=""display: none""></div>")
            sb.AppendLine("  </div>")
            sb.AppendLine("")
            sb.AppendLine("  <pre id=""output""></pre>")
            sb.AppendLine("</div>")
            Return sb.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
End Class
