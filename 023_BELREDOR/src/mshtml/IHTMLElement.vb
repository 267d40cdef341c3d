' Exposes part of an HTML element's COM interface: reading an attribute by name as a variant,
' getting or setting the element's id, and moving up to its parent element. Each member is bound
' by its dispatch ID.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace mshtml
    <ComImport(), Guid("3050F1FF-98B5-11CF-BB82-00AA00BDCE0B"), TypeIdentifier()>
    Public Interface IHTMLElement

        <DispId(-2147417610)> Function getAttribute(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal strAttributeName As String, <[In]()> Optional ByVal lFlags As Integer = 0) As <MarshalAs(UnmanagedType.Struct)> Object
        <DispId(-2147417110)> Property id As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(-2147418104)> ReadOnly Property parentElement As <MarshalAs(UnmanagedType.Interface)> IHTMLElement

    End Interface

End Namespace
