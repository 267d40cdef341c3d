Namespace BELREDOR.CALTANIA
Public Class Config
    Public Shared Function GetSqlCePath() As String
        Dim sDB_fp As String = ConfigOpt.GetOption("DBPath", "")
        If String.IsNullOrEmpty(sDB_fp) Then
            sDB_fp = Environment.CurrentDirectory
        End If
        sDB_fp &= "\DraleZa.sdf"
        Return sDB_fp
    End Function

    ''' <summary>
    ''' The SQLite database file (database type D), in DBPath or else the current folder.
    ''' </summary>
    Public Shared Function GetSQLitePath() As String
        Dim sDB_fp As String = ConfigOpt.GetOption("DBPath", "")
        If String.IsNullOrEmpty(sDB_fp) Then
            sDB_fp = Environment.CurrentDirectory
        End If
        Return IO.Path.Combine(sDB_fp, "DraleZa.db3")
    End Function
End Class
End Namespace
