Public Class Config
    Public Shared Function GetSqlCePath() As String
        Dim sDB_fp As String = ConfigOpt.GetOption("DBPath", "")
        If String.IsNullOrEmpty(sDB_fp) Then
            sDB_fp = Environment.CurrentDirectory
        End If
        sDB_fp &= "\DraleZa.sdf"
        Return sDB_fp
    End Function
End Class
