Imports System.Net
Imports BELREDOR.CALTANIA
Imports Newtonsoft.Json

''' <summary>
''' The company's allowed IP ranges (om_ip_range), held in memory: sign-in is refused from an address outside
''' every range that applies to all users (IPRangeUserType "A"); with no such range every address is allowed.
''' A range value is one address, "first-last", "address/prefix" or a pattern with "*".
''' </summary>
Public Class IPRangeHelper
    Private Shared _ranges As DTO.IPRange() = {}

    ''' <summary>Loads the ranges; gIsEnabledIPRange tells whether any are set.</summary>
    Public Shared Sub Init(isFirst As Boolean)
        Try
            _ranges = gLS.GetIPRangeList(gCOMPANYID)
            gIsEnabledIPRange = _ranges.Length > 0
        Catch ex As Exception
            AppendFile("IPRangeHelper.Init", ex)
        End Try
    End Sub

    Private Shared Function ToNumber(ip As IPAddress) As Decimal
        Dim b = If(ip.IsIPv4MappedToIPv6, ip.MapToIPv4(), ip).GetAddressBytes()
        Dim n As Decimal = 0
        For Each octet In b
            n = n * 256 + octet
        Next
        Return n
    End Function

    ''' <summary>True when the address falls in the range value.</summary>
    Public Shared Function InRange(ip As String, value As String) As Boolean
        Dim addr As IPAddress = Nothing
        If Not IPAddress.TryParse(ip, addr) Then Return False
        If addr.IsIPv4MappedToIPv6 Then addr = addr.MapToIPv4()
        For Each part In value.Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0)
            If part.Contains("*") Then
                If Text.RegularExpressions.Regex.IsMatch(addr.ToString(), "^" & Text.RegularExpressions.Regex.Escape(part).Replace("\*", "\d+") & "$") Then Return True
            ElseIf part.Contains("/") Then
                Dim p = part.Split("/"c)
                Dim net As IPAddress = Nothing
                If Not IPAddress.TryParse(p(0), net) OrElse net.AddressFamily <> addr.AddressFamily Then Continue For
                Dim bits = net.GetAddressBytes().Length * 8
                Dim size = Decimal.Truncate(CDec(Math.Pow(2, bits - CInt(p(1)))))
                If Decimal.Truncate(ToNumber(addr) / size) = Decimal.Truncate(ToNumber(net) / size) Then Return True
            Else
                Dim p = part.Split("-"c)
                Dim first As IPAddress = Nothing, last As IPAddress = Nothing
                If Not IPAddress.TryParse(p(0).Trim(), first) OrElse Not IPAddress.TryParse(p(p.Length - 1).Trim(), last) Then Continue For
                If first.AddressFamily <> addr.AddressFamily Then Continue For
                If ToNumber(addr) >= ToNumber(first) AndAlso ToNumber(addr) <= ToNumber(last) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>True when the user may sign in from this address; ipID is the range it fell in (0 if none).</summary>
    Public Shared Function IsValidIP(ip As String, ByRef ipID As Long, userID As Long, loginName As String) As Boolean
        ipID = 0
        Dim applying = _ranges.Where(Function(r) r.UserType = DTO.IPRangeUserType.ALL OrElse String.IsNullOrEmpty(r.UserType)).ToArray()
        If applying.Length = 0 Then Return True
        Dim found = applying.FirstOrDefault(Function(r) InRange(ip, r.Value))
        If found Is Nothing Then Return False
        ipID = found.IPRangeID
        Return True
    End Function

    ''' <summary>Answers the client with the company's ranges (JSON).</summary>
    Public Shared Sub SyncIPRange(user As BELREDOR.OMUser.User, m As BELREDOR.Packet.protocol.client.Message)
        m.Body = JsonConvert.SerializeObject(gLS.GetIPRangeList(gCOMPANYID))
        m.Swap()
        user.Send(m)
    End Sub
End Class
