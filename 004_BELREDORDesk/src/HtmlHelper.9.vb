' Script parts the page builders join (GetJS, GetCannedResponseJS, GetSearchMenuJS, GetNewTicketJS, ViewHtml) but
' no HtmlHelper piece holds: the helpers the other scripts call by name (HtmlHelper.3.vb lists them).
Partial Public Class HtmlHelper

    ''' <summary>getElementsByClassName(node, names), msieversion() and detectIE() for IE 7 and later.</summary>
    Public Shared Function GetCommonJS() As String
        Return <![CDATA[
function getElementsByClassName(node, classnames) {
  if (node.getElementsByClassName) return node.getElementsByClassName(classnames);
  var result = [], names = classnames.split(' '), all = node.getElementsByTagName('*');
  for (var i = 0; i < all.length; i++) {
    var cls = ' ' + all[i].className + ' ', ok = true;
    for (var j = 0; j < names.length; j++) { if (cls.indexOf(' ' + names[j] + ' ') < 0) { ok = false; break; } }
    if (ok) result.push(all[i]);
  }
  return result;
}
function msieversion() {
  var ua = window.navigator.userAgent, i = ua.indexOf('MSIE ');
  if (i > 0) return parseInt(ua.substring(i + 5, ua.indexOf('.', i)), 10);
  return 0;
}
function detectIE() {
  var v = msieversion();
  if (v > 0) return v;
  var ua = window.navigator.userAgent;
  if (ua.indexOf('Trident/') > 0) { var r = ua.indexOf('rv:'); return parseInt(ua.substring(r + 3, ua.indexOf('.', r)), 10); }
  return 0;
}
]]>.Value
    End Function

    ''' <summary>findit(text, backwards, rootClass) marks every match under the first element of rootClass and moves to
    ''' the next (0) or previous (1) one; it returns -1 when nothing matches. unhighlight() removes the marks.</summary>
    Public Shared Function GetSearchTextJS() As String
        Return <![CDATA[
var find_text = '', find_pointer = -1, highlights = [];
function unhighlight() {
  for (var i = 0; i < highlights.length; i++) {
    var s = highlights[i], p = s.parentNode;
    if (!p) continue;
    p.replaceChild(document.createTextNode(s.innerText), s);
    p.normalize();
  }
  highlights = []; find_pointer = -1; find_text = '';
}
function highlightnode(word, node) {
  if (node.nodeType == 3) {
    var i = node.nodeValue.toLowerCase().indexOf(word.toLowerCase());
    if (i < 0) return;
    var match = node.splitText(i); match.splitText(word.length);
    var span = document.createElement('span');
    span.className = 'search-highlight'; span.style.backgroundColor = '#ffff00';
    span.appendChild(match.cloneNode(true));
    match.parentNode.replaceChild(span, match);
    highlights.push(span);
  } else if (node.nodeType == 1 && node.tagName != 'SCRIPT' && node.tagName != 'STYLE' && node.className != 'search-highlight') {
    for (var c = 0; c < node.childNodes.length; c++) highlightnode(word, node.childNodes[c]);
  }
}
function findit(text, backwards, rootclass) {
  if (text == '') { unhighlight(); return -1; }
  if (text != find_text) {
    unhighlight();
    var root = getElementsByClassName(document, rootclass)[0] || document.body;
    highlightnode(text, root);
    find_text = text;
  }
  if (highlights.length == 0) return -1;
  if (find_pointer >= 0) highlights[find_pointer].style.backgroundColor = '#ffff00';
  find_pointer = backwards == 1 ? (find_pointer <= 0 ? highlights.length - 1 : find_pointer - 1) : (find_pointer + 1) % highlights.length;
  highlights[find_pointer].style.backgroundColor = '#ff9632';
  highlights[find_pointer].scrollIntoView(false);
  return find_pointer;
}
]]>.Value
    End Function

    ''' <summary>The e-mail view page: the common helpers and its slim scroll bar.</summary>
    Public Shared Function GetViewHtmlJS() As String
        Return GetCommonJS() & vbCrLf & GetViewHtmlSlimScrollBarJS()
    End Function

End Class
