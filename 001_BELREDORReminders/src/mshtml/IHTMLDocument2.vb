' Declares .NET views of the MSHTML document, element, event, selection, text range and stylesheet
' COM types, together with delegates for document keyboard and mouse events. Each type is marked
' with TypeIdentifier, so the runtime treats it as the same type as the interop type with the same
' GUID and name. Each interface declares only a few of its COM members, and each member's DispId
' names it to the COM object. Under Option Strict On, the Object results of getAttribute and
' createRange must be converted explicitly before use.
Option Strict On
Imports BELREDOR.Reminders
Imports System.Runtime.InteropServices

Namespace Global.mshtml
    ''' <summary>
    ''' For delegates, TypeIdentifier takes the type library GUID as its scope and the full MSHTML
    ''' name as its identifier. Handlers built on these types therefore match the COM event
    ''' delegates. The keyup and mousedown handlers return nothing.
    ''' </summary>
    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_onkeyupEventHandler")>
    Public Delegate Sub HTMLDocumentEvents2_onkeyupEventHandler(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> pEvtObj As IHTMLEventObj)

    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_onmousedownEventHandler")>
    Public Delegate Sub HTMLDocumentEvents2_onmousedownEventHandler(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> pEvtObj As IHTMLEventObj)

    ''' <summary>
    ''' The keypress and dblclick handlers return Boolean, and MSHTML receives that value as the
    ''' handler's result for the event.
    ''' </summary>
    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_onkeypressEventHandler")>
    Public Delegate Function HTMLDocumentEvents2_onkeypressEventHandler(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> pEvtObj As IHTMLEventObj) As Boolean

    <TypeIdentifier("3050f1c5-98b5-11cf-bb82-00aa00bdce0b", "mshtml.HTMLDocumentEvents2_ondblclickEventHandler")>
    Public Delegate Function HTMLDocumentEvents2_ondblclickEventHandler(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> pEvtObj As IHTMLEventObj) As Boolean

    <System.Runtime.InteropServices.Guid("3050F28B-98B5-11CF-BB82-00AA00BDCE0B")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLScriptElement
        ''' <summary>
        ''' The script text is marshaled as a COM BSTR in both directions.
        ''' </summary>
        <DispId(1006)>
        Property text() As <MarshalAs(UnmanagedType.BStr)> String
    End Interface

    <System.Runtime.InteropServices.Guid("332C4425-26CB-11D0-B483-00C04FD90119")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLDocument2
        Inherits IHTMLDocument
        <DispId(1017)>
        ReadOnly Property selection() As <MarshalAs(UnmanagedType.Interface)> IHTMLSelectionObject
        <DispId(1069)>
        ReadOnly Property styleSheets() As <MarshalAs(UnmanagedType.Interface)> HTMLStyleSheetsCollection

        ''' <summary>
        ''' Both arguments are optional, so callers can call createStyleSheet() with no arguments
        ''' and then set cssText on the returned IHTMLStyleSheet.
        ''' </summary>
        <DispId(1071)>
        Function createStyleSheet(<[In](), MarshalAs(UnmanagedType.BStr)> Optional bstrHref As String = "", <[In]()> Optional lIndex As Integer = -1) As <MarshalAs(UnmanagedType.Interface)> IHTMLStyleSheet

    End Interface

    <System.Runtime.InteropServices.Guid("3050F2E3-98B5-11CF-BB82-00AA00BDCE0B")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLStyleSheet
        ''' <summary>
        ''' Setting cssText replaces all the rules of this sheet with the given text.
        ''' </summary>
        <DispId(1014)>
        Property cssText() As <MarshalAs(UnmanagedType.BStr)> String

    End Interface

    ''' <summary>
    ''' This is the event data that MSHTML passes to the handler delegates declared above.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("3050F32D-98B5-11CF-BB82-00AA00BDCE0B")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLEventObj
        <DispId(1001)>
        ReadOnly Property srcElement() As <MarshalAs(UnmanagedType.Interface)> IHTMLElement
        <DispId(1003)>
        ReadOnly Property ctrlKey() As Boolean
        ''' <summary>
        ''' keyCode is the only member of this interface that has a setter.
        ''' </summary>
        <DispId(1011)>
        Property keyCode() As Integer
        <DispId(1012)>
        ReadOnly Property button() As Integer
        <DispId(1020)>
        ReadOnly Property clientX() As Integer
        <DispId(1021)>
        ReadOnly Property clientY() As Integer
    End Interface

    <System.Runtime.InteropServices.Guid("3050F1FF-98B5-11CF-BB82-00AA00BDCE0B")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLElement
        ''' <summary>
        ''' The result is a COM VARIANT marshaled to Object, and lFlags defaults to 0.
        ''' </summary>
        <DispId(-2147417610)>
        Function getAttribute(<[In](), MarshalAs(UnmanagedType.BStr)> strAttributeName As String, <[In]()> Optional lFlags As Integer = 0) As <MarshalAs(UnmanagedType.Struct)> Object
        <DispId(-2147417111)>
        Property className() As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(-2147417110)>
        Property id() As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(-2147417108)>
        ReadOnly Property tagName() As <MarshalAs(UnmanagedType.BStr)> String
        ''' <summary>
        ''' Following parentElement upward from an event's srcElement climbs the element tree.
        ''' </summary>
        <DispId(-2147418104)>
        ReadOnly Property parentElement() As <MarshalAs(UnmanagedType.Interface)> IHTMLElement
    End Interface

    <System.Runtime.InteropServices.Guid("3050F25A-98B5-11CF-BB82-00AA00BDCE0B")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLSelectionObject
        ''' <summary>
        ''' The range comes back as a plain IDispatch Object, which callers cast to IHTMLTxtRange to
        ''' reach expand and select.
        ''' </summary>
        <DispId(1001)>
        Function createRange() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)> Object
    End Interface

    <System.Runtime.InteropServices.Guid("3050F220-98B5-11CF-BB82-00AA00BDCE0B")>
    <System.Runtime.InteropServices.ComImport()>
    <TypeIdentifier()>
    Public Interface IHTMLTxtRange
        ''' <summary>
        ''' The Unit value is an MSHTML unit name such as "word" or "sentence", and the result
        ''' reports whether the range grew.
        ''' </summary>
        <DispId(1014)>
        Function expand(<[In](), MarshalAs(UnmanagedType.BStr)> Unit As String) As Boolean

        ''' <summary>
        ''' The name is bracketed because Select is a Visual Basic keyword.
        ''' </summary>
        <DispId(1024)>
        Sub [select]()
    End Interface

End Namespace
