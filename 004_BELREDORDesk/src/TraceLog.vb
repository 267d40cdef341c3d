' Sends trace messages to a per-day log file when ModCommon.TRACE is on, or straight to the
' console.
Imports BELREDOR.Common.Func

Public Class TraceLog

	''' <summary> 訊息紀錄 </summary>
	''' <param name="s">訊息內容</param>
	Public Shared Sub Write(s As String)
		If ModCommon.TRACE Then
			' The invariant culture keeps the yyyyMMdd part of the file name the same whatever the
			' user's locale.
			LogData(s, "Desk_" & Now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & ".log")
		End If
	End Sub
	Public Shared Sub Write(preAppend As String, b As Byte())
		If ModCommon.TRACE Then
			Write(String.Format("{0}{1}", preAppend, BytesToString(b)))
		End If
	End Sub

	''' <summary> 訊息紀錄 (console) </summary>
	Public Shared Sub ConsoleWrite(s As String)
		Console.WriteLine(s)
	End Sub

End Class
