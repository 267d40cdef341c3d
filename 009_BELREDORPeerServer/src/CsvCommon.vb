''' <summary>
''' Maps Booleans to log flag text: true is "1", false is empty, and only "1" reads back as true.
''' </summary>
Friend Class CsvCommon
    Public Shared Function CBit(ByVal val As Boolean) As String
        Return IIf(val, "1", "")
    End Function
    Public Shared Function CBoolean(ByVal val As String) As Boolean
        Return val.Equals("1")
    End Function
End Class
