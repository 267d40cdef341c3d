' Two IStoreLog implementations differ only in period size: MonthlyStoreLog keys CSV files and
' folders by yyyyMM, and DailyStoreLog keys them by yyyyMMdd. ReadLog walks forward one period at
' a time and gathers the rows that CsvLog.ReadLog returns for each period key, while GetNextDate
' steps one period backwards. Offline messages are recorded separately and later merged into read
' results; only the daily variant de-duplicates them and marks them unread. Every method logs
' exceptions through Func.AppendFile and swallows them, returning a fallback value instead.
Imports System.Globalization
Imports BELREDOR.ValvaTec

Public Class MonthlyStoreLog
    Implements IStoreLog

    Public Function GetFileName(dt As Date, Optional type As String = "") As String Implements IStoreLog.GetFileName
        Dim filename As String = Nothing
        Try
            ' The invariant culture keeps the digits and calendar fixed whatever the machine
            ' settings are; a type "X" yields "X", then a four-digit year and a two-digit month,
            ' then ".csv".
            filename = String.Format("{0}{1}.csv", type, dt.ToString("yyyyMM", CultureInfo.InvariantCulture))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return filename
    End Function

    Public Function GetDirName(dt As Date) As String Implements IStoreLog.GetDirName
        Dim dirName As String = Nothing
        Try
            dirName = dt.ToString("yyyyMM", CultureInfo.InvariantCulture)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return dirName
    End Function

    Public Function GetFileDate(filenameWithoutExtension As String) As Date Implements IStoreLog.GetFileDate
        ' If the conversion throws, fileDate keeps its default value, Date.MinValue.
        Dim fileDate As Date
        Try
            fileDate = CsvCommon.ConvertFileNameToDate(filenameWithoutExtension)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return fileDate
    End Function

    Public Function IsMatchEndDate(endDate As Date, prevDate As Date) As Boolean Implements IStoreLog.IsMatchEndDate
        Try
            ' Only the month number is compared, not the year, so two dates twelve months apart
            ' also match.
            If endDate.Month = prevDate.Month Then
                Return True
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return False
    End Function

    Public Function ReadLog(logPath As String, sDate As Date, eDate As Date) As List(Of CsvLogDetails) Implements IStoreLog.ReadLog
        Try
            Dim logDetails As New List(Of CsvLogDetails)
            Dim temp As List(Of CsvLogDetails)
            Dim d As Date = sDate

            ' DateDiff counts calendar-month boundaries, so the loop runs once for each month from
            ' sDate's month through eDate's month inclusive, whatever the day of month. Each call
            ' receives the whole sDate to eDate range rather than that month's bounds. If sDate is
            ' after eDate, the loop does not run and an empty list is returned.
            Do While (DateDiff(DateInterval.Month, d.Date, eDate.Date) >= 0)
                temp = CsvLog.ReadLog(logPath, d.ToString("yyyyMM", CultureInfo.InvariantCulture), sDate.Date, eDate.Date)
                If temp IsNot Nothing Then
                    logDetails.AddRange(temp)
                End If
                d = d.AddMonths(1)
            Loop

            Return logDetails
        Catch ex As Exception
            Func.AppendFile("ReadLog", ex)
        End Try
        ' This is reached only when an exception escapes the loop.
        Return Nothing
    End Function

    Public Sub WriteOfflineMessageIDLog(companyID As Integer, folderName As String, logD As CsvLogDetails) Implements IStoreLog.WriteOfflineMessageIDLog
        Try
            ' Only the message ID is passed on, so the rest of logD is ignored here.
            CsvLog.WriteOfflineMessageIDLog(companyID, folderName, logD.MessageID)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Function MergeOfflineMessages(logDetails As List(Of CsvLogDetails), offlineLogDetails As List(Of CsvLogDetails)) As List(Of CsvLogDetails) Implements IStoreLog.MergeOfflineMessages
        Try
            ' A Nothing logDetails is replaced by the offline list itself. Otherwise the offline
            ' rows are appended in place to the caller's list, with no de-duplication or unread
            ' marking. A Nothing offline list makes AddRange throw, and logDetails is then
            ' returned unchanged.
            If logDetails Is Nothing Then
                logDetails = offlineLogDetails
            Else
                logDetails.AddRange(offlineLogDetails)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return logDetails
    End Function

    Public Function GetNextDate(dt As Date) As Date Implements IStoreLog.GetNextDate
        Try
            ' This moves one month back, not forward. DateAdd clamps the day, so a day past the
            ' end of the earlier month becomes its last day. If DateAdd throws, the function falls
            ' through and returns the default Date.
            Return DateAdd(DateInterval.Month, -1, dt)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

End Class

Public Class DailyStoreLog
    Implements IStoreLog

    Public Function GetFileName(dt As Date, Optional type As String = "") As String Implements IStoreLog.GetFileName
        Dim filename As String = Nothing
        Try
            ' This matches the monthly naming but adds the two-digit day, giving one file per
            ' calendar day.
            filename = String.Format("{0}{1}.csv", type, dt.ToString("yyyyMMdd", CultureInfo.InvariantCulture))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return filename
    End Function

    Public Function GetDirName(dt As Date) As String Implements IStoreLog.GetDirName
        Dim dirName As String = Nothing
        Try
            dirName = dt.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return dirName
    End Function

    Public Function GetFileDate(filenameWithoutExtension As String) As Date Implements IStoreLog.GetFileDate
        Dim fileDate As Date
        Try
            fileDate = CsvCommon.ConvertFileNameToDate(filenameWithoutExtension)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return fileDate
    End Function

    Public Function IsMatchEndDate(endDate As Date, prevDate As Date) As Boolean Implements IStoreLog.IsMatchEndDate
        Try
            ' Only the day of month is compared, so the same day in different months also matches.
            If endDate.Day = prevDate.Day Then
                Return True
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return False
    End Function

    Public Function ReadLog(logPath As String, sDate As Date, eDate As Date) As List(Of CsvLogDetails) Implements IStoreLog.ReadLog
        Try
            Dim logDetails As New List(Of CsvLogDetails)
            Dim temp As List(Of CsvLogDetails)
            Dim d As Date = sDate

            ' The loop runs once for each calendar day from sDate through eDate inclusive,
            ' ignoring the time of day. A three-day span therefore makes three CsvLog.ReadLog
            ' calls with consecutive yyyyMMdd keys.
            Do While (DateDiff(DateInterval.Day, d.Date, eDate.Date) >= 0)
                temp = CsvLog.ReadLog(logPath, d.ToString("yyyyMMdd", CultureInfo.InvariantCulture), sDate.Date, eDate.Date)
                If temp IsNot Nothing Then
                    logDetails.AddRange(temp)
                End If
                d = d.AddDays(1)
            Loop

            Return logDetails
        Catch ex As Exception
            Func.AppendFile("ReadLog", ex)
        End Try
        Return Nothing
    End Function

    Public Sub WriteOfflineMessageIDLog(companyID As Integer, folderName As String, logD As CsvLogDetails) Implements IStoreLog.WriteOfflineMessageIDLog
        Try
            ' Unlike the monthly variant, this writes the whole record to the folder
            ' gOFFLINEPATH\companyID\folderName.
            CsvLog.WriteMessageLog(IO.Path.Combine(gOFFLINEPATH, CStr(companyID), folderName), logD)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Function MergeOfflineMessages(logDetails As List(Of CsvLogDetails), offlineLogDetails As List(Of CsvLogDetails)) As List(Of CsvLogDetails) Implements IStoreLog.MergeOfflineMessages
        Dim existingMessageId As String()
        Dim logDetailsTemp As List(Of CsvLogDetails)

        Dim offLogMessageId As String()

        Try
            ' Rows already in logDetails whose ID also appears offline are flagged IsUnread "2" in
            ' place, and their offline copies are then dropped so that each such ID appears once.
            ' For example, log IDs {A,B} and offline IDs {B,C} leave B flagged and only C to
            ' append. A Nothing offline list makes Select throw here.
            If logDetails IsNot Nothing AndAlso logDetails.Count > 0 Then
                '# Find existing messages which triggers SDN message but read in different day.
                existingMessageId = offlineLogDetails.Select(Function(offLog) offLog.MessageID).ToArray()
                logDetailsTemp = logDetails.Where(Function(log) existingMessageId.Contains(log.MessageID)).ToList()

                '# Mark the existing messages to unread
                If logDetailsTemp IsNot Nothing AndAlso logDetailsTemp.Count > 0 Then
                    For Each log As CsvLogDetails In logDetailsTemp
                        log.IsUnread = "2"
                    Next

                    '# Find offline messages which triggers SDN message but read in different day.
                    offLogMessageId = logDetailsTemp.Select(Function(offLog) offLog.MessageID).ToArray()
                    offlineLogDetails = offlineLogDetails.Where(Function(log) Not offLogMessageId.Contains(log.MessageID)).ToList()
                End If
            End If


            ' Every remaining offline row is flagged "2". The rows are then appended, or they
            ' become the result when logDetails is Nothing. An empty but non-Nothing logDetails
            ' skips the de-duplication step above and simply receives them all.
            If offlineLogDetails IsNot Nothing AndAlso offlineLogDetails.Count > 0 Then

                '# Mark the offline messages to unread
                For Each offLog As CsvLogDetails In offlineLogDetails
                    offLog.IsUnread = "2"
                Next

                If logDetails Is Nothing Then
                    logDetails = offlineLogDetails
                Else
                    logDetails.AddRange(offlineLogDetails)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        ' After an exception, logDetails is returned in whatever state it had reached, so it may
        ' already hold rows flagged "2".
        Return logDetails
    End Function

    Public Function GetNextDate(dt As Date) As Date Implements IStoreLog.GetNextDate
        Try
            ' This moves one day back; an exception falls through and returns the default Date.
            Return DateAdd(DateInterval.Day, -1, dt)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

End Class
