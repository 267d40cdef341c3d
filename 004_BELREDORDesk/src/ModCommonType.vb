''' <summary>
''' Interval lengths in seconds as enum values, plus a parameterless timer callback.
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds
    One = 1
    Two = 2
    Three = 3
    Four = 4
    Five = 5
    Six = 6
    Seven = 7
    Eight = 8
    Nine = 9
    Ten = 10
    OneMin = 60
End Enum

Public Delegate Sub TodDoTimerDelegate()
