Imports System.Net
Imports System.Net.Sockets
Public Class IPAddrHelper

    Public Shared Function IsIPAddress(addrString As String) As Boolean
        Dim parsedAddress As IPAddress = Nothing

        Return IPAddress.TryParse(addrString, parsedAddress)
    End Function

    ''' <summary>
    ''' Literal addresses, IPv4 or IPv6, are parsed directly with no DNS lookup.
    ''' </summary>
    Public Shared Function GetIPAddress(server As String) As IPAddress
        If IsIPAddress(server) Then
            Return IPAddress.Parse(server)
        End If
        Return GetIPAddressFromHostname(server)
    End Function

    Public Shared Function GetIPAddressFromHostname(hostname As String) As IPAddress
        Dim result As IPAddress = Nothing
        Try
            Dim ipHostInfo As IPHostEntry
            ' The first entry, of any address family, is only a fallback. Failures here, including
            ' an empty address list, are ignored.
            Try
                ipHostInfo = Dns.GetHostEntry(hostname)

                If ipHostInfo IsNot Nothing Then
                    result = ipHostInfo.AddressList(0)
                End If
            Catch ex2 As Exception
            End Try


            Dim ipAddr As IPAddress() = Dns.GetHostAddresses(hostname)
            For Each addr As IPAddress In ipAddr
                If addr.AddressFamily = AddressFamily.InterNetwork Then
                    Dim addrText = addr.ToString()

                    If addrText <> "0.0.0.0" AndAlso addrText <> "127.0.0.1" Then
                        result = addr
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function
End Class
