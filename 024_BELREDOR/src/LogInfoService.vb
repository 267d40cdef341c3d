' Plain data holders for leave summary reports: a summary header with date range, leave type,
' duration, status, follower ids, client time zone and summary rows, in two variants that differ
' only in their detail row type. Dates and day counts are kept as strings.
#Region "PUBLIC VARIABLE LeaveSummaryDetails"
Public Class MainLeaveSummaryDetails
    Public StartDate As String
    Public EndDate As String
    Public LeaveType As String
    Public Duration As Long
    Public LeaveStatus As Short
    Public Followers As List(Of Long)
    Public ClientTimeZone As String
    '-----------
    Public LeaveReports As List(Of LeaveSummaryReport)
End Class
Public Class LeaveSummaryDetails
    Inherits MainLeaveSummaryDetails
    Public LeaveDetailReports As List(Of LeaveDetailReport)
End Class

Public Class ExportLeaveSummaryDetails
    Inherits MainLeaveSummaryDetails
    Public LeaveDetailReports As List(Of ExportLeaveDetailReport)
End Class

Public Class LeaveSummaryReport
    Public Property Name As String
    Public Property Type As String
    Public Property Days As String
    Public Property TimeOff As String
End Class

''' <summary>
''' Detail row that adds a numeric ID to the export row; it is the row type LeaveSummaryDetails
''' uses.
''' </summary>
Public Class LeaveDetailReport
    Inherits ExportLeaveDetailReport
    Public Property ID As Long
End Class

Public Class ExportLeaveDetailReport
    Public Property Name As String
    Public Property Type As String
    Public Property [Date] As String
    Public Property SubmittedOn As String
    Public Property Days As String
    Public Property TimeOff As String
    Public Property Reason As String
    Public Property ApprovedBy As String
End Class
#End Region
