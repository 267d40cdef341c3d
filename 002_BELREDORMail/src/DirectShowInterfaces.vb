' Declares IDispatch-based COM interfaces for DirectShow playback, with each member called by its
' DispId: one control renders a file and runs or stops it, one waits for completion, and one sets
' the video window's display flags.
Imports System.Runtime.InteropServices

<ComImport, Guid("56A868B1-0AD4-11CE-B03A-0020AF0BA770"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Friend Interface IDirectShowMediaControl
    <DispId(1)>
    Sub Run()
    <DispId(3)>
    Sub [Stop]()
    <DispId(5)>
    Sub RenderFile(strFilename As String)
End Interface

<ComImport, Guid("56A868B2-0AD4-11CE-B03A-0020AF0BA770"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Friend Interface IDirectShowMediaEvent
    <DispId(3)>
    Sub WaitForCompletion(msTimeout As Integer, <Out> ByRef pEvCode As Integer)
End Interface

<ComImport, Guid("56A868B4-0AD4-11CE-B03A-0020AF0BA770"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Friend Interface IDirectShowVideoWindow
    <DispId(2000008)>
    Property AutoShow As Integer
    <DispId(2000011)>
    Property Visible As Integer
End Interface
