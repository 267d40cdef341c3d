' Groups four independent helpers: cached download of versioned metadata, CSV conversion, and two
' shared maintenance timers. DownloadMeta fetches a small descriptor and compares its version with
' the copy stored in company settings. Only when the versions differ does it fetch the payload at
' the descriptor's url, then it saves both texts together; GetMetaDatas refreshes first and then
' reads the stored payload. The CSV class builds text by reflecting over object properties and
' parses files into a DataTable whose header line fixes the column count. DailyTimer ticks every
' 30 minutes and runs its daily work on the first tick of each new day, while DelayTimer fires
' once.
Imports System.ServiceModel
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS
Imports BELREDOR.CALTANIA.DTO
Imports OM.Packet
Imports System.IO
Imports BELREDOR.CALTANIA
Imports OM.IOSPushNotification
Imports System.Text
Imports System.Web.Script.Serialization
Imports DDay.iCal
Imports DDay.iCal.Extensions
Imports OM.FileReader
Imports Newtonsoft.Json.Linq
Imports System.Threading

''' <summary>
''' Shape of the stored "CCMetaData" setting, filled by ToClassObject from the saved payload text.
''' </summary>
Public Class CCMetaData
    Public Property data As List(Of String)
    Public Property dataw As List(Of String)
    Public Property datac As List(Of String)
    Public Property datablc As List(Of String)
    Public Property dataDistance As Integer
    Public Property maxucnt As Long
End Class
Public Class CCMetaActions
    ''' <summary>
    ''' Empty responses and exceptions leave the stored settings unchanged; exceptions are only
    ''' logged.
    ''' </summary>
    Public Shared Sub DownloadMeta()
        Try
            Dim response As String = OnlineServerClientVersion.GetWebResponse("https://www.vendor.example")
            If String.IsNullOrEmpty(response) Then
                Exit Sub
            End If
            Dim json As CCMeta = response.ToClassObject(Of CCMeta)
            Dim stng As Settings = gLS.GetSettingsByBigType(gCOMPANYID, "CCMeta")
            If stng IsNot Nothing AndAlso Not String.IsNullOrEmpty(stng.BigValue) Then
                ' Val turns the version text into a number, so "2" and "2.0" compare equal and
                ' non-numeric text becomes 0; equal versions skip the payload download entirely.
                If Val(stng.BigValue.ToClassObject(Of CCMeta).version) = Val(json.version) Then
                    Exit Sub
                End If
            End If
            Dim data As String = OnlineServerClientVersion.GetWebResponse(json.url)
            If String.IsNullOrEmpty(data) Then
                Exit Sub
            End If
            ' Both settings are saved in one call, so the stored descriptor version advances only
            ' when a payload was actually received.
            Dim ls As New List(Of Settings)
            ' The raw descriptor text is stored, and the next call compares its version against
            ' it.
            ls.Add(New Settings With {.CompanyID = gCOMPANYID, .BigType = "CCMeta", .BigValue = response})
            ls.Add(New Settings With {.CompanyID = gCOMPANYID, .BigType = "CCMetaData", .BigValue = data})
            gLS.SaveSettings(ls)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when no payload is stored or on error; if the download fails, the previously
    ''' cached payload is still returned.
    ''' </summary>
    Public Shared Function GetMetaDatas() As CCMetaData
        Dim ccm As CCMetaData
        Try
            DownloadMeta()
            Dim stng As Settings = gLS.GetSettingsByBigType(gCOMPANYID, "CCMetaData")
            If stng IsNot Nothing AndAlso Not String.IsNullOrEmpty(stng.BigValue) Then
                ccm = stng.BigValue.ToClassObject(Of CCMetaData)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return ccm
    End Function
End Class

Public Class CSVImportExport
    Public Event ExportProgress()
    Public Property TextDelimiter As Char = ","c
    Public Property TextQualifiers As Char = """"c
    Public Property HasColumnHeaders As Boolean = True
    ''' <summary>
    ''' Takes an object array rather than a table and needs at least one element, because CreateRows
    ''' reads users(0).
    ''' </summary>
    Public Function CsvFromDatatable(users() As Object) As String
        Dim tbl As New System.Text.StringBuilder()
        CreateRows(users, tbl)
        Return tbl.ToString()
    End Function
    Private Function ReplaceCSVFormat(value As String) As String
        ' Doubles each qualifier, so a"b becomes a""b before it is wrapped in qualifiers.
        If Not String.IsNullOrEmpty(value) Then value = value.Replace(TextQualifiers.ToString(), TextQualifiers.ToString() & TextQualifiers.ToString())
        Return value
    End Function
    Private Sub CreateRows(users() As Object, tbl As System.Text.StringBuilder)
        ' Columns come from the first element's type, and every element is read through those same
        ' properties.
        Dim t As Type = users(0).GetType
        Dim prArr() As System.Reflection.PropertyInfo = t.GetProperties()
        For Each pr As System.Reflection.PropertyInfo In prArr
            tbl.Append(TextQualifiers & ReplaceCSVFormat(pr.Name) & TextQualifiers & TextDelimiter)
        Next
        ' Drops the trailing delimiter, so "a","b", becomes "a","b".
        If tbl.Length > 0 Then tbl.Remove(tbl.Length - 1, 1)
        tbl.AppendLine()
        For Each user As Object In users
            For Each pr As System.Reflection.PropertyInfo In t.GetProperties
                ' A Nothing property value is concatenated as an empty string, giving "" in that
                ' field.
                tbl.Append(TextQualifiers & ReplaceCSVFormat(pr.GetValue(user, Nothing)) & TextQualifiers & TextDelimiter)
            Next
            If tbl.Length > 0 Then tbl.Remove(tbl.Length - 1, 1)
            tbl.AppendLine()
        Next
        ' Raised once after all rows are written, not once per row.
        RaiseEvent ExportProgress()
    End Sub
    ''' <summary>
    ''' Shows a message and returns Nothing for a missing name or file; any exception is logged and
    ''' also yields Nothing.
    ''' </summary>
    Public Function CsvToDataTable(filename As String) As DataTable
        Try
            Dim dt As New DataTable
            If String.IsNullOrEmpty(filename) Then
                MsgBox("File is required!")
                Return Nothing
            End If
            If Not File.Exists(filename) Then
                MsgBox("File not exists!")
                Return Nothing
            End If
            Using sr As New StreamReader(filename, System.Text.Encoding.UTF8)
                ' The header decides the column count; every data line is later read up to that
                ' many fields.
                Dim fields() As String = SplitCsvLine(sr.ReadLine) ' read header fields
                For Each field As String In fields
                    dt.Columns.Add(ReplaceCsvValue(field))
                Next
                While Not sr.EndOfStream
                    ' The split uses a bare comma regardless of TextDelimiter, keeping commas inside
                    ' quoted fields; qualifiers are only stripped afterwards.
                    Dim dtRow() As String = SplitCsvLine(sr.ReadLine())
                    Dim row As DataRow = dt.NewRow()
                    ' A line with fewer fields than the header raises an exception, so the whole
                    ' result becomes Nothing; extra fields are ignored.
                    For i = 0 To fields.Length - 1
                        row(i) = ReplaceCsvValue(dtRow(i))
                    Next
                    dt.Rows.Add(row)
                End While
            End Using
            Return dt
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return Nothing
    End Function
    Private Function ReplaceCsvValue(val As String) As String
        ' Strips one enclosing pair of quotes and then unescapes doubled quotes, so "a""b" becomes
        ' a"b.
        If val.Length >= 2 AndAlso val.StartsWith("""") AndAlso val.EndsWith("""") Then val = val.Substring(1, val.Length - 2)
        Return val.Replace("""""", """")
    End Function
    ''' <summary>
    ''' Toggles quote state on each quote character and leaves the quotes in the parts: a,"b,c"
    ''' gives a and "b,c". An empty line gives one empty part.
    ''' </summary>
    Private Function SplitCsvLine(line As String) As String()
        Dim parts As New List(Of String)
        Dim start As Integer = 0
        Dim inQuotes As Boolean = False
        For i As Integer = 0 To line.Length - 1
            If line(i) = """"c Then
                inQuotes = Not inQuotes
            ElseIf line(i) = ","c AndAlso Not inQuotes Then
                parts.Add(line.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(line.Substring(start))
        Return parts.ToArray()
    End Function
End Class

Public Class DailyTimer
    Private Shared _dailyTimer As Timers.Timer
    ''' <summary>
    ''' Time of the last completed tick; the 1900 value marks that no tick has finished yet.
    ''' </summary>
    Private Shared _elpasedTime As Date
    Public Shared Sub Init()
        DailyTimerStart()
    End Sub
    Private Shared Sub DailyTimerStart()
        Try
            DailyTimerStop()
            _elpasedTime = #1/1/1900#
            _dailyTimer = New Timers.Timer
            _dailyTimer.Enabled = True
            _dailyTimer.AutoReset = True
            ' 30 minutes in milliseconds, which is 1,800,000.
            _dailyTimer.Interval = 30 * 60000
            AddHandler _dailyTimer.Elapsed, Sub() DailyTimerElapsed()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Private Shared Sub DailyTimerElapsed()
        Try
            ' Runs only on the first tick after Init, so the cleanup happens without waiting a
            ' day.
            If _elpasedTime.Year <= 1900 Then
                CallNowAndDailyFunctions()
                CsvLog.ArchiveChatLogs()
            End If
            ' Later ticks enter this block when the last tick fell on an earlier date: a tick at
            ' 23:50 followed by one at 00:20 gives a DateDiff of 1.
            If _elpasedTime.Year > 1900 AndAlso DateDiff(DateInterval.Day, _elpasedTime.Date, Now.Date) > 0 Then
                ' On a failed license check, an expired license disposes the company collection
                ' when the user limit is exceeded; otherwise listening and the timer stop. Either
                ' way Exit Sub skips the per-tick work and leaves _elpasedTime unchanged, so the
                ' next tick re-enters this block.
                If gIsTrailVersion OrElse gIsPartialVersion Then
                    If MainListener.CheckVersionLicense() = False Then
                        If gIsExpired Then
                            If CompanyCollection.CheckUserLicenseExceed() Then
                                CompanyCollection.Dispose()
                            End If
                        Else
                            AppendFile("DailyTimerElapsed-EndListen-InvalidLicense")
                            MainListener.EndListen()
                            DailyTimerStop()
                        End If
                        Exit Sub
                    End If
                    LicenseKeyValidationInterval.SendExpireNotification()
                End If
                NewVersionNotification.CheckVersions()
                MainListener.RecreateTempDir()
                MainListener.ThreadDeleteUnwantedNotes()
                CSActions.AssignServerUpdatedDates()
                CallNowAndDailyFunctions()
                Actions.DeleteEmptyOfflineMessagesDirectory()
                gLS.ResetAutoIncrmentUserStatusTable()
                CsvLog.ArchiveChatLogs()
            End If
            ' Per-tick work that runs every 30 minutes, after any daily block.
            MUCCollection.RemoveExpiredGroupChats()
            FileCollection.CloseInactiveFiles()
            DbDelayExecution.TimerElapsed()
            ToDoActiveUser.TimerElapsed()
            LeaveActions.CheckLeavesAvailable()
            TaskActions.ProcessRepeatTasks()
            ' Set last, so an exception earlier in the tick leaves the old time in place and the
            ' daily block is retried on the next tick.
            _elpasedTime = Now
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Private Shared Sub CallNowAndDailyFunctions()
        Try
            DeleteStatusHelper.DeleteUserStatus()
            ASActions.RemoveInactivePushConnections()
            DriveFileActions.DeleteExpiredDriveTrashFiles()
            gLS.DeleteOldDevicesInfo()
            TaskActions.DeleteFinishedEvents()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the field lets DailyTimerStart build a fresh timer, and it makes repeated stops
    ''' harmless.
    ''' </summary>
    Public Shared Sub DailyTimerStop()
        Try
            If _dailyTimer Is Nothing Then Exit Sub
            _dailyTimer.Stop()
            _dailyTimer.Enabled = False
            _dailyTimer = Nothing
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class

''' <summary>
''' One-shot variant that deletes user statuses 30 minutes after Init.
''' </summary>
Public Class DelayTimer
    Private Shared _delayTimer As Timers.Timer
    Public Shared Sub Init()
        DelayTimerStart()
    End Sub
    Private Shared Sub DelayTimerStart()
        Try
            DelayTimerStop()
            _delayTimer = New Timers.Timer
            _delayTimer.Enabled = True
            ' AutoReset False makes the timer fire only once.
            _delayTimer.AutoReset = False
            _delayTimer.Interval = 30 * 60000
            AddHandler _delayTimer.Elapsed, Sub() DelayTimerElapsed()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Private Shared Sub DelayTimerElapsed()
        Try
            ' Releases the timer before doing the work, so a later Init is needed to schedule
            ' another run.
            DelayTimerStop()
            DeleteStatusHelper.DeleteUserStatus()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
    Public Shared Sub DelayTimerStop()
        Try
            If _delayTimer Is Nothing Then Exit Sub
            _delayTimer.Stop()
            _delayTimer.Enabled = False
            _delayTimer = Nothing
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
