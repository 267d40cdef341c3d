''' <summary>
''' Values are milliseconds: 3000 * 10 = 30000 and 3000 * 20 = 60000.
''' </summary>
Public Class ConnectionTimerInterval
	Public Const ThreeSeconds As Integer = 3000
	Public Const ThirtySeconds As Integer = 3000 * 10
	Public Const OneMinute As Integer = 3000 * 20

End Class
