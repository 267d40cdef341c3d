''' <summary>
''' Request body serialized by GetLeaveSummaryReport; the two report lists are not filled by that
''' method.
''' </summary>
Public Class LeaveSummaryDetails
    Public StartDate As String
    Public EndDate As String
    Public LeaveType As Long
    Public Duration As Long
    Public LeaveStatus As Short
    Public Followers As List(Of Long)
    Public ClientTimeZone As String
    Public LeaveReports As List(Of ExportSummaryReport)
    Public LeaveDetailReports As List(Of ExportDetailReport)
End Class
