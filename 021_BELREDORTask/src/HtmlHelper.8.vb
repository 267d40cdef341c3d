Imports System.Xml.Linq
Imports System.Text
Imports System.IO
Imports BELREDOR.Plugin
Imports System.Drawing
Imports BELREDOR.Task.DB.SQLite

''' <summary>
''' Produces the CSS, JavaScript and HTML fragments for a browser-hosted editor of task statuses.
''' The page script shows read-only status labels, switches to an editable table on edit, and talks
''' to the host through window.external. EditTaskStatus makes the host call appendrows with rows
''' from GetTaskStatusWriteHtml. SaveTaskStatus receives the text built by collectstatus, after
''' which the host refreshes the labels with GetTaskStatusDisplayHtml. Icons are written once to the
''' temp folder and referenced by file URI, and each status name and color is HTML-encoded before it
''' enters markup.
''' </summary>
Public Class HtmlHelper
    Public Shared Function GetStyles() As String
        Return GetMainCSS() & ControlChars.NewLine & GetButtonCSS()
    End Function
    Private Shared Function GetMainCSS() As String
        ' The XElement only carries the text: Add stores the literal as a text node and Value
        ' returns it unchanged, because escaping would happen only on serialisation.
        Dim css As New XElement(XName.Get("css", ""))
        ' Doubled quotes inside the literal are Visual Basic escapes, so the CSS receives single
        ' quote characters, as in the font-family value.
        css.Add("
* {
font-family: ""Segoe UI"" !important;
box-sizing: border-box;
}
body {
background: white;
padding: 0px;
margin:0px;
width: 100%;
height: 100%;
font-family: Segoe UI;
font-size: 13px;
position: relative;
overflow-x: hidden;
overflow-y: auto;
}
.task-header{
background-color:#F0F0F0;
padding:10px;
}
.display-status{
min-width:200px;
color:#ffffff;
margin:5px;
position:fixed;
top:37px;
bottom:0px;
overflow-y:auto;
}
.row{
display:block;
margin:5px;
}
.row .status{
white-space:nowrap;
font-size:12px;
padding:5px;
width:100%;
text-align:center;
display:block;
border-radius: .25em;
}
.edit-status{
width:300px;
overflow-y:auto;
position:fixed;
display:none;
top:37px;
bottom:0px;
width:100%;
overflow-y:auto;
}
.edit-status-container{
margin:10px;
border:solid 1px gray;
position:relative;
}
.edit-status table{
border-spacing:0px;
font-family: Segoe UI;
font-size: 13px;
width:100%;
}
.edit-status table td{
border-top: 1px solid #ddd;
}
.color-picker{
height: 20px;
width: 20px;
border-radius: 25px;
font-size: 14px;
display:inline-block;
}
.delete-task{
cursor:pointer;
}
.edit-status table td input{
border: 1px solid transparent;
padding: 5px;
width:100%;
}
.edit-status table td input[type=""text""]:focus{
border: 1px solid dodgerBlue;
border-radius: 5px !important;
box-shadow: 0 0 1px 0 dodgerBlue;
}
.edit-status table td input.showborder{
}
#color-picker-ddl{
position:absolute;
display:none; 
}
#color-picker-ddl ul {
margin: 10px;
padding: 5px 5px 2px 5px;
width: 224px;

background-color:#fff;
background-clip: padding-box;
border: 1px solid #ccc;
border: 1px solid rgba(0,0,0,.15);
border-radius: 4px;
}
#color-picker-ddl li{
list-style: none;
font-size: 14px;
text-align: left;
list-style: none;
display:inline;
}
#color-picker-ddl li span{
width: 20px;
height: 20px;
display:inline-block;
margin: 0;
padding: 0;
}
.arrow-down {
width: 0; 
height: 0; 
border-left: 5px solid transparent;
border-right: 5px solid transparent;
border-top: 5px solid rgba(0, 0, 0, 0.25);
position: absolute;
top: 92%;
left: 45%;
}
.arrow-left {
width: 0; 
height: 0; 
border-top: 10px solid transparent;
border-bottom: 10px solid transparent; 
border-right:10px solid blue; 
position: absolute;
}
.arrow-right {
width: 0; 
height: 0; 
border-top: 5px solid transparent;
border-bottom: 5px solid transparent;
border-left: 5px solid rgba(0, 0, 0, 0.25);
position: absolute;
top: 72%;
left: 96%;
}
.buttons{
position:absolute;
right:5px;
top:5px;
}
.load{
vertical-align:middle;
display:none;
}
.back{
vertical-align:middle;
padding-right:10px;
cursor:pointer;
}
           ")
        ' Returns the CSS text exactly as it was added; GetStyles joins it with the button rules.
        Return css.Value
    End Function
    Private Shared Function GetButtonCSS() As String
        Dim css As New XElement(XName.Get("css", ""))
        css.Add("
/*** Button ***/
.btn {
padding: 3px;
border-radius: 0.25rem;
border: 1px solid transparent;
transition: 0.15s ease-in-out;
border-image: none;
text-align: center;
line-height: 1.25;
font-size: 12px;
font-weight: normal;
vertical-align: middle;
display: inline-block;
white-space: nowrap;
cursor: pointer;
-ms-user-select: none;
-webkit-user-select: none;
-moz-user-select: none;
user-select: none;
}
.btn:focus {
text-decoration: none;
}
.btn:hover {
text-decoration: none;
}
.btn:focus {
outline: 0px;
box-shadow: 0px 0px 0px 3px rgba(0,123,255,0.25);
}
.btn.focus {
outline: 0px;
box-shadow: 0px 0px 0px 3px rgba(0,123,255,0.25);
}
.btn:active {
background-image: none;
}
.btn.active {
background-image: none;
}
.btn-success {
border-color: rgb(76, 174, 76);
color: rgb(255, 255, 255);
background-color: rgb(92, 184, 92);
user-select: none;
}
.btn-success:hover {
border-color: rgb(30, 126, 52);
color: rgb(255, 255, 255);
background-color: rgb(33, 136, 56);
}
.btn-success:focus {
box-shadow: 0px 0px 0px 0px rgba(40,167,69,0.5);
background-color: rgb(33, 136, 56);
}
.btn-success.focus {
box-shadow: 0px 0px 0px 0px rgba(40,167,69,0.5);
background-color: rgb(33, 136, 56);
}
.btn-success.disabled {
border-color: rgb(40, 167, 69);
cursor: not-allowed;
background-color: rgb(40, 167, 69);
}
:disabled.btn-success {
border-color: rgb(40, 167, 69);
cursor: not-allowed;
background-color: rgb(40, 167, 69);
}
.btn-success:active {
background-image: none;
background-color: rgb(33, 136, 56);
}
.btn-success.active {
border-color: rgb(30, 126, 52);
background-image: none;
background-color: rgb(33, 136, 56);
}
.btn-danger {
color: #fff;
background-color: #dc3545;
border-color: #dc3545;
}
.btn-danger:hover {
color: #fff;
background-color: #c82333;
border-color: #bd2130;
}
.btn-danger:focus, .btn-danger.focus {
box-shadow: 0 0 0 0 rgba(220, 53, 69, 0.5);
}
.btn-danger.disabled, .btn-danger:disabled {
background-color: #dc3545;
border-color: #dc3545;
}
.btn-danger:active, .btn-danger.active {
color: #fff;
background-color: #bd2130;
border-color: #b21f2d;
box-shadow: 0 0 0 0 rgba(220, 53, 69, 0.5);
}
/*** btn-secondary ***/
.btn-secondary {
color: #fff;
background-color: #6c757d;
border-color: #6c757d;
}
.btn-secondary:hover {
color: #fff;
background-color: #5a6268;
border-color: #545b62;
}
.btn-secondary:focus, .btn-secondary.focus {
box-shadow: 0 0 0 0 rgba(108, 117, 125, 0.5);
background-color: #5a6268;
}
.btn-secondary.disabled, .btn-secondary:disabled {
color: #fff;
background-color: #6c757d;
border-color: #6c757d;
}
.btn-secondary:active, .btn-secondary.active {
color: #fff;
background-color: #545b62;
border-color: #4e555b;
box-shadow: 0 0 0 0 rgba(108, 117, 125, 0.5);
}
/*** end btn-secondary ***/
.btn-xs {
padding: 5px 25px;
border-radius: 3px;
line-height: 1.5;
font-size: 12px;
}
/*** End Button ***/
")
        Return css.Value
    End Function
    ''' <summary>
    ''' Builds the page script in three pieces so that the trash icon URI, known only at run time,
    ''' can sit inside the addnewrow markup.
    ''' </summary>
    Public Shared Function GetJS() As String
        Dim trash As String
        ' The resource image is disposed after EmbedImageToSourcePath has written it to disk,
        ' leaving only its file URI, or an empty string on failure.
        Using trashImg As Image = My.Resources.trash_14
            trash = EmbedImageToSourcePath(trashImg, "trash_14.png")
        End Using
        Dim js As New XElement(XName.Get("js", ""))

        ' The first script part holds helpers and row handling. rgb2hex turns computed colors into
        ' hex: 'rgb(255, 165, 0)' gives '#ffa500' (255→ff, 165→a5, 0→00), while a name such as
        ' 'orange' contains no 'rgb' and is returned as it is. onkeyupevent adds a blank row once
        ' the user types in the last body row. It and selectcolor's rowindex - 1 both treat the
        ' table-wide rowIndex as one more than the body row index.
        js.Add(New XCData("
function getElementsByClassName(node, classname) {
  var a = [];
  var re = new RegExp('(^| )' + classname + '( |$)');
  if (node) {
    var els = node.getElementsByTagName(""*"");
    for (var i = 0, j = els.length; i < j; i++)
      if (re.test(els[i].className)) a.push(els[i]);
  }
  return a;
}
function rgb2hex(rgb) {
  if (rgb.search(""rgb"") == -1) {
    return rgb;
  }
  else if (rgb == 'rgba(0, 0, 0, 0)') {
    return 'transparent';
  }
  else {
    rgb = rgb.match(/^rgba?\((\d+),\s*(\d+),\s*(\d+)(?:,\s*(\d+))?\)$/);
    function hex(x) {
      return (""0"" + parseInt(x).toString(16)).slice(-2);
    }
    return ""#"" + hex(rgb[1]) + hex(rgb[2]) + hex(rgb[3]);
  }
}
function onkeyupevent(that) {
  var par = document.getElementById('status-table');
  var rowscount = par.tBodies[0].rows.length;
  var tr = that.parentNode.parentNode;
  tr.rowIndex;
  if (rowscount == tr.rowIndex) {
    addnewrow();
  }

}
function appendrows(rowshtml) {
  var par = document.getElementById('status-table');
  par.tBodies[0].innerHTML = rowshtml;
  addnewrow();
}
function addnewrow() {
  var par = document.getElementById('status-table');
  var row = par.insertRow(-1);
  row.setAttribute(""statusid"", 0);
  row.setAttribute(""textcolor"", """");
  var html = '<td style=""display:none;""><input type=""radio"" name=""default"" class=""task-default""  /></td><td><input class=""task-name"" type=""text"" value="""" placeholder=""Enter Name..."" onkeyup=""onkeyupevent(this);"" /></td><td><span class=""color-picker"" style=""background-color:orange"" onclick=""showcolorpicker(this, event)"">&nbsp;</span></td><td><img class=""delete-task"" src="""))
        ' The trash URI is added as a plain text node between the two CDATA parts; Value joins all
        ' three, so the URI lands inside the src attribute of each new row's delete icon.
        js.Add(trash)
        ' The second script part holds the edit and save flow. edittask swaps the buttons and
        ' views and asks the host for rows. savetask shows the load icon and sends the output of
        ' collectstatus, which skips rows with an empty name and joins the rest as
        ' 'statusid||name||color||textcolor;'. For example, '3||Open||#ffa500||;' is a row without
        ' a text color, and a newly added row starts with '0||'. The window click handler hides
        ' the color picker unless the clicked element's class contains color-picker or scolor, so
        ' the click that opens the picker does not also close it.
        js.Add(New XCData(""" onclick=""removerow(this);""  /></td>';
  row.innerHTML = html;
}
function removerow(that) {
  var par = document.getElementById('status-table');
  var tr = that.parentNode.parentNode;
  par.deleteRow(tr.rowIndex);
}
function showcolorpicker(that, e) {
  var td = that.parentNode;
  var tr = td.parentNode;
  var par = document.getElementById('edit-status');
  var editcontainer = getElementsByClassName(par, ""edit-status-container"")[0];
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.setAttribute(""pindx"", tr.rowIndex);
  colorpicker.style.display = 'block';
  //colorpicker.style.left = td.offsetLeft - colorpicker.offsetWidth + 20;
  //colorpicker.style.top = td.offsetTop - (colorpicker.offsetHeight/2) + 35;
  colorpicker.style.left = e.clientX - colorpicker.offsetWidth;
  colorpicker.style.top = e.clientY - colorpicker.offsetHeight + 20;
}
function oneditscroll() {
  hidecolorpicker();
}
function hidecolorpicker() {
  var colorpicker = document.getElementById('color-picker-ddl');
  colorpicker.style.display = 'none';
}
function selectcolor(that) {
  var colorpicker = document.getElementById('color-picker-ddl');
  var rowindex = colorpicker.getAttribute(""pindx"");
  var par = document.getElementById('status-table');
  var tr = par.tBodies[0].rows[rowindex - 1];
  var span = getElementsByClassName(tr, ""color-picker"")[0];
  span.style.backgroundColor = '#' + that.parentNode.id;
  hidecolorpicker();
}
function edittask(){
  var btnedit = document.getElementById('edittask');
  var btnsave = document.getElementById('savetask');
  var btncancel = document.getElementById('canceltask');
  var displaystatus = document.getElementById('display-status');
  var editstatus = document.getElementById('edit-status');

  btnedit.style.display = 'none';
  btnsave.style.display = 'inline';
  btncancel.style.display = 'inline';

  displaystatus.style.display = 'none';
  editstatus.style.display = 'block';
  window.external.EditTaskStatus();
}
function canceltask() {
  showloadicon(0);
  var btnedit = document.getElementById('edittask');
  var btnsave = document.getElementById('savetask');
  var btncancel = document.getElementById('canceltask');
  var displaystatus = document.getElementById('display-status');
  var editstatus = document.getElementById('edit-status');

  btnedit.style.display = 'inline';
  btnsave.style.display = 'none';
  btncancel.style.display = 'none';

  displaystatus.style.display = 'block';
  editstatus.style.display = 'none';
}
function savetask() {
  showloadicon(1);
  var status= collectstatus();
  window.external.SaveTaskStatus(status);
}
function assigndisplaystatus(html) {
  var par = document.getElementById('display-status');
  par.innerHTML = html;
}
function collectstatus() {
  var par = document.getElementById('status-table');
  var rowcount = par.tBodies[0].rows.length;
  var isdefault;
  var taskname;
  var taskcolor;
  var textcolor;
  var fullstatus = '';
  var statusid = 0;

  for (var i = 0; i < rowcount; i++) {
    statusid = 0;
    isdefault = 0;
    taskname = '';
    taskcolor = '';
    textcolor = '';
    statusid =par.tBodies[0].rows[i].getAttribute('statusid');
    textcolor =par.tBodies[0].rows[i].getAttribute('textcolor');
    if (getElementsByClassName(par.tBodies[0].rows[i], ""task-default"")[0].checked) {
      isdefault = 1;
    }
    taskname = getElementsByClassName(par.tBodies[0].rows[i], ""task-name"")[0].value;
    if (taskname == '') continue;
    taskcolor = getElementsByClassName(par.tBodies[0].rows[i], ""color-picker"")[0].style.backgroundColor;
    //fullstatus += statusid + '||' + isdefault + '||' + taskname + '||' + taskcolor + ';';
    fullstatus += statusid + '||' + taskname + '||' + rgb2hex(taskcolor) + '||' + textcolor + ';';
  }
  return fullstatus;
}
function showloadicon(val) {
  var par = getElementsByClassName(document, ""task-header"")[0];
  var img = getElementsByClassName(par, ""load"")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}

window.onclick = function (e) {
  e = window.event || e;
  var target = e.target || e.srcElement;
  if (target) {
    var par = target.parentNode;
    var parentclass;
    var myclassname = target.className;
    if (par) {
      parentclass = target.parentNode.className;
    }
    if (myclassname.indexOf('color-picker') > -1 || myclassname.indexOf('scolor') > -1 ) {
      return;
    }
  }
  hidecolorpicker();
};
             "))
        ' Value returns the text of all three parts joined, without CDATA markers.
        Return js.Value
    End Function
    Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String) As String
        Try
            Dim imagePath As String = Path.Combine(Config.GetTempPath(), fileName)
            ' An existing file of that name is reused and not overwritten, so both callers that
            ' embed trash_14.png share one copy and later calls skip the disk write.
            If Not File.Exists(imagePath) Then
                img.Save(imagePath)
            End If
            Dim uri As New Uri(imagePath)
            Return uri.AbsoluteUri
        Catch ex As Exception

        End Try
        ' Any failure, such as an unwritable folder, ends here with an empty string, which leaves
        ' the img src empty.
        Return ""
    End Function
    Public Shared Function GetTaskStatusDisplayHtml() As String
        Try
            ' Statuses are rendered in the order the host returns them.
            Dim tStatuses As TaskStatusInfo() = PLUGIN_HOST.GetTaskStatusList()
            Dim html As New StringBuilder
            For Each tStatus In tStatuses
                html.Append("<div class='row'>")
                ' The arguments run opposite to the format: {0} is the encoded name and {1} the
                ' encoded background color, so a name 'A&B' appears as A&amp;B in the markup.
                html.AppendFormat("<label class='status' style='background-color: {1}'>{0}</label>", System.Net.WebUtility.HtmlEncode(tStatus.TaskStatusName), System.Net.WebUtility.HtmlEncode(tStatus.BgColor))
                html.Append("</div>")
            Next
            Return html.ToString()
        Catch ex As Exception
            ' After logging, the function ends without a Return, so Visual Basic gives back
            ' Nothing, and the caller passes that on to the page.
            DebugLog.Write(ex)
        End Try
    End Function
    Public Shared Function GetTaskStatusWriteHtml() As String
        Try
            Dim tStatuses As TaskStatusInfo() = PLUGIN_HOST.GetTaskStatusList()
            Dim html As New StringBuilder
            Dim info As String
            ' The info icon marks rows that cannot be deleted; the trash icon backs the delete
            ' action of the other rows.
            Using infoImg As Image = My.Resources.info_14
                info = EmbedImageToSourcePath(infoImg, "info_14.png")
            End Using
            Dim trash As String
            Using trashImg As Image = My.Resources.trash_14
                trash = EmbedImageToSourcePath(trashImg, "trash_14.png")
            End Using
            For Each tStatus In tStatuses
                ' collectstatus reads these attributes back, so the status id and text color
                ' survive the edit even though no cell shows them.
                html.AppendFormat("<tr statusid='{0}' textcolor='{1}'>", System.Net.WebUtility.HtmlEncode(Convert.ToString(tStatus.TaskStatusId)), System.Net.WebUtility.HtmlEncode(tStatus.TextColor))
                ' A hidden radio stays in every row because collectstatus takes the first
                ' task-default element without checking that it exists.
                html.Append("<td style='display:none;'><input type='radio' name='default' class='task-default'/></td>")
                ' Encoding the name keeps quotes and angle brackets from ending the value
                ' attribute early.
                html.AppendFormat("<td><input class='task-name' type='text' value='{0}' /></td>", System.Net.WebUtility.HtmlEncode(tStatus.TaskStatusName))
                html.AppendFormat("<td><span class='color-picker' style='background-color: {0}' onclick='showcolorpicker(this, event)'>&nbsp;</span></td>", System.Net.WebUtility.HtmlEncode(tStatus.BgColor))
                ' A non-empty SystemDefined gets the info icon without an onclick, so such rows
                ' offer no way to call removerow.
                If Not String.IsNullOrEmpty(tStatus.SystemDefined) Then
                    html.AppendFormat("<td><img src='{0}' title=""System defined items can't be delete"" /></td>", info)
                Else
                    ' User-defined rows get the trash icon; removerow deletes the row from the
                    ' table, and the next save sends the list without it.
                    html.AppendFormat("<td><img class='delete-task' src='{0}' onclick='removerow(this);'  /></td>", trash)
                End If
                html.Append("</tr>")
            Next
            Return html.ToString()
        Catch ex As Exception
            ' As in the display method, a failure is logged and Nothing is returned.
            DebugLog.Write(ex)
        End Try
    End Function
End Class
