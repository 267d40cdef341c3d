Imports System.Runtime.InteropServices

''' <summary> The shell32 file-information call behind IconHelper. </summary>
Public Class CustomShell32
    Public Const SHGFI_LARGEICON As UInteger = &H0UI
    Public Const SHGFI_SMALLICON As UInteger = &H1UI
    Public Const SHGFI_OPENICON As UInteger = &H2UI
    Public Const SHGFI_LINKOVERLAY As UInteger = &H8000UI
    Public Const FILE_ATTRIBUTE_DIRECTORY As UInteger = &H10UI
    Public Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80UI

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Public Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
    End Function
End Class
