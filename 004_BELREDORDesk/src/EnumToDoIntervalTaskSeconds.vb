''' <summary>
''' Each value is an interval in seconds, for example SixHundred is ten minutes.
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds As Integer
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
  SixHundred = 600
End Enum
