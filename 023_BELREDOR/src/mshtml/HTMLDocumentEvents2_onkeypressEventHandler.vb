' Declares the key-press handler type; unlike the key-down and mouse-down handlers, it returns a
' Boolean to its COM caller.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace mshtml
 
    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_onkeypressEventHandler")> _
    Public Delegate Function HTMLDocumentEvents2_onkeypressEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj) As Boolean

End Namespace
