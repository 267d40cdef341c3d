''' <summary>Offline-file rules of the server.</summary>
Public NotInheritable Class Actions

    ''' <summary>True when a limit is set (gFileSizeLimit, in bytes; 0 is none) and the file is larger.</summary>
    Public Shared Function IsExceedFileSizeLimit(fileLength As Long) As Boolean
        Return gFileSizeLimit > 0 AndAlso fileLength > gFileSizeLimit
    End Function

    ''' <summary>Removes the empty folders under gOFFLINEPATH (daily), deepest first; the root stays.</summary>
    Public Shared Sub DeleteEmptyOfflineMessagesDirectory()
        Try
            If String.IsNullOrEmpty(gOFFLINEPATH) OrElse Not IO.Directory.Exists(gOFFLINEPATH) Then Return
            For Each dir As String In IO.Directory.GetDirectories(gOFFLINEPATH, "*", IO.SearchOption.AllDirectories).OrderByDescending(Function(d) d.Length)
                If Not IO.Directory.EnumerateFileSystemEntries(dir).Any() Then IO.Directory.Delete(dir)
            Next
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
