Imports ICSharpCode.SharpZipLib.Zip
Imports BELREDOR
Imports BELREDOR.Packet
Imports BELREDOR.OMUser
Imports BELREDOR.ValvaTec

''' <summary>
''' Collects a user's or room's CSV log files into a zip in gTempPath and offers it back to the
''' requester as a silent file transfer.
''' </summary>
Public Class UploadLogs

    ' Message from client as 
    ' <message to="..." from="...">
    '   <getlogs searchText="" sdate="startdate" edate="end date" month="1"/>
    ' </message>  

    Public Shared Sub RequestDownloadLogs(cUser As User, m As protocol.client.Message)
        ' The reply goes out first, with the zip file name in the body when one was made. The
        ' transfer offer follows, and only when the zip exists.
        Try
            Dim toUsername As String = m.[From].User
            Dim roomName As String = String.Empty
            ' Without a cid attribute, companyID stays 0, which selects the folder for company 0.
            Dim companyID As Long
            Dim month As Short = 1
            Dim sessionId As String
            Dim needActivityLog, needStarMessagedLog, needViewCentralLog, isReportLog As Boolean
            Dim fromJid As Jid = m.[From]
            ' 1900 acts as "no date". MakeZipFile trims by date only when both years are later
            ' than 1900.
            Dim startLogDate As DateTime = New DateTime(1900, 1, 1)
            Dim endLogDate As DateTime = New DateTime(1900, 1, 1)

            sessionId = m.GetAttribute("sid")
            ' Each option is switched on by the mere presence of its attribute, so
            ' activitylog="false" still includes activity logs.
            needActivityLog = m.HasAttribute("activitylog")
            needStarMessagedLog = m.HasAttribute("starlog")
            needViewCentralLog = m.HasAttribute("viewcentrallog")
            isReportLog = m.HasAttribute("report")

            Dim textSearch As String = m.GetAttribute("searchtext")
            Dim pluginid As String = m.GetAttribute("pluginid")
            ' Temp set the searchtext of reportsearch to normal if required from user
            If textSearch Is Nothing Then
                textSearch = String.Empty
            End If


            ' for export from viewcentral view
            If m.HasAttribute("cid") Then
                Long.TryParse(m.GetAttribute("cid"), companyID)
            End If

            ' here we need the companyID for ViewCentral job, the cid field will 
            ' direct things to that corresponding folder

            If m.HasAttribute("month") Then
                Short.TryParse(m.GetAttribute("month"), month)
            End If

            If m.HasAttribute("rooms") Then
                roomName = m.GetAttribute("rooms")
            End If


            ' In view-central and report modes the folder comes from the To JID, and To also
            ' becomes the sender of the offer. For a report to a JID whose bare form contains
            ' "conference.", the whole bare JID is the folder name; otherwise only its user part
            ' is used.
            If needViewCentralLog = True OrElse isReportLog = True Then

                If m.[To] IsNot Nothing Then
                    If isReportLog = True Then
                        If m.[To].Bare.Contains("conference.") Then
                            toUsername = m.[To].Bare
                        Else
                            toUsername = m.[To].User
                        End If
                    Else
                        toUsername = m.[To].User
                    End If

                    fromJid = m.[To]
                End If

                ' Dates are read only in these two modes, so plain requests are never trimmed by
                ' date.
                If m.HasAttribute("sdate") Then
                    ConvertDateStringAndAssign(m.GetAttribute("sdate"), startLogDate)
                End If

                If m.HasAttribute("edate") Then
                    ConvertDateStringAndAssign(m.GetAttribute("edate"), endLogDate)
                End If

            End If


            ' MakeZipFile fills this ByRef, but only when it trims by date; otherwise it stays 0.
            Dim reminingFiles As Short = 0
            Dim zipResult As String = MakeZipFile(companyID, toUsername, month, roomName, needActivityLog, needStarMessagedLog, startLogDate, endLogDate, textSearch, reminingFiles)

            If Not String.IsNullOrEmpty(zipResult) Then
                m.Body = IO.Path.GetFileName(zipResult)
            End If

            m.Swap()
            ' The room list is removed so it is not echoed back in the reply.
            m.RemoveAttribute("rooms")
            cUser.Send(m)

            If Not IO.File.Exists(zipResult) Then
                Return
            End If

            Using ff = IO.File.OpenRead(zipResult)
                Dim si As OfflineFileSIInfo = New OfflineFileSIInfo With {
                    .FromJid = fromJid,
                    .ToJid = m.[To],
                    .SilentMode = True,
                    .Filename = IO.Path.GetFileName(zipResult),
                    .FullPath = zipResult,
                    .OfflineEvent = False,
                    .FileLength = ff.Length,
                    .IsDownloadLog = True,
                    .CustomFolder = "Temp\DownloadLogs",
                    .SessionID = sessionId,
                    .IsViewCentralLog = needViewCentralLog,
                    .IsReportLog = isReportLog,
                    .ReminaingFilesCount = reminingFiles,
                    .PluginID = pluginid
                }

                SSActions.SendSiIq(cUser, si, Nothing)
            End Using

        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ' This function makes the necessary zip file for the user that 
    ' wants to download logs from 
    Public Shared Function MakeZipFile(companyID As Long, folderName As String, month As Short, Optional rooms As String = "",
                                       Optional needActivityLog As Boolean = False, Optional needStarMessagedLog As Boolean = False,
                                       Optional startLogDate As Date = #1/1/1900#, Optional endLogDate As Date = #1/1/1900#, Optional searchText As String = "", Optional ByRef reminaingFilesCount As Short = 0) As String
        ' Looks in <company log path>\<companyID>\<folderName>, plus one sibling folder per listed
        ' room, for main, activity and starred logs. Each room's files go into its own subfolder
        ' of the temporary folder, and the result is zipped with recursion.
        Dim result As String = String.Empty
        Try

            Dim userComFolder As String = IO.Path.Combine(CsvLog.GetCompanyLogPath(companyID), companyID)
            Dim searchFolder As String = IO.Path.Combine(userComFolder, folderName)
            ' A folderName that resolves outside the company folder, such as "..\x", yields no
            ' zip.
            If Not IsWithinFolder(userComFolder, searchFolder) Then
                Return String.Empty
            End If
            Dim currentDate As Date = Now.Date
            ' month is how many months to go back, and -1 is treated as 0 (the current month
            ' only). The cutoff is then moved to day 1, so month 3 requested in month M keeps
            ' files from day 1 of month M-3.
            Dim increaseMonth As Short = month * -1
            If month = -1 Then
                increaseMonth = 0
            End If

            Dim toDate As Date = DateAdd(DateInterval.Month, increaseMonth, currentDate).Date
            ' For example, folder "bob", month 1 at 09:30:15 gives "bob1093015".
            Dim downloadFileName As String = folderName & month & Now.ToString("HHmmss")

            Dim tempPath As String = IO.Path.Combine(gTempPath, downloadFileName)
            Dim includingMonth As Boolean = False

            ' With month 0, CopyFiles ignores the cutoff and copies every listed file, starred
            ' ones included.
            If month = 0 Then
                'means for all files Y1234 Z1234
                includingMonth = True
            End If

            'create the result path which will be returned
            result = IO.Path.Combine(gTempPath, $"{downloadFileName}.zip")

            'reset the toDate for daily pattern for 11XXX
            toDate = New Date(toDate.Year, toDate.Month, 1)

            Dim logFiles() As IO.FileInfo
            Dim fileCount As Short = 0

            If IO.Directory.Exists(searchFolder) Then
                ' Y0002 X0012 --> Y0002 X0001 
                logFiles = CsvLog.GetLogFiles(searchFolder)

                ' startLogDate is passed ByRef, so during a text search it has moved to the date
                ' of the last file examined. The remaining count uses that moved date, and the
                ' cutoff becomes day 1 of its month.
                If startLogDate.Year > 1900 AndAlso endLogDate.Year > 1900 Then
                    Dim trimmedFiles = TrimFiles(logFiles, startLogDate, endLogDate, searchText)
                    reminaingFilesCount = GetRemainingFileCount(logFiles, startLogDate)
                    toDate = New Date(startLogDate.Year, startLogDate.Month, 1)
                    logFiles = trimmedFiles
                End If

                ' The temporary folder is cleared and created only when the user's folder exists.
                ' Room subfolders are created separately below.
                DeleteDir(tempPath)
                CreateDir(tempPath)
                If logFiles.Count > 0 Then
                    fileCount += logFiles.Count
                    CopyFiles(logFiles, toDate, tempPath, includingMonth, False)
                End If

                If needActivityLog Then
                    logFiles = CsvLog.GetActivityLogFiles(searchFolder)
                    If logFiles.Count > 0 Then
                        fileCount += logFiles.Count
                        CopyFiles(logFiles, toDate, tempPath, includingMonth, False)
                    End If
                End If

                If needStarMessagedLog Then
                    logFiles = CsvLog.GetStarredMessageLogFiles(searchFolder)
                    ' Only the starred-log list is checked for Nothing before use.
                    If logFiles IsNot Nothing AndAlso logFiles.Count > 0 Then
                        fileCount += logFiles.Count
                        CopyFiles(logFiles, toDate, tempPath, includingMonth, True)
                    End If
                End If

            End If

            ' check for chatroom logs
            If Not String.IsNullOrEmpty(rooms) Then
                Dim roomPath, compRoomLogPath As String
                Dim availableRooms = rooms.Split(",")

                For Each room In availableRooms
                    compRoomLogPath = IO.Path.Combine(userComFolder, room)

                    ' Each room name goes through the same containment check. A name that fails
                    ' the check, or whose folder does not exist, is skipped silently.
                    If IsWithinFolder(userComFolder, compRoomLogPath) AndAlso IO.Directory.Exists(compRoomLogPath) Then
                        logFiles = CsvLog.GetLogFiles(compRoomLogPath)
                        roomPath = IO.Path.Combine(tempPath, room)
                        DeleteDir(roomPath)
                        CreateDir(roomPath)
                        If logFiles.Count > 0 Then
                            fileCount += logFiles.Count
                            CopyFiles(logFiles, toDate, roomPath, includingMonth, False)
                        End If

                        If needActivityLog Then
                            logFiles = CsvLog.GetActivityLogFiles(compRoomLogPath)
                            If logFiles.Count <> 0 Then
                                fileCount += logFiles.Count
                                CopyFiles(logFiles, toDate, roomPath, includingMonth, False)
                            End If
                        End If
                    End If
                Next
            End If

            ' fileCount counts listed files, not successful copies, so a zip can be attempted even
            ' when some copies failed.
            If fileCount > 0 Then
                ' Recursion is on so that room subfolders are included in the archive.
                Dim fz As New FastZip
                ' The tag tells fastzip the sub folder exists
                fz.CreateZip(result, tempPath, True, String.Empty, String.Empty)
            Else
                result = String.Empty
            End If
            DeleteDir(tempPath)

        Catch ex As Exception
            AppendFile(ex)
            result = String.Empty
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Walks files in array order and stops at the first one dated before the start. Only files
    ''' ahead of that point are ever kept.
    ''' </summary>
    Private Shared Function TrimFiles(allFiles() As IO.FileInfo, ByRef startLogDate As Date, ByRef endLogDate As Date, Optional searchText As String = "")
        Try
            Dim fileDate As Date
            Dim logName As String
            Dim result As New List(Of IO.FileInfo)

            Dim isSearchText As Boolean = Not String.IsNullOrEmpty(searchText)
            Dim noOfmessageFound As Short = 0, messageCount As Short = 0

            For Each file In allFiles
                ' Every "X" is removed before the date lookup, so "X1234" is passed as "1234".
                logName = Replace(IO.Path.GetFileNameWithoutExtension(file.Name), "X", String.Empty)
                fileDate = gIStoreLog.GetFileDate(logName)

                ' In search mode the date-range checks below never run. The block skips files
                ' newer than the end, keeps files containing the text and stops once at least 10
                ' matches are counted in total.
                If isSearchText Then

                    If fileDate > endLogDate Then
                        ' this file is not required
                        Continue For
                    End If

                    ' check the message existence
                    startLogDate = fileDate
                    If CsvLog.CheckMessageExists(file.FullName, searchText, messageCount) Then
                        result.Add(file)
                    End If
                    noOfmessageFound += messageCount
                    If noOfmessageFound < 10 Then
                        Continue For
                    End If
                    Exit For
                End If

                ' start log dates lies between fileDate or 
                ' end log dates lie between filedate ot previous date file (whose date is smaller)

                If fileDate >= startLogDate AndAlso fileDate <= endLogDate Then
                    result.Add(file)
                ElseIf (fileDate.Month = startLogDate.Month AndAlso fileDate.Year = startLogDate.Year) OrElse
                    (fileDate.Month = endLogDate.Month AndAlso fileDate.Year = endLogDate.Year) Then
                    result.Add(file)
                Else
                    If fileDate < startLogDate Then
                        Exit For
                    End If
                End If
            Next
            Return result.ToArray

        Catch ex As Exception
            AppendFile(ex)
            ' On any error the untrimmed list is returned, so the request falls back to all files.
            Return allFiles
        End Try
    End Function

    ' helper for making of zip files
    Private Shared Sub CopyFiles(allFiles() As IO.FileInfo, endDate As Date, tempPath As String, Optional isAllFiles As Boolean = False, Optional isStarFile As Boolean = False)
        ' Copies files under their own names into tempPath. Unless isAllFiles is set, it stops at
        ' the first log dated before endDate. The Try wraps the whole loop, so one failed copy,
        ' such as a name that already exists, ends the rest of the batch.
        Try
            Dim fileDate As Date
            Dim tempCopyPath, logName As String
            Dim yr As Short
            Dim yrNum As Short = endDate.Year

            For Each file In allFiles
                If Not isAllFiles Then
                    If Not isStarFile Then
                        logName = Replace(IO.Path.GetFileNameWithoutExtension(file.Name), "X", String.Empty)
                        fileDate = gIStoreLog.GetFileDate(logName)
                        If fileDate < endDate Then
                            Exit For
                        End If
                    Else
                        ' "StarredMessages2021" gives 2021, and an unparsable name gives 0. When
                        ' the cutoff year is after 2019, the first older year, including 0, ends
                        ' the loop. Otherwise older files are skipped and unparsable ones are
                        ' copied.
                        logName = Replace(IO.Path.GetFileNameWithoutExtension(file.Name), "StarredMessages", String.Empty)
                        Short.TryParse(logName, yr)
                        If yrNum > 2019 Then 'if end year is greater than 2019 then stop otherwise continue look next
                            If yrNum > yr Then Exit For
                        ElseIf yr > 0 Then
                            If yrNum > yr Then Continue For
                        End If
                    End If
                End If
                tempCopyPath = IO.Path.Combine(tempPath, file.Name)
                IO.File.Copy(file.FullName, tempCopyPath)
            Next
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Private Shared Function IsWithinFolder(baseFolder As String, candidate As String) As Boolean
        ' The base gets exactly one trailing separator, so "...\1" does not match "...\10\x".
        ' Because of it, a candidate equal to the base itself, such as an empty folderName, is
        ' rejected.
        Dim basePath As String = IO.Path.GetFullPath(baseFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim fullPath As String = IO.Path.GetFullPath(candidate)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Counts files dated strictly before endDate. On an exception it logs the error and falls
    ''' through, returning the default of 0.
    ''' </summary>
    Private Shared Function GetRemainingFileCount(allFiles() As IO.FileInfo, endDate As Date) As Short
        Try
            Dim fileDate As Date
            Dim reminingFile As Short = 0
            Dim logName As String
            For Each file In allFiles
                logName = Replace(IO.Path.GetFileNameWithoutExtension(file.Name), "X", String.Empty)
                fileDate = gIStoreLog.GetFileDate(logName)
                If fileDate < endDate Then
                    reminingFile += 1
                End If
            Next
            Return reminingFile
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function


End Class
