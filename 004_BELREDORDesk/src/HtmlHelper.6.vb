Imports System.Xml.Linq
Imports BELREDOR.Common.Func
Imports BELREDOR.Plugin.Constants

Partial Public Class HtmlHelper

#Region "New Ticket JS"

  ''' <summary>
  ''' Returns the complete script text for the new-ticket page. The parts appear in the order they
  ''' are added below.
  ''' </summary>
  Public Shared Function GetNewTicketJS()
    ' The js element only gathers the script parts; its name never reaches the output, because
    ' only the text read through Value is returned. Each part is appended as this element's
    ' content in call order. Nothing is put between the parts, so a part that ends without a
    ' newline or semicolon runs straight into the first token of the next.
    Dim js As New XElement(XName.Get("js", ""))
    ' All parts end up in one script text, so a function declared in two parts resolves to the
    ' later declaration. The order of these Add calls therefore decides which definition the page
    ' uses. The inline script added last calls getElementsByClassName and msieversion without
    ' defining them, so both must be present on the page before its functions run.
    js.Add(GetCommonJS())
    ' The inline script's externalassigncannedresponse passes a key to
    ' window.external.AssignCannedResponseForNewTicket. Its assignmessage writes into reply-box.
    ' When the box's innerText is empty, the message replaces the content, so leftover markup such
    ' as a lone br is dropped. Otherwise the message is appended. Typing in txtcontactname
    ' triggers window.external.SearchContact only once the value has at least three characters,
    ' and addsearchcontacts either hides every popover (no li results) or shows the contact
    ' popover at top 18 and left 10.
    js.Add(GetOpenCannedJS())
    ' The inline script's openattachment hands off to window.external.NewTicketOpenAttachment.
    ' showattachment shows the reply-attachemnt panel only while its list holds at least one li,
    ' hides it when the list is empty, and returns focus to reply-box either way.
    ' onreplyboxkeydown cancels Ctrl with key code 86, so that shortcut is blocked in the box.
    ' collectcustomfieldvalues packs each custom-fields row as name||value joined by semicolons,
    ' with checked boxes comma-joined. For example, text A=x and checks 1 and 3 on B give
    ' A||x;B||1,3.
    js.Add(GetAttachmentJS())
    ' The move-tab part is the last one before the inline script. In that script, sendnewticket
    ' first calls updateticketstatus(''), which also hides the spinner and re-enables btn-send,
    ' and it stops there if isvalidform fails. Only then does it show the spinner, disable the
    ' button and call window.external.SendNewTicket with ten arguments in a fixed order, passing
    ' txtcontactname's cid only when rdoexitingcontact is checked. With Subject and Content empty,
    ' isvalidform builds 'Subject, Content, ', drops the last two characters, finds two comma
    ' pieces and shows 'Subject, Content are  required!'. A click anywhere hides all popovers
    ' unless the target or its parent has class dropdown-toggle or the target has class
    ' popover-item.
    js.Add(GetMoveTabJs())

    ' Inside this VB string every double quote in the script is written doubled, so "" reaches
    ' the browser as one quote. Any double quote added to the script must be doubled too, or the
    ' literal ends early.
    js.Add(New XCData("
function setbodyclassname(classname){
  document.body.className =classname;
}
function showackusers(mid, adjusttop, left) {
  var pop = document.getElementById('au_' + mid);
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName(""li"");
  if (lielements.length == 0) return;
  var popover = getElementsByClassName(pop, 'popover-content')[0];
  pop.style.display = 'block';
  if (pop.offsetHeight > 200) {
    if (popover) {
      popover.style.height = '200px';
      if (popover.scrollHeight > popover.clientHeight) {
        //popover.style.paddingRight = '20px';
      }
    }
  }
  var top;
  var scrollTop = (document.documentElement && document.documentElement.scrollTop) || document.body.scrollTop;
  var scrollHeight = (document.documentElement && document.documentElement.scrollHeight) || document.body.scrollHeight;
  var offsetWidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
  pop.style.display = 'block';
  var popwidth = pop.offsetWidth;
  var popheight = pop.offsetHeight;
  top = -1 * (popheight / 2 - adjusttop); //old code end here
  top = adjusttop;
  pop.style.display = 'none';
  var arrowtop = ""50%"";
  var poparrow = getElementsByClassName(pop, 'arrow')[0];
  if (top < scrollTop - pop.parentElement.offsetTop) {
    top = scrollTop - pop.parentElement.offsetTop;
    arrowtop = -1 * (scrollTop - pop.parentElement.offsetTop - pop.parentElement.offsetHeight + 6);
    if (poparrow) poparrow.style.top = arrowtop;
  } else {
    if ((pop.parentElement.offsetTop + popheight) > scrollHeight) {
      if (scrollHeight > pop.parentElement.offsetTop) {
        top = (scrollHeight - pop.parentElement.offsetTop - popheight);
        if (msieversion() == 7) {
          top = top - 10;
        }
      } else {
        top = -1 * (popheight - 25);
      }
      arrowtop = scrollHeight - pop.parentElement.offsetTop - pop.parentElement.offsetHeight - 5;
      if (poparrow) {
        poparrow.style.top = 'auto';
        poparrow.style.bottom = arrowtop - DEFAULT_ACK_USER_TOP;
      }
    } else {
      if (poparrow) poparrow.style.top = arrowtop;
    }
  }
  if (top < 0) top = 0;
  top = top + adjusttop;
  pop.style.top = top + 'px';
  if (left) pop.style.left = left + 'px';
  pop.style.display = 'block';
}
function unselectassginee() {
  var pop = document.getElementById('au_assignee');
  if (!pop) return;
  var acklist = getElementsByClassName(pop, 'popover-list')[0];
  if (!acklist) return;
  var lielements = acklist.getElementsByTagName(""li"");
  if (lielements.length == 0) return;
  for (var i = 0; i < lielements.length; i++) {
    lielements[i].className = lielements[i].className.replace('active', '');
  }
}
function changeassignee(aid) {
  var li = document.getElementById('o_' + aid);
  var name = li.getElementsByTagName(""span"")[0].innerHTML;
  var img = li.getElementsByTagName(""img"")[0];
  var par = document.getElementById('assignee-dropdown-name');
  var span = par.getElementsByTagName(""span"")[0];
  var resultimg = document.getElementById(""assignee-profile"");
  par.setAttribute('assignee', aid);
  span.innerHTML = name;
  resultimg.src = img.src;
  unselectassginee();
  li.className = li.className + ' active';
  resultimg.parentNode.style.display = 'inline';
}
function sendnewticket() {
  updateticketstatus('');
  if (isvalidform() ==false) return;
  togglebuttonstatusload(1);
  togglebuttonenabled(0);
  var contactid = '';
  var rdo = document.getElementById('rdoexitingcontact');
  if(rdo.checked){
    contactid = document.getElementById('txtcontactname').getAttribute('cid');
  }
  var name = document.getElementById('txtname').value;
  var email = document.getElementById('txtemail').value;
  var company = document.getElementById('txtcompany').value;
  var subject = document.getElementById('txtsubject').value;
  var content = document.getElementById('reply-box').innerHTML;
  //var assignee = document.getElementById('assignee-dropdown-name').getAttribute('assignee');
	var department = document.getElementById('cbodepartment').value;
  var assignee = document.getElementById('cboassignee').value;
  var priority = document.getElementById('cbopriority').value;
  var customfields = collectcustomfieldvalues();
  window.external.SendNewTicket(contactid, name, email, company, assignee, subject, content, department, priority, customfields);
}
function containsmessage() {
var cname = document.getElementById('txtcontactname').value.trim();
   if (cname !=''  && cname.length > 0) {
   return ""1"";
 }
 var name = document.getElementById('txtname').value.trim();
   if (name !=''  && name.length > 0) {
   return ""1"";
 }
  var email = document.getElementById('txtemail').value.trim();
   if ( email !=''  && email.length > 0) {
     return ""1"";
 }
  var company = document.getElementById('txtcompany').value.trim();
  if ( company !=''  && company.length > 0) {
   return ""1"";
 }
  var subject = document.getElementById('txtsubject').value.trim();
  if ( subject !=''  && subject.length > 0) {
   return ""1"";
 }
  var content = document.getElementById('reply-box').innerHTML;
  if ( content !=''  && content.length > 0 && content != ""<br>"" ) {
 return ""1"";
 }
 return ""0"";
}
function refreshdepartments(html) {
	var cbodepartment = document.getElementById('cbodepartment');
	cbodepartment.innerHTML = html;
}
function togglebuttonenabled(val) {
  var btn = document.getElementById('btn-send');
  if (val == 0) {
    btn.disabled = true;
  } else {
    btn.disabled = false;
  }
}
function togglebuttonstatusload(val) {
  var par = getElementsByClassName(document, 'btn-status')[0];
  var img = par.getElementsByTagName(""img"")[0];
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}

function updateticketstatus(msg) {
  togglebuttonstatusload(0);
  togglebuttonenabled(1);
  var status = getElementsByClassName(document, 'ticket-status')[0];
  if (!status) return;
  status.innerHTML = msg;
}
function focusme() {
  window.focus();
  togglecontact(1);
  //var rdo = document.getElementById('rdoexitingcontact');
  //rdo.focus();
}
function externalassigncannedresponse(key) {
  window.external.AssignCannedResponseForNewTicket(key);
}
function assignmessage(msg) {
  var box = document.getElementById('reply-box');
  if(box.innerText==''){
    box.innerHTML = msg;
  }else{
    box.innerHTML += msg;
  }
}
function openattachment() {
  window.external.NewTicketOpenAttachment();
}
function onreplyboxkeydown(that, eve) {
    var keypressed = eve.keyCode || eve.which;
  if (eve.ctrlKey && keypressed ==86) {
       eve.preventDefault();
    }
  }
function showattachment() {
  var par = document.getElementById('reply-attachemnt');
  var ul = getElementsByClassName(par, 'reply-attachemnt-list')[0];
  var lis = ul.getElementsByTagName('li');
  if (lis.length > 0) {
    par.style.display = 'block';
  } else {
    par.style.display = 'none';
  }
  focusreplybox();
}
function focusreplybox() {
  var box = document.getElementById('reply-box');
  box.focus();
}
function togglecontact(val) {
  var contact = document.getElementById('contact-container');
  var txtname = document.getElementById('txtname');
  var txtemail = document.getElementById('txtemail');
  var txtcompany = document.getElementById('txtcompany');

  txtname.className = txtname.className.replace(/disabled/g, '');
  txtemail.className = txtemail.className.replace(/disabled/g, '');
  txtcompany.className = txtcompany.className.replace(/disabled/g, '');
  txtname.removeAttribute(""disabled"");
  txtemail.removeAttribute(""disabled"");
  txtcompany.removeAttribute(""disabled"");
  if (val == 1) {
    contact.style.display = 'inline';
    txtname.className = txtname.className + ' disabled';
    txtemail.className = txtemail.className + ' disabled';
    txtcompany.className = txtcompany.className + ' disabled';
    txtname.setAttribute('disabled', 'disabled');
    txtemail.setAttribute('disabled', 'disabled');
    txtcompany.setAttribute('disabled', 'disabled');
  } else {
    contact.style.display = 'none';
  }
}
function clearcontacts() {
  var par = document.getElementById('au_contact');
  var ul = par.getElementsByTagName(""ul"")[0];
  ul.innerHTML = '';
}
function addsearchcontacts(html) {
  var par = document.getElementById('au_contact');
  var ul = par.getElementsByTagName(""ul"")[0];
  ul.innerHTML = html;
  var lielements = ul.getElementsByTagName(""li"");
  if (lielements.length == 0) {
    hidepopovermenu();
  }else{
    showackusers(""contact"", 18, 10);
  }
}
function assigncontact(id) {
  var par = document.getElementById('o_' + id);
  var name, email, company;
  name = par.getAttribute('n');
  email = par.getAttribute('e');
  company = par.getAttribute('c');

  var contact = document.getElementById('txtcontactname');
  contact.value = name + '<' + email + '>';
  contact.setAttribute('cid', id);
  document.getElementById('txtname').value = name;
  document.getElementById('txtemail').value = email;
  document.getElementById('txtcompany').value = company;
}
function oncontactkeyup(that, eve) {
  if (that.value.length < 3) return;
  window.external.SearchContact(that.value);
}
function deletecontent() {
  var sel, range;
  if (window.getSelection) {
    sel = window.getSelection();
    if (sel.rangeCount) {
      range = sel.getRangeAt(0);
      range.deleteContents();
      range.insertNode(document.createTextNode(''));
    }
  } else if (document.selection && document.selection.createRange) {
    range = document.selection.createRange();
    range.text = '';
  }
  focusreplybox();
}
function selectallcontent() {
  var box = document.getElementById('reply-box');
  var sel, range;
  if (window.getSelection && document.createRange) {
    range = document.createRange();
    range.selectNodeContents(box);
    sel = window.getSelection();
    sel.removeAllRanges();
    sel.addRange(range);
  } else if (document.body.createTextRange) {
    range = document.body.createTextRange();
    range.moveToElementText(box);
    range.select();
  }
}
function isvalidform() {
  var name = document.getElementById('txtname').value.trim();
  var email = document.getElementById('txtemail').value.trim();
  var subject = document.getElementById('txtsubject').value.trim();
  var content = document.getElementById('reply-box').innerText.trim();
	var contactdetails = document.getElementById('contact-details');

  var errmsg = '';
	if(contactdetails.style.display != 'none'){
		if (name == '') {
			errmsg = 'Name, ';
		}
		if (email == '') {
			errmsg += 'Email, ';
		}
	}
  if (subject == '') {
    errmsg += 'Subject, ';
  }
  if (content == '') {
    errmsg += 'Content, ';
  }
  errmsg += isvalidcustomfields()
  if (errmsg == '') return true;
  errmsg = errmsg.substring(0, errmsg.length - 2);
  if (errmsg.split(',').length == 1) {
    errmsg += ' is ';
  } else {
    errmsg += ' are ';
  }
  errmsg += ' required!';
  updateticketstatus(errmsg);
  return false;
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
      var el = document.createElement(""div"");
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
    }
  } else if (document.selection && document.selection.type != ""Control"") {
    // IE < 9
    document.selection.createRange().pasteHTML(html);
  }
 
}
function addcustomfields(html) {
  var customfields = document.getElementById(""custom-fields"");
  customfields.innerHTML = html;
}
function hidepopovermenu() {
  var popovers = getElementsByClassName(document, 'popover');
  var popover;
  for (var i = 0; i < popovers.length; i++) {
    popover = popovers[i];
    popover.style.display = 'none';
  }
}
function isvalidcustomfields() {
  var par = document.getElementById(""custom-fields"");
  var rows = getElementsByClassName(par, 'row');
  var cfrow;
  var fieldtype, fieldid, fieldname, fieldvalue, required;
  var allfieldvalues = '';
  var errmsg = '';

  for (var i = 0; i < rows.length; i++) {
    cfrow = rows[i];
    required = cfrow.getAttribute('required');
    if (required == '0') continue;

    fieldtype = cfrow.getAttribute('fieldtype');
    fieldname = cfrow.getAttribute('fieldname');
    fieldid = cfrow.getAttribute('fieldid');

    switch (fieldtype) {
      case ""textbox"":
        fieldvalue = document.getElementById(fieldid).value;
        break;
      case ""dropdown"":
        fieldvalue = document.getElementById(fieldid).value;
        break;
      case ""option"":
        fieldvalue = getcheckedvaluesbyname(fieldid);
        break;
      case ""checkbox"":
        fieldvalue = getcheckedvaluesbyname(fieldid);
        break;
    }
    if (fieldvalue == '') {
      errmsg += fieldname + ', ';
    }
  }
  return errmsg;
}
function collectcustomfieldvalues() {
  var par = document.getElementById(""custom-fields"");
  var rows = getElementsByClassName(par, 'row');
  var cfrow;
  var fieldtype, fieldid, fieldname, fieldvalue;
  var allfieldvalues='';

  for (var i = 0; i < rows.length; i++) {
    cfrow = rows[i];
    fieldtype = cfrow.getAttribute('fieldtype');
    fieldid = cfrow.getAttribute('fieldid');
    fieldname = cfrow.getAttribute('fieldname');

    switch (fieldtype) {
      case ""textbox"":
        fieldvalue = document.getElementById(fieldid).value;
        break;
      case ""dropdown"":
        fieldvalue = document.getElementById(fieldid).value;
        break;
      case ""option"":
        fieldvalue = getcheckedvaluesbyname(fieldid);
        break;
      case ""checkbox"":
        fieldvalue = getcheckedvaluesbyname(fieldid);
        break;
    }
    allfieldvalues += fieldname + '||' + fieldvalue + ';';
  }
  allfieldvalues = allfieldvalues.substring(0, allfieldvalues.length - 1);
  return allfieldvalues;
}
function getcheckedvaluesbyname(name) {
  var cfields = document.getElementsByName(name);
  var fieldvalues='';
  for (var i = 0; i < cfields.length; i++) {
    if (cfields[i].checked) {
      fieldvalues += cfields[i].value + ',';
    }
  }
  fieldvalues = fieldvalues.substring(0, fieldvalues.length - 1);
  return fieldvalues;
}
window.onclick = function (e) {
  e = window.event || e;
  var target = e.target || e.srcElement;
  if (target) {
    var par = target.parentNode;
    var parentclass='';
    if (par) {
      parentclass = target.parentNode.className;
    }
    var classname = target.className;
    if (!classname) classname = '';
    if (!parentclass) parentclass = '';
    if (classname.indexOf('dropdown-toggle') > -1 || parentclass.indexOf('dropdown-toggle') > -1 || classname.indexOf('popover-item') > -1) {
      return;
    }
  }
  hidepopovermenu();
};
             "))
    ' XElement.Value joins the text of all child text and CDATA nodes in order, so the result is
    ' plain script without the js element or CDATA markers.
    Return js.Value
  End Function

#End Region

End Class
