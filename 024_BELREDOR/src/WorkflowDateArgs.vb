Imports BELREDOR.Packet

''' <summary>
''' Typed view of the two date fields in the message body, which Process reads separately from the
''' loose object.
''' </summary>
Public Class WorkflowDateArgs
    Public Property sync_date As String
    Public Property start_date As String
End Class

Public Class WorkflowDetails
    Public Department As String
    Public SValue As String
    Public PIndex As Short
    Public PCount As Short
    Public Workflows As List(Of OutputCalendar.LimitedWorkflowArgs)
End Class
