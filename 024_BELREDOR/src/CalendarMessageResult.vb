''' <summary>
''' Plain container of eight public string fields, all starting as Nothing, with no behavior of its
''' own.
''' </summary>
Public Class CalendarMessageResult
    Public Type As String
    Public Id As String
    Public [From] As String
    Public mt As String
    Public cmd As String
    Public tasktype As String
    Public syncdate As String
    Public message As String
End Class
