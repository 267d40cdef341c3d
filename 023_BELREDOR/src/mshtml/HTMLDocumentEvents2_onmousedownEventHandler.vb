' Declares the handler type for the document's mouse-down event, which receives the COM event
' object as an interface.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace mshtml
    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_onmousedownEventHandler")> _
    Public Delegate Sub HTMLDocumentEvents2_onmousedownEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)
End Namespace
