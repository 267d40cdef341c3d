Public Class CompareFileInfo
    Implements IComparer

    ''' <summary>
    ''' Orders FileInfo objects by LastWriteTime, oldest first. Anything that isn't a FileInfo makes
    ''' the cast throw.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' PASS A COMPARISON OF THE LASTWRITETIME PROPERTIES OF THE FILES IN TWO FILEINFO OBJECTS
        Dim cResult As Integer
        Dim PFINFO1 As IO.FileInfo = CType(x, IO.FileInfo)
        Dim PFINFO2 As IO.FileInfo = CType(y, IO.FileInfo)
        cResult = Date.Compare(PFINFO1.LastWriteTime, PFINFO2.LastWriteTime)
        Compare = cResult
    End Function

End Class
