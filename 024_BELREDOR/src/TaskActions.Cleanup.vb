Partial Public Class TaskActions
    ''' <summary>Daily clean-up: closed, non-repeating tasks left untouched past OTProject.DeleteAll's default age, and old deletion rows.</summary>
    Public Shared Sub DeleteFinishedEvents()
        Call New OutputCalendar.OTProject().DeleteAll(0)
    End Sub
End Class
