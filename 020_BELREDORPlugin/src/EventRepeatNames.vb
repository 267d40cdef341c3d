' Fixed display strings for event recurrence options, held as constants so comparisons use one
' spelling.
Namespace BELREDOR.Plugin
Public Class EventRepeatNames
    Public Const EveryDay As String = "Every Day"
    Public Const EveryWeek As String = "Every Week"
    Public Const EveryMonth As String = "Every Month"
    Public Const EveryYear As String = "Every Year"
    Public Const EveryWorkingDay As String = "Every Working Day"
End Class
End Namespace
