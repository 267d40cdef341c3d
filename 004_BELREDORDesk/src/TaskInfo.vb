''' <summary>
''' Holder for one queued task: a lookup key and three arguments.
''' </summary>
Public NotInheritable Class TaskInfo
	Public Key As String
	Public Arg1 As String
	Public Arg2 As String
	Public Arg3 As Object
End Class
