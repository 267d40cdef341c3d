' Exposes part of the HTML document COM interface on top of the inherited base document interface:
' reading the style sheet collection and creating a new style sheet. Each member is bound by its
' dispatch ID, not by its name.
Imports System.Runtime.InteropServices
Imports System.Security
Namespace mshtml
    <ComImportAttribute(), GuidAttribute("332C4425-26CB-11D0-B483-00C04FD90119"), TypeIdentifierAttribute()>
    Public Interface IHTMLDocument2
        Inherits IHTMLDocument
        <DispId(1069)> ReadOnly Property styleSheets As <MarshalAs(UnmanagedType.Interface)> HTMLStyleSheetsCollection
        <DispId(1071)> Function createStyleSheet(<[In](), MarshalAs(UnmanagedType.BStr)> Optional ByVal bstrHref As String = "", <[In]()> Optional ByVal lIndex As Integer = -1) As <MarshalAs(UnmanagedType.Interface)> IHTMLStyleSheet

    End Interface
End Namespace
