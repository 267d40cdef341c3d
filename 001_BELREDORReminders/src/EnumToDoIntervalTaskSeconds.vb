''' <summary>
''' Time intervals in seconds
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds

    ''' <summary>
    ''' Values are seconds, not milliseconds, so a millisecond timer needs TenMins (600) multiplied
    ''' to 600000.
    ''' </summary>
    One = 1
    Two = 2
    Ten = 10
    Twenty = 20
    Thirty = 30
    Fourty = 40
    Fifty = 50
    OneMin = 60

    ''' <summary>
    ''' 10 minutes
    ''' </summary>
    TenMins = 600


End Enum
