' Constructing a ReleaseMemory trims the current process's working set through two kernel32 calls;
' the object holds no state.
Imports System.Runtime.InteropServices

Namespace BELREDOR.Plugin
Public Class ReleaseMemory
    <DllImport("KERNEL32.DLL", EntryPoint:="SetProcessWorkingSetSize", SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Friend Shared Function SetProcessWorkingSetSize(ByVal pProcess As IntPtr, _
            ByVal dwMinimumWorkingSetSize As IntPtr, _
            ByVal dwMaximumWorkingSetSize As IntPtr) As Boolean
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="GetCurrentProcess", SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Friend Shared Function GetCurrentProcess() As IntPtr
    End Function

    Sub New()
        ' Passing -1 for both sizes asks Windows to remove as many pages as possible from the
        ' working set; the Boolean result is ignored.
        SetProcessWorkingSetSize(GetCurrentProcess(), New IntPtr(-1), New IntPtr(-1))
    End Sub
End Class
End Namespace
