Imports System.Runtime.InteropServices

Public Class IconHelper

#Region "Public enums"
    Public Enum IconSize
        Large = 0
        Small = 1
    End Enum

    Public Enum FolderType
        Open = 0
        Closed = 1
    End Enum

#End Region
    ''' <summary>
    ''' Returns the shell's icon for a file name at the requested size, with an optional shortcut
    ''' overlay. Flags are combined by addition, which equals a bitwise Or only while each added
    ''' constant is a separate bit not already set.
    ''' </summary>
    Public Shared Function GetFileIcon(name As String, size As IconSize, linkOverlay As Boolean) As System.Drawing.Icon

        Dim shfi As New CustomShell32.SHFILEINFO()
        ' SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES
        Dim flags As UInteger = &H110UI
        ' Check the size specified for return.
        If linkOverlay Then flags += CustomShell32.SHGFI_LINKOVERLAY

        If IconSize.Small = size Then
            flags += CustomShell32.SHGFI_SMALLICON
        Else
            flags += CustomShell32.SHGFI_LARGEICON
        End If

        ' FILE_ATTRIBUTE_NORMAL together with the use-file-attributes flag lets the shell pick the
        ' icon from the name alone, so the file need not exist.
        CustomShell32.SHGetFileInfo(name, CustomShell32.FILE_ATTRIBUTE_NORMAL, shfi, CUInt(System.Runtime.InteropServices.Marshal.SizeOf(shfi)), flags)
        ' Icon.FromHandle does not own the native handle, so the clone is taken before DestroyIcon
        ' frees it; the caller owns the returned Icon.
        Dim icon As System.Drawing.Icon = DirectCast(System.Drawing.Icon.FromHandle(shfi.hIcon).Clone(), System.Drawing.Icon)
        CustomUser32.DestroyIcon(shfi.hIcon)
        ' Cleanup
        Return icon

    End Function
    ''' <summary>
    ''' Same steps as GetFileIcon, but for the generic folder icon; Open adds the open-folder flag.
    ''' </summary>
    Public Shared Function GetFolderIcon(size As IconSize, folderType__1 As FolderType) As System.Drawing.Icon

        ' SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES
        Dim flags As UInteger = &H110UI
        If FolderType.Open = folderType__1 Then
            flags += CustomShell32.SHGFI_OPENICON
        End If

        If IconSize.Small = size Then
            flags += CustomShell32.SHGFI_SMALLICON
        Else
            flags += CustomShell32.SHGFI_LARGEICON
        End If

        Dim shfi As New CustomShell32.SHFILEINFO()
        ' No path is given; the directory attribute alone selects the folder icon.
        CustomShell32.SHGetFileInfo(Nothing, CustomShell32.FILE_ATTRIBUTE_DIRECTORY, shfi, CUInt(System.Runtime.InteropServices.Marshal.SizeOf(shfi)), flags)

        System.Drawing.Icon.FromHandle(shfi.hIcon)
        ' Now clone the icon, so that it can be successfully stored in an ImageList
        Dim icon As System.Drawing.Icon = DirectCast(System.Drawing.Icon.FromHandle(shfi.hIcon).Clone(), System.Drawing.Icon)

        CustomUser32.DestroyIcon(shfi.hIcon)
        ' Cleanup
        Return icon

    End Function

End Class

''' <summary>
''' Declares DestroyIcon, used above to release the handles filled in by SHGetFileInfo.
''' </summary>
Public Class CustomUser32
    <DllImport("User32.dll")> _
    Public Shared Function DestroyIcon(hIcon As IntPtr) As Integer
    End Function
End Class
