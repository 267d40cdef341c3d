Imports System.Runtime.InteropServices

' The mshtml interfaces that HtmlElelementEvent.vb (and the copies in 001 and 023) name but do not declare. Under Mono
' the WebBrowser has no document, so these serve the build; on Windows they bind to the IE engine by GUID and DispId.
Namespace Global.mshtml

Public Interface IHTMLDocument
    ReadOnly Property styleSheets() As HTMLStyleSheetsCollection
    Function createStyleSheet(Optional ByVal bstrHref As String = "", Optional ByVal lIndex As Integer = -1) As IHTMLStyleSheet
End Interface

<ComImport(), Guid("3050F2E3-98B5-11CF-BB82-00AA00BDCE0B"), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLStyleSheet
    <DispId(1014)>
    Property cssText() As <MarshalAs(UnmanagedType.BStr)> String
End Interface

Public Interface IHTMLStyleSheet2
    Property cssText() As String
End Interface

Public Interface HTMLStyleSheetsCollection
    ReadOnly Property length() As Integer
End Interface

<ComImport(), Guid("3050F1FF-98B5-11CF-BB82-00AA00BDCE0B"), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLElement
    <DispId(-2147417610)>
    Function getAttribute(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal strAttributeName As String, <[In]()> Optional ByVal lFlags As Integer = 0) As <MarshalAs(UnmanagedType.Struct)> Object
    <DispId(-2147417111)>
    Property className() As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(-2147417110)>
    Property id() As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(-2147417108)>
    ReadOnly Property tagName() As <MarshalAs(UnmanagedType.BStr)> String
    <DispId(-2147418104)>
    ReadOnly Property parentElement() As <MarshalAs(UnmanagedType.Interface)> IHTMLElement
End Interface

End Namespace
