' Holds a type label paired with a count as a plain record.
Namespace OutputCalendar
Public Class OTTaskCountArgs
    Public Type As String
    Public Count As Long
End Class
End Namespace
