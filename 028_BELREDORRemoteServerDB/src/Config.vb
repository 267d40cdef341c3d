''' <summary>
''' Resolves file paths beside the executing assembly: GetDbPath turns the assembly's CodeBase URI
''' into an unescaped local directory and appends a file name, which GetSQLitePath and GetConfigPath
''' each supply.
''' </summary>
Public Class Config
    Public Shared Function GetSQLitePath() As String
        Return GetDbPath("OMRS.db3")
    End Function

    Private Shared Function GetDbPath(filename As String) As Object
        Dim path As String
        Dim codeBase As String = Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim builder As New UriBuilder(codeBase)
        Dim localPath As String = Uri.UnescapeDataString(builder.Path)
        path = IO.Path.GetDirectoryName(localPath)
        Return IO.Path.Combine(path, filename)
    End Function

    Public Shared Function GetConfigPath()
        Return GetDbPath("rs.cfg")
    End Function
End Class
