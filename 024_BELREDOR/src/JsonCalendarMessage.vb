''' <summary>
''' Holds request fields where the date and task properties default to empty strings, while source
''' and userid start as Nothing.
''' </summary>
Friend NotInheritable Class JsonCalendarMessage
    Public Property source As String
    Public Property userid As String
    Public Property startdate As String = ""
    Public Property enddate As String = ""
    Public Property TaskMode As String = ""
    Public Property Taskkey As String = ""
End Class
