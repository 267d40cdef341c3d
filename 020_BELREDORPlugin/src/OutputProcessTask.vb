' Delegate type for a subroutine taking three String arguments and returning nothing.
Namespace BELREDOR.Plugin
Public Delegate Sub OutputProcessTaskDelegate(arg1 As String, arg2 As String, arg3 As String)
End Namespace
