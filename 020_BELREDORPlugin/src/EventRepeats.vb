' Recurrence options with explicit values 0 to 4, so reordering members keeps their values.
Namespace BELREDOR.Plugin
    Public Enum EventRepeats
        EveryDay = 0
        EveryWeek = 1
        EveryMonth = 2
        EveryYear = 3
        EveryWorkingDay = 4
    End Enum
End Namespace
