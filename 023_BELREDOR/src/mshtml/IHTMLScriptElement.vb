' Exposes a script element's text as a read-write string, marshalled as a BSTR.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace mshtml
    <ComImport, Guid("3050F28B-98B5-11CF-BB82-00AA00BDCE0B"), TypeIdentifier> Public Interface IHTMLScriptElement
        ' Properties
        <DispId(1006)> Property text As <MarshalAs(UnmanagedType.BStr)> String
    End Interface

End Namespace
