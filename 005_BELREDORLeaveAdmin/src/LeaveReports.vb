''' <summary>
''' Rows of the leave summary report as the server sends them (024 LeaveSummaryReport), also
''' written to the exported CSV in this column order.
''' </summary>
Public Class ExportSummaryReport
    Public Property Name As String
    Public Property Type As String
    Public Property Days As String
    Public Property TimeOff As String
End Class

''' <summary>
''' Rows of the leave detail report as the server sends them (024 LeaveDetailReport).
''' </summary>
Public Class ExportDetailReport
    Public Property ID As Long
    Public Property Name As String
    Public Property Type As String
    Public Property [Date] As String
    Public Property SubmittedOn As String
    Public Property Days As String
    Public Property TimeOff As String
    Public Property Reason As String
    Public Property ApprovedBy As String
End Class

''' <summary>
''' CSV text of report rows (the client side of 024's CSVImportExport, whose CsvFromDatatable it
''' follows): a header of the property names, then one line per row, every value quoted.
''' </summary>
Public Class CSVImportExport
    Public Property TextDelimiter As Char = ","c
    Public Property TextQualifiers As Char = """"c

    Public Function CsvFromDatatable(rows() As Object) As String
        Dim tbl As New System.Text.StringBuilder()
        Dim props() As System.Reflection.PropertyInfo = rows(0).GetType().GetProperties()
        tbl.AppendLine(String.Join(TextDelimiter, props.Select(Function(p) Quote(p.Name))))
        For Each row As Object In rows
            tbl.AppendLine(String.Join(TextDelimiter, props.Select(Function(p) Quote(CStr(p.GetValue(row, Nothing))))))
        Next
        Return tbl.ToString()
    End Function

    Private Function Quote(value As String) As String
        If value Is Nothing Then value = ""
        Return TextQualifiers & value.Replace(TextQualifiers.ToString(), TextQualifiers & TextQualifiers) & TextQualifiers
    End Function
End Class
