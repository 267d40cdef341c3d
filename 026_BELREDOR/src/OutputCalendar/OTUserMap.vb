Namespace OutputCalendar
''' <summary>
''' The map between this server's users (om_user_id) and their Output Task cloud accounts
''' (ot_user_id, with the sign-in token), table om_ot_user_map. User lists are comma-separated ids.
''' </summary>
Public Class OTUserMap

    Private Shared Function ReadMap() As List(Of (OMUserID As Long, OTUserID As Long))
        Dim dt = OTDB.Select("select om_user_id, ot_user_id from om_ot_user_map")
        Return (From row In dt.AsEnumerable() Select (CLng(row("om_user_id")), CLng(row("ot_user_id")))).ToList()
    End Function

    Private Shared Function ParseIDs(users As String) As Long()
        Return users.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(u) IsNumeric(u)).Select(Function(u) CLng(u)).ToArray()
    End Function

    ''' <summary>
    ''' The mapped cloud ids of these cloud users, each with its server user id.
    ''' </summary>
    Public Function GetOTOMMapUsers(users As String) As Dictionary(Of Long, Long)
        Dim ids = ParseIDs(users)
        Return ReadMap().Where(Function(m) ids.Contains(m.OTUserID)).GroupBy(Function(m) m.OTUserID).ToDictionary(Function(g) g.Key, Function(g) g.First().OMUserID)
    End Function

    ''' <summary>
    ''' The mapped server ids of these server users, each with its cloud user id.
    ''' </summary>
    Public Function GetOMToOTMapUsers(users As String) As Dictionary(Of Long, Long)
        Dim ids = ParseIDs(users)
        Return ReadMap().Where(Function(m) ids.Contains(m.OMUserID)).GroupBy(Function(m) m.OMUserID).ToDictionary(Function(g) g.Key, Function(g) g.First().OTUserID)
    End Function

    ''' <summary>
    ''' The cloud ids of these server users.
    ''' </summary>
    Public Function GetOTMapUsers(users As String) As List(Of Long)
        Return GetOMToOTMapUsers(users).Values.ToList()
    End Function

    ''' <summary>
    ''' Sets the user's cloud account and token (one row per server user).
    ''' </summary>
    Public Sub AddUser(omUserID As Long, otUserID As Long, token As String)
        DeleteUser(CStr(omUserID))
        OTDB.Execute("INSERT INTO om_ot_user_map (om_user_id, ot_user_id, token) VALUES (@p0, @p1, @p2)", omUserID, otUserID, token)
    End Sub

    Public Sub DeleteUser(omUserID As String)
        OTDB.Execute("DELETE FROM om_ot_user_map WHERE om_user_id = @p0", CLng(omUserID))
    End Sub
End Class
End Namespace
