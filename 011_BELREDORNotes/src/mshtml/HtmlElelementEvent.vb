' Declares COM interop types for the MSHTML document object model, under the global mshtml
' namespace, so that note code can handle page events and edit selected text. The delegates are
' the handler signatures for document events, and each one receives the event as an IHTMLEventObj.
' The interfaces are COM imports whose members are bound by their DispId values. Text editing
' starts from IHTMLDocument2.selection, whose createRange result is cast to IHTMLTxtRange for
' select, expand and execCommand.
Imports BELREDOR.Notes
Imports System
Imports System.Runtime.InteropServices

Namespace Global.mshtml
''' <summary>
''' Only the click, double-click and keypress handlers return a Boolean to the event source; the
''' other handlers are Subs with no result.
''' </summary>
Public Delegate Function HTMLDocumentEvents2_onclickEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj) As Boolean

Public Delegate Function HTMLDocumentEvents2_ondblclickEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj) As Boolean

Public Delegate Sub HTMLDocumentEvents2_onfocusinEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

Public Delegate Sub HTMLDocumentEvents2_onfocusoutEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

''' <summary>
''' Key handlers read keyCode and the ctrlKey, altKey and shiftKey flags from the event object.
''' </summary>
Public Delegate Sub HTMLDocumentEvents2_onkeydownEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

Public Delegate Function HTMLDocumentEvents2_onkeypressEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj) As Boolean

Public Delegate Sub HTMLDocumentEvents2_onkeyupEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

Public Delegate Sub HTMLDocumentEvents2_onmousedownEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

Public Delegate Sub HTMLDocumentEvents2_onmouseoverEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

Public Delegate Sub HTMLDocumentEvents2_onmouseupEventHandler(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pEvtObj As IHTMLEventObj)

''' <summary>
''' Only createStyleSheet, designMode, selection and styleSheets are declared on top of the
''' inherited IHTMLDocument members. designMode is a BSTR string, not a Boolean.
''' </summary>
<ComImport(), Guid("332C4425-26CB-11D0-B483-00C04FD90119"),
 TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLDocument2
    Inherits IHTMLDocument

    ' Methods:
    <DispId(1071)>
    Function createStyleSheet(
        <MarshalAs(UnmanagedType.BStr), [In]> Optional ByVal bstrHref As String = "",
        <[In]> Optional ByVal lIndex As Integer = -1) As <MarshalAs(UnmanagedType.Interface)> IHTMLStyleSheet

    ' Properties:
    <DispId(1014)>
    Property designMode As <MarshalAs(UnmanagedType.BStr)> String

    ''' <summary>
    ''' The selection object gives access to the user's current selection in the document.
    ''' </summary>
    <DispId(1017)>
    ReadOnly Property selection As <MarshalAs(UnmanagedType.Interface)> IHTMLSelectionObject

    ''' <summary>
    ''' The style sheet collection is returned as the HTMLStyleSheetsCollection type.
    ''' </summary>
    <DispId(1069)>
    ReadOnly Property styleSheets As <MarshalAs(UnmanagedType.Interface)> HTMLStyleSheetsCollection

End Interface

''' <summary>
''' Event object passed to every handler delegate above. It holds both clientX/clientY and x/y
''' coordinate pairs, each as a 32-bit integer.
''' </summary>
<ComImport(), Guid("3050F32D-98B5-11CF-BB82-00AA00BDCE0B"), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLEventObj

    ' Properties:

    <DispId(1020)>
    ReadOnly Property clientX() As <MarshalAs(UnmanagedType.I4)> Integer

    <DispId(1021)>
    ReadOnly Property clientY() As <MarshalAs(UnmanagedType.I4)> Integer

    <DispId(1012)>
    ReadOnly Property button() As <MarshalAs(UnmanagedType.I4)> Integer

    ''' <summary>
    ''' Setting cancelBubble to True stops the event from travelling on to parent elements.
    ''' </summary>
    <DispId(1008)>
    Property cancelBubble() As <MarshalAs(UnmanagedType.VariantBool)> Boolean

    <DispId(1003)>
    ReadOnly Property ctrlKey() As <MarshalAs(UnmanagedType.VariantBool)> Boolean

    <DispId(1002)>
    ReadOnly Property altKey() As <MarshalAs(UnmanagedType.VariantBool)> Boolean

    <DispId(1004)>
    ReadOnly Property shiftKey() As <MarshalAs(UnmanagedType.VariantBool)> Boolean

    ''' <summary>
    ''' returnValue is marshalled as a VARIANT, so it is typed Object and can take a Boolean or any
    ''' other value.
    ''' </summary>
    <DispId(1007)>
    Property returnValue As <MarshalAs(UnmanagedType.Struct)> Object

    <DispId(1001)>
    ReadOnly Property srcElement() As <MarshalAs(UnmanagedType.Interface)> IHTMLElement

    ''' <summary>
    ''' keyCode has a setter, unlike the modifier key flags.
    ''' </summary>
    <DispId(1011)>
    Property keyCode() As <MarshalAs(UnmanagedType.I4)> Integer

    <DispId(1005)>
    ReadOnly Property x() As <MarshalAs(UnmanagedType.I4)> Integer

    <DispId(1006)>
    ReadOnly Property y() As <MarshalAs(UnmanagedType.I4)> Integer

End Interface

''' <summary>
''' Gives read and write access to the text of a script element.
''' </summary>
<ComImport(), Guid("3050F28B-98B5-11CF-BB82-00AA00BDCE0B"), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLScriptElement

    ' Properties:

    <DispId(1006)>
    Property text() As <MarshalAs(UnmanagedType.BStr)> String

End Interface

''' <summary>
''' createRange is marshalled as IDispatch and returns a plain Object. Callers must cast it to
''' IHTMLTxtRange before use.
''' </summary>
<ComImport(), Guid("3050F25A-98B5-11CF-BB82-00AA00BDCE0B"), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLSelectionObject

    ' Methods:
    <DispId(1001)>
    Function createRange() As <MarshalAs(UnmanagedType.IDispatch)> Object

    ''' <summary>
    ''' Clears the current selection.
    ''' </summary>
    <DispId(1003)>
    Sub clear()

End Interface


''' <summary>
''' Text range over the document, obtained from the selection object.
''' </summary>
<ComImport, Guid("3050F220-98B5-11CF-BB82-00AA00BDCE0B"),
 TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable)>
Public Interface IHTMLTxtRange

    ' Methods:
    <DispId(1014)>
    Function expand(<MarshalAs(UnmanagedType.BStr), [In]> ByVal Unit As String) As <MarshalAs(UnmanagedType.VariantBool)> Boolean

    ''' <summary>
    ''' Makes this range the document's visible selection.
    ''' </summary>
    <DispId(1024)>
    Sub [select]()

    ''' <summary>
    ''' Called with only a command name, showUI is False and value is Nothing.
    ''' </summary>
    <DispId(1033)>
    Function execCommand(<MarshalAs(UnmanagedType.BStr), [In]> ByVal cmdID As String,
                         <[In]> Optional ByVal showUI As Boolean = False, <MarshalAs(UnmanagedType.Struct),
                         [In]> Optional ByVal value As Object = Nothing) As <MarshalAs(UnmanagedType.VariantBool)> Boolean

    ''' <summary>
    ''' Moves the range to the given x, y point.
    ''' </summary>
    <DispId(1020)>
    Sub moveToPoint(<[In]> ByVal x As Integer, <[In]> ByVal y As Integer)

    ''' <summary>
    ''' Makes the range cover the text of the given element.
    ''' </summary>
    <DispId(1001)>
    Sub moveToElementText(<[In], MarshalAs(UnmanagedType.Interface)> ByVal element As IHTMLElement)

    ' Properties:
    <DispId(1004)>
    Property [text]() As <MarshalAs(UnmanagedType.BStr)> String

End Interface

End Namespace
