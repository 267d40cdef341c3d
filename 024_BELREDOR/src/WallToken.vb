''' <summary>
''' The Authorization-ot token of the Wall and Output API calls: the cloud sign-in token stored for a server user
''' (om_ot_user_map, written by OTUserMap.AddUser). Decrypt gives that user, or Nothing for an unknown token.
''' The stored tokens carry no expiry, so ExpireDate is the last day.
''' </summary>
Public Class WallToken
    Public UserID As Long
    Public UserName As String = String.Empty
    Public ExpireDate As Date = Date.MaxValue.Date

    Public Shared Function Decrypt(token As String) As WallToken
        If String.IsNullOrEmpty(token) Then Return Nothing
        Dim userID = New OutputCalendar.OTUserMap().GetOMUserID(token)
        If userID = 0 Then userID = New OutputCalendar.OTUserMap().GetOMUserID(Uri.UnescapeDataString(token))
        If userID = 0 Then Return Nothing
        Return New WallToken With {.UserID = userID, .UserName = gLS.GetUserDisplayName(userID)}
    End Function

    ''' <summary>The token in a form safe in a URL or JSON string (percent-escaped).</summary>
    Public Shared Function ReplaceSpecialToString(token As String) As String
        Return Uri.EscapeDataString(If(token, ""))
    End Function
End Class
