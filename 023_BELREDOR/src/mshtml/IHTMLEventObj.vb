' Exposes the event object that the document event handlers receive, giving the source element,
' the Alt key state, the key code, the mouse button and the client coordinates. Only returnValue
' and keyCode can be written.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace mshtml
    <ComImport, Guid("3050F32D-98B5-11CF-BB82-00AA00BDCE0B"), TypeIdentifier> Public Interface IHTMLEventObj
        ' Properties
        <DispId(1001)> ReadOnly Property srcElement As <MarshalAs(UnmanagedType.Interface)> IHTMLElement
        <DispId(1002)> ReadOnly Property altKey As Boolean
        <DispId(1007)> Property returnValue As <MarshalAs(UnmanagedType.Struct)> Object
        <DispId(1011)> Property keyCode As Integer
        <DispId(1012)> ReadOnly Property button As Integer
        <DispId(1020)> ReadOnly Property clientX As Integer
        <DispId(1021)> ReadOnly Property clientY As Integer

    End Interface
End Namespace
