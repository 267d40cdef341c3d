' Declares the handler type for the HTML document's key-down event, which receives the event
' object from COM as an interface.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace mshtml
    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_onkeydownEventHandler")> _
    Public Delegate Sub HTMLDocumentEvents2_onkeydownEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)
End Namespace
