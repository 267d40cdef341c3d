''' <summary>
''' Named values count interval lengths in seconds, from 2 up to 600; the file also declares two
''' callback delegate types and a registry enum.
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds
    Two = 2
    Ten = 10
    Twenty = 20
    Thirty = 30
    Fourty = 40
    Fifty = 50
    OneMin = 60
    TenMins = 600
End Enum

Public Delegate Sub IntervalTaskDelegate()
Public Delegate Sub IntervalTaskArgDelegate(args As String())

Friend Enum RegistryEnum
    VbaProgram = 0
    CurrentVersion = 1
    ProgramCount = 1
End Enum
