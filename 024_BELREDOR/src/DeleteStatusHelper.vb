Imports System.Globalization
Imports BELREDOR.CALTANIA

''' <summary>
''' Moves the status history of the days before today out of om_user_status into
''' StatusHistory\yyyyMMdd.csv (one file per local day, columns of CsvStatusHistoryEnum), where
''' CSActions.StatusHistoryRequest and ReportActions read it back; the emptied table then lets
''' ResetAutoIncrmentUserStatusTable start its ids again.
''' </summary>
Public NotInheritable Class DeleteStatusHelper
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub DeleteUserStatus()
        SyncLock _lock
            Try
                Dim before As Date = Now.Date.ToUniversalTime()
                Using db As New Entity.ServerDbContext(MainListener.ConnectionString(ConfigOpt.GetOption("DatabaseType", ServerDatabaseType.SQLITE)))
                    Dim rows = db.om_user_status.Where(Function(s) s.status_date < before).OrderBy(Function(s) s.status_date).ThenBy(Function(s) s.user_status_id).ToList()
                    If rows.Count = 0 Then Return
                    Dim ranges As DTO.IPRange() = gLS.GetIPRangeList(gCOMPANYID)
                    Dim users As New Dictionary(Of Long, DTO.User)
                    Dim folder As String = IO.Path.Combine(Environment.CurrentDirectory, "StatusHistory")
                    IO.Directory.CreateDirectory(folder)
                    For Each day In rows.GroupBy(Function(s) s.status_date.Value.ToLocalTime().Date)
                        Dim sb As New Text.StringBuilder
                        For Each s In day
                            If Not users.ContainsKey(s.user_id) Then users(s.user_id) = gLS.GetUser(s.user_id)
                            Dim u As DTO.User = users(s.user_id)
                            Dim network As DTO.IPRange = If(ranges, {}).FirstOrDefault(Function(r) r.NetworkID = s.network_id)
                            sb.AppendLine(String.Join(",", s.user_id, s.status_date.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                                                      Field(u?.DisplayName), Field(s.status), Field(network?.Name), Field(s.device_id), CBit(s.is_mobile.GetValueOrDefault()), Field(u?.LoginName)))
                        Next
                        IO.File.AppendAllText(IO.Path.Combine(folder, day.Key.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".csv"), sb.ToString())
                    Next
                    db.om_user_status.RemoveRange(rows)
                    db.SaveChanges()
                End Using
            Catch ex As Exception
                AppendFile(ex)
            End Try
        End SyncLock
    End Sub

    ' The escapes that CsvLog.ReadReplaceData undoes.
    Private Shared Function Field(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace(",", ">C>").Replace(vbCrLf, ">CRLF>").Replace(vbLf, ">CRLF>").Replace(vbCr, ">CRLF>").Replace("""", ">DOQS>")
    End Function
End Class
