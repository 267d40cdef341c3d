''' <summary>
''' Turns a path on a mapped network drive into its UNC form. It asks WNetGetConnection for the
''' drive's remote name and appends the rest of the path. Any other path comes back unchanged.
''' </summary>
Public Class UNCHelper

    Public Shared Function GetUNCPath(originalPath As String) As String
        Dim sb As New Text.StringBuilder(512)
        Dim size As Integer = sb.Capacity

        ' The input needs a colon second and at least three characters, so "Z:" alone and relative
        ' paths are skipped.
        If (originalPath.Length > 2 AndAlso originalPath(1) = ":"c) Then
            Dim c As Char = originalPath(0)
            If (c >= "a"c AndAlso c <= "z"c OrElse c >= "A"c AndAlso c <= "Z"c) Then
                ' Only the "X:" drive part is queried. Any nonzero result returns the input
                ' unchanged.
                Dim errorCode = WNetGetConnection(originalPath.Substring(0, 2), sb, size)
                If (errorCode = 0) Then
                    Dim drive As New IO.DirectoryInfo(originalPath)
                    ' Removes the root, so Z:\docs\a.txt gives docs\a.txt, which is then combined
                    ' with the remote share name.
                    Dim path As String = IO.Path.GetFullPath(originalPath).Substring(IO.Path.GetPathRoot(originalPath).Length)
                    Return IO.Path.Combine(sb.ToString().TrimEnd(New Char() {}), path)
                End If
            End If
        End If

        Return originalPath
    End Function

    Public Declare Unicode Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnection" ( _
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> _
            ByVal localName As String, _
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> _
            ByVal remoteName As Text.StringBuilder, _
        ByRef length As Integer) As Integer

End Class
