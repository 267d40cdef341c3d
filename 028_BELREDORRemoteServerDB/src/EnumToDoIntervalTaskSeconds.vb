''' <summary>
''' Named interval lengths whose numeric values are the seconds themselves: one to ten, then 60,
''' 120, 300 and 600.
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
    Sixty = 60
    HundredTwenty = 120
    ThreeHundred = 300
    SixHundred = 600
End Enum
