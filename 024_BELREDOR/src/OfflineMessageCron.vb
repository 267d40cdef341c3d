' Periodically emails users a digest of messages from their online chat logs written since the
' previous run. Reset loads the SMTP settings. When a server is configured, it starts a timer set
' to EmailCronTime minutes and runs one pass immediately; otherwise it stops the timer. Each pass
' reads the user list and the CSV logs, keeps entries created since the stored last-run time, and
' builds one mail per user through EmailLogs. It then stores the new run time. _runLock keeps
' passes from overlapping.
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA

Public Class OfflineMessageCron

    ''' <summary>
    ''' Nothing means the job is not scheduled, and StartTimer relies on that to avoid creating a
    ''' second timer.
    ''' </summary>
    Private Shared _jobTimer As System.Timers.Timer
    Private Shared _smtp As SMTPSettings

    ''' <summary>
    ''' _lock serialises Init only; Reset called directly runs outside it.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared ReadOnly _runLock As New Object()

    Public Shared Sub Init()
        Try
            SyncLock _lock
                ' A repeated Init neither restarts the timer nor runs an extra pass.
                If _jobTimer IsNot Nothing Then
                    Return
                End If
                Reset()
            End SyncLock
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Public Shared Sub Reset()
        Try
            LoadSMTPSettings()
            If _smtp IsNot Nothing AndAlso Not String.IsNullOrEmpty(_smtp.Server) Then
                ' A pass runs immediately only when a new timer was created. A Reset while the
                ' timer is already running reloads the SMTP settings but skips that pass.
                If StartTimer() Then TimerElapsed()
            Else
                StopTimer()
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Shared Sub LoadSMTPSettings()
        Try
            _smtp = MailHelper.GetSMTPSettings(gLS)
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Shared Function StartTimer() As Boolean
        Try
            ' An empty EmailCronTime disables the job and stops any running timer.
            Dim cronTime As String = ConfigOpt.GetOption("EmailCronTime", "")
            If String.IsNullOrEmpty(cronTime) Then
                StopTimer()
                Return False
            End If
            If _jobTimer IsNot Nothing Then Return False

            Dim iCronTime As Int16
            ' A value that fails to parse leaves iCronTime at 0. For example, "15" gives 900000
            ' ms, while 0 or a negative value makes the Interval setter throw, which is logged,
            ' and the function returns False.
            Int16.TryParse(cronTime, iCronTime)
            Dim timer As New System.Timers.Timer
            timer.Interval = 60000 * iCronTime
            ' Elapsed fires on a thread-pool thread; TimerElapsed skips a tick while a run is
            ' still in progress.
            AddHandler timer.Elapsed, AddressOf TimerElapsed
            timer.Enabled = True
            _jobTimer = timer
            Return True
        Catch ex As Exception
            AppendLog("OfflineCron-StartTimer", ex)
        End Try
    End Function

    Private Shared Sub StopTimer()
        Try
            If _jobTimer Is Nothing Then Return
            _jobTimer.[Stop]()
            _jobTimer.Enabled = False
            _jobTimer = Nothing
        Catch ex As Exception
            AppendLog("OfflineCron-StopTimer", ex)
        End Try
    End Sub

    Private Shared Sub TimerElapsed()
        Try
            ' TryEnter with no timeout returns at once, and the Finally below releases the lock
            ' even when DoProcess throws.
            If Not System.Threading.Monitor.TryEnter(_runLock) Then Return
            Try
                DoProcess()
            Finally
                System.Threading.Monitor.Exit(_runLock)
            End Try
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Shared Sub DoProcess()
        Try
            If Constants.gTrace Then TraceLog.Write("OfflineMessageCron-DoProcess")
            ' Reloading picks up the last-run time and any option changed since the previous pass.
            ConfigOpt.Reload()

            Dim lastJobTime As String = ConfigOpt.GetOption("LastOfflineMessageCronTime", "")
            Dim iCOMPANYID As Long = gCOMPANYID
            Dim allUsers As DTO.User() = gLS.GetUserList(iCOMPANYID)
            Dim offlineLogPath = System.IO.Path.Combine(gOFFLINEPATH, CStr(iCOMPANYID))
            Dim currentDateTime As DateTime = Now.ToUniversalTime()
            ' The name is "O" followed by the four-digit UTC year and two-digit month, so only the
            ' current month's offline-ID file is consulted.
            Dim offlineFileName As String = String.Format("{0}{1}.csv", "O", currentDateTime.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture))
            Dim fileName As String = String.Format("{0}.csv", currentDateTime.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture))

            Dim company As CompanyLog = CompanyLogCollection.GetCompanyLog(iCOMPANYID)

            Dim oldJobDateTime As DateTime
            ' Without a stored time, the 1900 cutoff lets every log entry qualify.
            If String.IsNullOrEmpty(lastJobTime) Then
                oldJobDateTime = #1/1/1900#
            Else
                ' The time is stored in local form, so it is converted back to UTC before
                ' comparison.
                oldJobDateTime = ConvertDateString(lastJobTime).ToUniversalTime
            End If
            ' loadPrePeriod is never assigned, so every ReadLog call receives False.
            Dim loadPrePeriod As Boolean
            ' With log saving on, only users who have an email address and offline IDs this month
            ' are considered, and online entries are narrowed to those IDs. Otherwise every user's
            ' online entries since the last run are mailed, and users without an address are
            ' dropped later in SendMailtoUser.
            If company IsNot Nothing AndAlso company.IsSaveLog Then
                For Each user As DTO.User In allUsers
                    If String.IsNullOrEmpty(user.Email) Then Continue For

                    Dim offlineMessagesInOnlineLogs As List(Of CsvLogDetails) = Nothing

                    Dim offlineDetailList As List(Of CsvMessageOfflineLogDetails) = Nothing
                    Dim offLogFname As String = System.IO.Path.Combine(offlineLogPath, CStr(user.UserID), offlineFileName)
                    offlineDetailList = CsvLog.OfflineMessageIDReadLog(offLogFname)

                    If offlineDetailList Is Nothing OrElse offlineDetailList.Count = 0 Then Continue For

                    offlineMessagesInOnlineLogs = CsvLog.ReadLog(iCOMPANYID, user.UserID, String.Empty, CsvLogFile.Online, 0, 0, currentDateTime, False, loadPrePeriod, #1/1/1900#, "", #1/1/1900#)

                    If offlineMessagesInOnlineLogs Is Nothing Then Continue For

                    Dim offmsgIDs As String() = (From offLog In offlineDetailList
                                                 Select offLog.MessageID).ToArray()
                    If offmsgIDs Is Nothing OrElse offmsgIDs.Count <= 0 Then Continue For

                    ' An entry is kept only if its MessageID is among the offline IDs and it was
                    ' created at or after the previous run.
                    Dim offLogs As List(Of CsvLogDetails) = (From log In offlineMessagesInOnlineLogs Where offmsgIDs.Contains(log.MessageID) AndAlso ConvertDateString(log.CreatedTime) >= oldJobDateTime).ToList

                    If offLogs Is Nothing OrElse offLogs.Count <= 0 Then Continue For

                    FrameMessages(allUsers, user, offLogs)
                Next
            Else
                For Each user As DTO.User In allUsers
                    Dim offlineMessagesInOnlineLogs As List(Of CsvLogDetails) = Nothing

                    offlineMessagesInOnlineLogs = CsvLog.ReadLog(iCOMPANYID, user.UserID, String.Empty, CsvLogFile.Online, 0, 0, currentDateTime, False, loadPrePeriod, #1/1/1900#, "", #1/1/1900#)

                    If offlineMessagesInOnlineLogs Is Nothing Then Continue For
                    Dim offLogs As List(Of CsvLogDetails) = (From log In offlineMessagesInOnlineLogs Where ConvertDateString(log.CreatedTime) >= oldJobDateTime).ToList

                    If offLogs Is Nothing OrElse offLogs.Count <= 0 Then Continue For

                    FrameMessages(allUsers, user, offLogs)
                Next
            End If

            ' The run time is recorded even when no mail was sent. If an exception occurs earlier,
            ' the time is not updated, so the next pass covers the same period again.
            ConfigOpt.SetOption("LastOfflineMessageCronTime", CStr(currentDateTime.ToLocalTime()))
            ConfigOpt.Store()
        Catch ex As Exception
            AppendLog("OfflineCron-TimerElapsed", ex)
        End Try
    End Sub

    Private Shared Sub FrameMessages(allUsers As DTO.User(), toUser As DTO.User, offlineMessagesInOnlineLogs As List(Of CsvLogDetails))
        Try
            If offlineMessagesInOnlineLogs Is Nothing Then Return

            Dim mailLogs As New EmailLogs
            mailLogs.Convert(allUsers, toUser.UserID, offlineMessagesInOnlineLogs)
            ' No mail goes out when Convert yields no messages.
            If mailLogs.TotalMessages = 0 Then Return

            Dim body As String = mailLogs.GetLogs

            If Not String.IsNullOrEmpty(body) Then
                Dim subject As String
                ' The subject switches between singular and plural, so three messages give "You
                ' have 3 offline messages".
                Select Case mailLogs.TotalMessages
                    Case 1
                        subject = "You have 1 offline message"
                    Case Else
                        subject = $"You have {mailLogs.TotalMessages} offline messages"
                End Select
                SendMailtoUser(toUser.Email, body, subject)
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Shared Sub SendMailtoUser(ByVal toEmail As String, ByVal body As String, ByVal subject As String)
        Try
            ' A missing body, missing address or missing settings returns without sending or
            ' logging anything.
            If String.IsNullOrEmpty(body) OrElse String.IsNullOrEmpty(toEmail) OrElse _smtp Is Nothing Then Return
            MailHelper.SendMail(_smtp.Server, _smtp.UserName, _smtp.Password, _smtp.FromName, _smtp.FromEmail, _smtp.Port, _smtp.IsSSL, toEmail, subject, body, True)
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

End Class
