Imports System.Net
Imports System.Net.Sockets

Public Class TIPAddrHelper
    Private Shared Function IsIPAddress(ByVal addrString As String) As Boolean
        Dim parsed As IPAddress = Nothing
        Return IPAddress.TryParse(addrString, parsed)
    End Function

    ''' <summary>
    ''' Literal addresses are parsed directly. Host names are resolved by DNS, and only the first
    ''' returned address is used. Lookup failures surface as exceptions.
    ''' </summary>
    Public Shared Function GetIPAddress(ByVal server As String) As IPAddress
        If IsIPAddress(server) Then
            Return IPAddress.Parse(server)
        Else
            Return Dns.GetHostEntry(server).AddressList(0)
        End If
    End Function

End Class
